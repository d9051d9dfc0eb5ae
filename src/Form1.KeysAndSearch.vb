Option Strict Off
Option Explicit On 

Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

    '検索用配列

#Region " Windows フォーム デザイナで生成されたコード "

#End Region
    ''' <summary>
    ''' Turns the last character of the field chosen by forcurs into its half-voiced form: は, ひ, ふ,
    ''' へ and ほ become ぱ, ぴ, ぷ, ぺ and ぽ. Any other last character, an empty field, or a forcurs
    ''' outside 1 to 4 leaves the text unchanged. For example, with forcurs 2 and author text "さは",
    ''' the author field becomes "さぱ".
    ''' </summary>
    Private Sub M_B012_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B012.Click

        Dim moji As String


        ' forcurs is set by the GotFocus handlers of the four fields (1 title, 2 author, 3
        ' content, 4 keyword) and reset to 0 by M_Serach_Click. After a search this key does
        ' nothing until a field takes focus again.
        Select Case forcurs
            Case 1
                If Me.txt_Syomei.Text.Length > 0 Then
                    ' Substring from Length - 1 takes only the final character. The length test
                    ' above keeps it from running on an empty string, where the start index would
                    ' be -1 and Substring would throw.
                    moji = Me.txt_Syomei.Text.Substring(Me.txt_Syomei.Text.Length - 1, 1)
                    If moji = "は" Then
                        ' Mid(text, 1, Length - 1) keeps everything but the last character, and
                        ' the half-voiced character is appended in its place, so the text length
                        ' stays the same.
                        Me.txt_Syomei.Text = Mid(Me.txt_Syomei.Text, 1, Me.txt_Syomei.Text.Length - 1) & "ぱ"
                    ElseIf moji = "ひ" Then
                        Me.txt_Syomei.Text = Mid(Me.txt_Syomei.Text, 1, Me.txt_Syomei.Text.Length - 1) & "ぴ"
                    ElseIf moji = "ふ" Then
                        Me.txt_Syomei.Text = Mid(Me.txt_Syomei.Text, 1, Me.txt_Syomei.Text.Length - 1) & "ぷ"
                    ElseIf moji = "へ" Then
                        Me.txt_Syomei.Text = Mid(Me.txt_Syomei.Text, 1, Me.txt_Syomei.Text.Length - 1) & "ぺ"
                    ElseIf moji = "ほ" Then
                        Me.txt_Syomei.Text = Mid(Me.txt_Syomei.Text, 1, Me.txt_Syomei.Text.Length - 1) & "ぽ"
                    End If
                End If
                ' Focus returns to the edited field and the caret goes after the last character,
                ' so the next key press or typed character continues at the end.
                Me.ActiveControl = Me.txt_Syomei
                Me.txt_Syomei.SelectionStart = Me.txt_Syomei.TextLength

            ' Cases 2, 3 and 4 repeat case 1 for the author, content and keyword fields. A change
            ' to the rule has to be made in all four.
            Case 2
                If Me.txt_Tyosyameir.Text.Length > 0 Then
                    moji = Me.txt_Tyosyameir.Text.Substring(Me.txt_Tyosyameir.Text.Length - 1, 1)
                    If moji = "は" Then
                        Me.txt_Tyosyameir.Text = Mid(Me.txt_Tyosyameir.Text, 1, Me.txt_Tyosyameir.Text.Length - 1) & "ぱ"
                    ElseIf moji = "ひ" Then
                        Me.txt_Tyosyameir.Text = Mid(Me.txt_Tyosyameir.Text, 1, Me.txt_Tyosyameir.Text.Length - 1) & "ぴ"
                    ElseIf moji = "ふ" Then
                        Me.txt_Tyosyameir.Text = Mid(Me.txt_Tyosyameir.Text, 1, Me.txt_Tyosyameir.Text.Length - 1) & "ぷ"
                    ElseIf moji = "へ" Then
                        Me.txt_Tyosyameir.Text = Mid(Me.txt_Tyosyameir.Text, 1, Me.txt_Tyosyameir.Text.Length - 1) & "ぺ"
                    ElseIf moji = "ほ" Then
                        Me.txt_Tyosyameir.Text = Mid(Me.txt_Tyosyameir.Text, 1, Me.txt_Tyosyameir.Text.Length - 1) & "ぽ"
                    End If
                End If
                Me.ActiveControl = Me.txt_Tyosyameir
                Me.txt_Tyosyameir.SelectionStart = Me.txt_Tyosyameir.TextLength

            Case 3
                If Me.txt_Naiyou.Text.Length > 0 Then
                    moji = Me.txt_Naiyou.Text.Substring(Me.txt_Naiyou.Text.Length - 1, 1)
                    If moji = "は" Then
                        Me.txt_Naiyou.Text = Mid(Me.txt_Naiyou.Text, 1, Me.txt_Naiyou.Text.Length - 1) & "ぱ"
                    ElseIf moji = "ひ" Then
                        Me.txt_Naiyou.Text = Mid(Me.txt_Naiyou.Text, 1, Me.txt_Naiyou.Text.Length - 1) & "ぴ"
                    ElseIf moji = "ふ" Then
                        Me.txt_Naiyou.Text = Mid(Me.txt_Naiyou.Text, 1, Me.txt_Naiyou.Text.Length - 1) & "ぷ"
                    ElseIf moji = "へ" Then
                        Me.txt_Naiyou.Text = Mid(Me.txt_Naiyou.Text, 1, Me.txt_Naiyou.Text.Length - 1) & "ぺ"
                    ElseIf moji = "ほ" Then
                        Me.txt_Naiyou.Text = Mid(Me.txt_Naiyou.Text, 1, Me.txt_Naiyou.Text.Length - 1) & "ぽ"
                    End If
                End If
                Me.ActiveControl = Me.txt_Naiyou
                Me.txt_Naiyou.SelectionStart = Me.txt_Naiyou.TextLength

            Case 4
                If Me.txt_KeyWord.Text.Length > 0 Then
                    moji = Me.txt_KeyWord.Text.Substring(Me.txt_KeyWord.Text.Length - 1, 1)
                    If moji = "は" Then
                        Me.txt_KeyWord.Text = Mid(Me.txt_KeyWord.Text, 1, Me.txt_KeyWord.Text.Length - 1) & "ぱ"
                    ElseIf moji = "ひ" Then
                        Me.txt_KeyWord.Text = Mid(Me.txt_KeyWord.Text, 1, Me.txt_KeyWord.Text.Length - 1) & "ぴ"
                    ElseIf moji = "ふ" Then
                        Me.txt_KeyWord.Text = Mid(Me.txt_KeyWord.Text, 1, Me.txt_KeyWord.Text.Length - 1) & "ぷ"
                    ElseIf moji = "へ" Then
                        Me.txt_KeyWord.Text = Mid(Me.txt_KeyWord.Text, 1, Me.txt_KeyWord.Text.Length - 1) & "ぺ"
                    ElseIf moji = "ほ" Then
                        Me.txt_KeyWord.Text = Mid(Me.txt_KeyWord.Text, 1, Me.txt_KeyWord.Text.Length - 1) & "ぽ"
                    End If
                End If
                Me.ActiveControl = Me.txt_KeyWord
                Me.txt_KeyWord.SelectionStart = Me.txt_KeyWord.TextLength

        End Select


        Dim suuchi As Integer

    End Sub

    ''' <summary>
    ''' Handlers M_B0 to M_B9 and M_Ba to M_Bz below follow this same pattern. A new key needs only
    ''' a handler that calls M_Btm_Click and a button whose Text is the character to add.
    ''' </summary>
    Private Sub M_B013_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B013.Click
        M_Btm_Click()

    End Sub

    Private Sub M_B0_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B0.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B1_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B1.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B2_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B2.Click
        M_Btm_Click()


    End Sub

    Private Sub M_B3_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B3.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B4_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B4.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B5_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B5.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B6_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B6.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B7_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B7.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B8_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B8.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B9_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_B9.Click
        M_Btm_Click()
    End Sub

    ''' <summary>
    ''' Removes the last character of the field chosen by forcurs, so "ほん" becomes "ほ". An empty
    ''' field is left alone, because Substring(0, -1) would throw. Focus and the caret are restored
    ''' even when nothing was removed.
    ''' </summary>
    Private Sub M_Bdel_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bdel.Click
        Select Case forcurs
            Case 1
                If Me.txt_Syomei.Text.Length > 0 Then Me.txt_Syomei.Text = Me.txt_Syomei.Text.Substring(0, Me.txt_Syomei.Text.Length - 1)
                Me.ActiveControl = Me.txt_Syomei
                Me.txt_Syomei.SelectionStart = Me.txt_Syomei.TextLength

            Case 2
                If Me.txt_Tyosyameir.Text.Length > 0 Then Me.txt_Tyosyameir.Text = Me.txt_Tyosyameir.Text.Substring(0, Me.txt_Tyosyameir.Text.Length - 1)
                Me.ActiveControl = Me.txt_Tyosyameir
                Me.txt_Tyosyameir.SelectionStart = Me.txt_Tyosyameir.TextLength

            Case 3
                If Me.txt_Naiyou.Text.Length > 0 Then Me.txt_Naiyou.Text = Me.txt_Naiyou.Text.Substring(0, Me.txt_Naiyou.Text.Length - 1)
                Me.ActiveControl = Me.txt_Naiyou
                Me.txt_Naiyou.SelectionStart = Me.txt_Naiyou.TextLength

            Case 4
                If Me.txt_KeyWord.Text.Length > 0 Then Me.txt_KeyWord.Text = Me.txt_KeyWord.Text.Substring(0, Me.txt_KeyWord.Text.Length - 1)
                Me.ActiveControl = Me.txt_KeyWord
                Me.txt_KeyWord.SelectionStart = Me.txt_KeyWord.TextLength

        End Select

        Dim suuchi As Integer

    End Sub

    Private Sub M_Bsp_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bsp.Click

        Select Case forcurs
            Case 1
                If Me.txt_Syomei.Text.Length > 0 Then Me.txt_Syomei.Text = Me.txt_Syomei.Text & "　"
                Me.ActiveControl = Me.txt_Syomei
                Me.txt_Syomei.SelectionStart = Me.txt_Syomei.TextLength

            Case 2
                If Me.txt_Tyosyameir.Text.Length > 0 Then Me.txt_Tyosyameir.Text = Me.txt_Tyosyameir.Text & "　"
                Me.ActiveControl = Me.txt_Tyosyameir
                Me.txt_Tyosyameir.SelectionStart = Me.txt_Tyosyameir.TextLength

            Case 3
                If Me.txt_Naiyou.Text.Length > 0 Then Me.txt_Naiyou.Text = Me.txt_Naiyou.Text & "　"
                Me.ActiveControl = Me.txt_Naiyou
                Me.txt_Naiyou.SelectionStart = Me.txt_Naiyou.TextLength

            Case 4
                If Me.txt_KeyWord.Text.Length > 0 Then Me.txt_KeyWord.Text = Me.txt_KeyWord.Text & "　"
                Me.ActiveControl = Me.txt_KeyWord
                Me.txt_KeyWord.SelectionStart = Me.txt_KeyWord.TextLength

        End Select


        Dim suuchi As Integer

    End Sub

    ''' <summary>
    ''' Empties the field chosen by forcurs. The length test only skips the assignment when the
    ''' field is already empty, so the result is the same either way.
    ''' </summary>
    Private Sub M_Bre_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bre.Click


        Select Case forcurs
            Case 1
                If Me.txt_Syomei.Text.Length > 0 Then Me.txt_Syomei.Text = ""
                Me.ActiveControl = Me.txt_Syomei
                Me.txt_Syomei.SelectionStart = Me.txt_Syomei.TextLength

            Case 2
                If Me.txt_Tyosyameir.Text.Length > 0 Then Me.txt_Tyosyameir.Text = ""
                Me.ActiveControl = Me.txt_Tyosyameir
                Me.txt_Tyosyameir.SelectionStart = Me.txt_Tyosyameir.TextLength

            Case 3
                If Me.txt_Naiyou.Text.Length > 0 Then Me.txt_Naiyou.Text = ""
                Me.ActiveControl = Me.txt_Naiyou
                Me.txt_Naiyou.SelectionStart = Me.txt_Naiyou.TextLength

            Case 4
                If Me.txt_KeyWord.Text.Length > 0 Then Me.txt_KeyWord.Text = ""
                Me.ActiveControl = Me.txt_KeyWord
                Me.txt_KeyWord.SelectionStart = Me.txt_KeyWord.TextLength

        End Select

        Dim suuchi As Integer
    End Sub

    Private Sub M_Ba_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Ba.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bb_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bb.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bc_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bc.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bd_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bd.Click

        M_Btm_Click()
    End Sub

    Private Sub M_Be_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Be.Click

          M_Btm_Click()
    End Sub

    Private Sub M_Bf_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bf.Click
        M_Btm_Click()
    End Sub
    Private Sub M_Bg_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bg.Click
        M_Btm_Click()
    End Sub
    Private Sub M_Bh_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bh.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bi_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bi.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bj_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bj.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bk_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bk.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bl_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bl.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bm_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bm.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bn_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bn.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bo_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bo.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bp_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bp.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bq_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bq.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Br_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Br.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bs_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bs.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bt_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bt.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bu_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bu.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bv_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bv.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bw_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bw.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bx_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bx.Click
        M_Btm_Click()
    End Sub

    Private Sub M_By_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_By.Click
        M_Btm_Click()
    End Sub

    Private Sub M_Bz_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles M_Bz.Click
        M_Btm_Click()
    End Sub


    ''' <summary>
    ''' Runs a search from the four fields. It switches the screen to the results view and copies
    ''' the field texts into SearchKey. It builds a condition with SqlWhere, passes it with
    ''' Connection to frm_13_Search.getDataCount, and uses that result, stored in Rec_Count, to
    ''' choose how the grid is filled.
    ''' </summary>
    Private Sub M_Serach_Click( _
ByVal sender As System.Object, _
ByVal e As System.EventArgs _
) Handles but_search.Click


        Dim cnt As Integer
        Dim hairetsu As Integer

        ' With forcurs at 0, the on-screen keys reach no field while results are shown. The field
        ' texts themselves are kept, because SearchKey is filled from them below.
        forcurs = 0

        ' Panel5 is shown while the input panels and the editing keys are hidden. Form1_Load sets
        ' the opposite visibility for the same controls, so both blocks must change together when
        ' a control is added.
        Me.Panel5.Visible = True
        Me.Panel1.Visible = False
        Me.Panel2.Visible = False
        Me.Panel3.Visible = False
        Me.Panel6.Visible = False
        Me.Panel4.Visible = False

        Me.M_Bre.Visible = False
        Me.M_Bdel.Visible = False
        Me.M_Bsp.Visible = False
        Me.Label4.Visible = True
        Me.Label5.Visible = True
        Me.Label8.Visible = True
        PictureBox4.Visible = True
        PictureBox3.Visible = True
        PictureBox1.Visible = True


        ' The grid lets go of its table before the table is cleared and refilled: a bound grid moves
        ' its current cell to rows that are gone, and Mono's grid then stays locked. The selected rows
        ' are let go first, while they still exist: Mono's grid keeps their numbers through the
        ' rebinding, and the next click or arrow key would look them up among fewer rows.
        For row As Integer = 0 To tblSearch.Rows.Count - 1
            Grid_Search.UnSelect(row)
        Next
        Grid_Search.SetDataBinding(Nothing, "")
        Me.tblSearch.Rows.Clear()
        ' The style is mapped again to the table name 検索. Set_SQL fills that table in dtSet and
        ' binds the grid to it.
        Me.tblStyle.MappingName = "検索"

        Dim Syomei As String
        Dim Onaen As String

        ' All four entries are blanked first because SqlWhere rewrites SearchItemFrom into quoted
        ' or %-wrapped patterns. Without this reset, the previous search's patterns could carry
        ' into the next one.
        For cnt = 0 To 3
            Me.SearchKey(cnt).SearchItemName = ""
            Me.SearchKey(cnt).SearchItemFrom = ""
            Me.SearchKey(cnt).SearchItemTo = ""
        Next

        Syomei = ""
        Onaen = ""

        ' Indexes 0 to 3 must match the ITEM_ constants in SqlWhere: 0 keyword, 1 title, 2 author,
        ' 3 content. SqlWhere rewrites the names set here, for example turning 内容 into a qualified
        ' column name.
        Me.SearchKey(0).SearchItemName = "キーワード"
        Me.SearchKey(0).SearchItemFrom = Me.txt_KeyWord.Text

        Me.SearchKey(1).SearchItemName = "書名"
        Me.SearchKey(1).SearchItemFrom = Me.txt_Syomei.Text

        Me.SearchKey(2).SearchItemName = "著者名"
        Me.SearchKey(2).SearchItemFrom = Me.txt_Tyosyameir.Text

        Me.SearchKey(3).SearchItemName = "内容"
        Me.SearchKey(3).SearchItemFrom = Me.txt_Naiyou.Text

        Dim s_sql As String
        ' SqlWhere returns an empty string when all four fields are empty. It also changes the
        ' SearchKey values, so it must run after they are filled above.
        s_sql = SqlWhere()
        hairetsu = frm_13_Search.getDataCount(s_sql, Connection)
        Rec_Count = hairetsu

        ' A count of 0 still calls CreateGrid_editingList, so the grid is rebuilt with no rows.
        ' Other counts below 1000 load rows through getData first. A count of 1000 or more skips
        ' getData and shows the wait cursor while the grid is built. For example, 999 takes the
        ' middle branch and 1000 the last.
        If hairetsu = 0 Then
            Dim ff As New frm_Ex_Msgbox
            Dim buf As String = ""
            Call CreateGrid_editingList(s_sql) 'Try.16.02.21
        ElseIf Rec_Count < 1000 Then
            Call getData(s_sql)
            Call CreateGrid_editingList(s_sql) 'Try.16.02.21
        Else
            Me.Cursor = Cursors.WaitCursor

            Call CreateGrid_editingList(s_sql) 'Try.16.02.21
        End If


        ' The cursor is reset after every branch, including those that never set the wait cursor.
        Me.Cursor = Cursors.Arrow

    End Sub
    ''' <summary>
    ''' Matches the whole string against the Unicode Hiragana block. Because of the *, an empty
    ''' string returns True. Characters outside the block, such as the prolonged sound mark ー, a
    ''' space or a digit, give False. For example, "ほん" gives True and "ほん1" gives False.
    ''' </summary>
    Public Function Chk_Hiragana( _
ByVal PistrStr As String _
) As Boolean
        '機能：ひらがなチェック
        '引数：PistrStr：文字列
        '戻値：True,False
        Dim regx As System.Text.RegularExpressions.Regex
        regx = New System.Text.RegularExpressions.Regex("^\p{IsHiragana}*$")
        Return (regx.IsMatch(PistrStr))
    End Function

    ''' <summary>
    ''' Builds the search condition from SearchKey in the order keyword, title, author, content.
    ''' Each filled entry sets sWhere by assignment rather than appending, so when several fields
    ''' have text only the last one in that order is used. Back_Set clears the other three fields
    ''' whenever one takes focus. Each entry's SearchItemFrom is rewritten in place into its
    ''' pattern.
    ''' </summary>
    Private Function SqlWhere() As String

        Const ITEM_KEYWORD As Integer = 0
        Const ITEM_SYOMEI As Integer = 1
        Const ITEM_TYOSYA As Integer = 2
        Const ITEM_NAIYOU As Integer = 3


        Dim sWhere As String = ""
        Dim sTmp As String
        Dim sTblName As String
        Dim sTblName_Syosai As String

        '図書テーブル
        sTblName = "Ｔ＿図書" & "."
        '図書詳細テーブル
        sTblName_Syosai = "Ｔ＿図書詳細" & "."
        Dim idxItem As Integer
        Dim iSyomei As Integer
        Dim iTyosyaName As Integer
        Dim iNaiyou As Integer

        '主索引検索項目で選択された項目ごとに処理する

        idxItem = ITEM_KEYWORD '添え字 

        ' The keyword is tested against numeric, date and flag columns only when its narrowed form
        ' is numeric. For example, "１２" narrows to "12". Any other keyword is matched against text
        ' columns only.
        If MC.Str.IsNull(SearchKey(idxItem).SearchItemFrom) = False Then

            '数値判定
            sTmp = ""
            If IsNumeric(StrConv(Me.SearchKey(idxItem).SearchItemFrom, VbStrConv.Narrow)) = True Then
                '数値にキャストする

                Me.SearchKey(idxItem).SearchItemFrom = "'%" & Replace(Me.SearchKey(idxItem).SearchItemFrom, "'", "''") & "%'"


                ' The value was quoted and wrapped once just above, with single quotes doubled, so
                ' "12" becomes '%12%'. The pattern keeps the text as typed, so full-width digits
                ' stay full-width in it.
                sTmp += SuutiItem_Select(sTblName, sTblName_Syosai, Me.SearchKey(idxItem).SearchItemFrom)
                ' SuutiItem_Select always returns text, so this " OR " and the next one are always
                ' added. Together they join the numeric, date and flag conditions into one chain.
                If sTmp <> "" Then
                    sTmp += " OR "
                End If

                '日付にキャストする
                sTmp += HidukeItem_Select(sTblName, Me.SearchKey(idxItem).SearchItemFrom)
                If sTmp <> "" Then
                    sTmp += " OR "
                End If

                sTmp += BitItem_Select(sTblName, Me.SearchKey(idxItem).SearchItemFrom)

            End If

            ' sTmp is still empty only when the keyword was not numeric, because the numeric path
            ' always leaves text in it. This keeps the value from being wrapped twice. For
            ' example, "本" becomes '%本%'.
            If sTmp = "" Then
                Me.SearchKey(idxItem).SearchItemFrom = "'%" & Replace(Me.SearchKey(idxItem).SearchItemFrom, "'", "''") & "%'"
            End If

            ' For a numeric keyword this adds the text-column test to the chain, giving numeric OR
            ' date OR flag OR text. For any other keyword sTmp is empty here, so the text test
            ' stands alone.
            If sTmp <> "" Then
                sTmp += " OR "
            End If
            '文字
            sTmp += MojiIem_Select(sTblName, sTblName_Syosai, Me.SearchKey(idxItem).SearchItemFrom)



            sWhere = "(" & sTmp & ")"

        End If

        '書名
        iSyomei = ITEM_SYOMEI
        If MC.Str.IsNull(SearchKey(iSyomei).SearchItemFrom) = False Then

            Me.SearchKey(iSyomei).SearchItemName = Replace(Me.SearchKey(iSyomei).SearchItemName, "書名", "書名", , , CompareMethod.Binary)
            Me.SearchKey(iSyomei).SearchItemName = Replace(Me.SearchKey(iSyomei).SearchItemName, "ヨミ", "かな", , , CompareMethod.Binary)

            ' Unlike the keyword, the title value is only wrapped in % signs. No quotes are added
            ' and no quotes are doubled here.
            Me.SearchKey(iSyomei).SearchItemFrom = "%" & Me.SearchKey(iSyomei).SearchItemFrom & "%"

            ' Each of the three title columns is compared with the value as typed. Its かな column
            ' is compared with the value converted to hiragana and then to narrow width.
            sTmp = "(" & "書名" & MC.Str.ConvWhereCondition(Me.SearchKey(iSyomei).SearchItemFrom, Nothing, Nothing) & ") "
            sTmp += " OR (" & "書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(Me.SearchKey(iSyomei).SearchItemFrom, VbStrConv.Hiragana), VbStrConv.Narrow), Nothing, Nothing) & ")"
            sTmp += " OR (" & "副書名" & MC.Str.ConvWhereCondition(Me.SearchKey(iSyomei).SearchItemFrom, Nothing, Nothing) & ")"
            sTmp += " OR (" & "副書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(Me.SearchKey(iSyomei).SearchItemFrom, VbStrConv.Hiragana), VbStrConv.Narrow), Nothing, Nothing) & ")"
            sTmp += " OR (" & "叢書名等" & MC.Str.ConvWhereCondition(Me.SearchKey(iSyomei).SearchItemFrom, Nothing, Nothing) & ")"
            sTmp += " OR (" & "叢書名等かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(Me.SearchKey(iSyomei).SearchItemFrom, VbStrConv.Hiragana), VbStrConv.Narrow), Nothing, Nothing) & ")"


            ' Because this is an assignment, a filled title replaces any keyword condition built
            ' above.
            sWhere = "(" & sTmp & ")"

        End If

        '著者
        iTyosyaName = ITEM_TYOSYA
        If MC.Str.IsNull(SearchKey(iTyosyaName).SearchItemFrom) = False Then

            ' The author follows the same pattern as the title, but over 著者名 and 著者名かな only. A
            ' filled author replaces any keyword or title condition.
            Me.SearchKey(iTyosyaName).SearchItemFrom = "%" & Me.SearchKey(iTyosyaName).SearchItemFrom & "%"

            sTmp = "(" & "著者名" & MC.Str.ConvWhereCondition(Me.SearchKey(iTyosyaName).SearchItemFrom, Nothing, Nothing) & ")"
            sTmp += " OR (" & "著者名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(Me.SearchKey(iTyosyaName).SearchItemFrom, VbStrConv.Hiragana), VbStrConv.Narrow), Nothing, Nothing) & ")"

            sWhere = "(" & sTmp & ")"

        End If

        '内容
        iNaiyou = ITEM_NAIYOU
        If MC.Str.IsNull(SearchKey(iNaiyou).SearchItemFrom) = False Then

            ' M_Serach_Click sets this name to exactly 内容, so the result is Ｔ＿図書詳細.内容紹介. This is
            ' the only column that is named through SearchItemName rather than written into the
            ' condition text.
            Me.SearchKey(iNaiyou).SearchItemName = Replace(Me.SearchKey(iNaiyou).SearchItemName, "内容", sTblName_Syosai & "内容紹介", , , CompareMethod.Binary)

            Me.SearchKey(iNaiyou).SearchItemFrom = "%" & Me.SearchKey(iNaiyou).SearchItemFrom & "%"

            ' Only this single content column is searched, with no かな variant.
            sTmp = Me.SearchKey(iNaiyou).SearchItemName & MC.Str.ConvWhereCondition(Me.SearchKey(iNaiyou).SearchItemFrom, Nothing, Nothing)


            sWhere = "(" & sTmp & ")"

        End If


        ' The result is empty when none of the four entries had text.
        SqlWhere = sWhere
    End Function


    '数値のみの項目「登録番号、分類、価格…」を検索するSELECTを生成する
    Private Function SuutiItem_Select(ByVal psTosyoTBL As String, ByVal psSyosaiTBL As String, ByVal psSearchVal As String)
        ' suuchi starts as Nothing. With Option Strict Off, Nothing plus a string gives that
        ' string, so the first clause has no leading OR. Nine columns are cast to character text
        ' so that LIKE can find the digits anywhere inside the number. For '%12%', a clause reads
        ' CAST(Ｔ＿図書.登録番号 AS CHAR) LIKE '%12%'. psSearchVal must arrive already quoted and wrapped,
        ' as SqlWhere does.
        Dim suuchi As Object

        '図書テーブルの項目
        suuchi = suuchi + "CAST(" & psTosyoTBL & "登録番号 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psTosyoTBL & "分類 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psTosyoTBL & "価格 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psTosyoTBL & "不明図書回数 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psTosyoTBL & "除籍番号 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psTosyoTBL & "ID AS CHAR) LIKE " & psSearchVal

        '図書詳細テーブルの項目
        suuchi = suuchi + " OR " + "CAST(" & psSyosaiTBL & "ID AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psSyosaiTBL & "版年 AS CHAR) LIKE " & psSearchVal
        suuchi = suuchi + " OR " + "CAST(" & psSyosaiTBL & "本体価格 AS CHAR) LIKE " & psSearchVal

        Return suuchi
    End Function

    '日付のみの項目「受入日、不明日、除籍年月日」を検索するSELECTを生成する
    Private Function HidukeItem_Select(ByVal psTosyoTBL As String, ByVal psSearchVal As String)
        ' sTmp starts as Nothing, as in SuutiItem_Select. CONVERT style 111 renders each date as
        ' yyyy/mm/dd text, so a numeric keyword matches a run of digits inside one part of it. For
        ' example, '%12%' matches a month of 12 or a year containing 12.
        Dim sTmp As Object
        '図書テーブルの項目
        sTmp = sTmp + "CONVERT(VARCHAR, " & psTosyoTBL & "受入日 ,111) LIKE " & psSearchVal
        sTmp = sTmp + " OR " + "CONVERT(VARCHAR, " & psTosyoTBL & "不明日 ,111) LIKE " & psSearchVal
        sTmp = sTmp + " OR " + "CONVERT(VARCHAR, " & psTosyoTBL & "除籍年月日 ,111) LIKE " & psSearchVal

        Return sTmp

    End Function

End Class
