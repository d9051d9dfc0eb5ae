' Looks up a scanned user number, counts that user's loans in the current April-to-March year, and
' shows the count as progress along a route of 21 points drawn over a map bitmap. It also keeps a
' lap counter, and once a lap is complete it blinks five pictures and plays a sound. Control runs
' from Enter in any control (KeyDown) to txt_No_Validated, which normalises the number and reads
' the user's name. That handler then calls GetReatalCount, which queries the count and calls
' Set_Map to draw. Rental_Count, WK_Point and WK_Kaisu are written by that chain and read again by
' Button5_Click when it prints the progress sheet. The constructor and Load must run first: they
' read the XML config, the segment size Selection_Count and the route coordinates that every
' lookup depends on.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports VBReport
Public Class frm_05_Map

    ''' <summary>
    ''' Holds one route point for Set_Map; the members are 64-bit Long, so they are narrowed with
    ''' CInt before being passed to DrawLine.
    ''' </summary>
    Structure tagPOINT
        Dim X As Long
        Dim Y As Long
    End Structure


    '射理アドバイザー用
    '2009/06/12
    Private CD_FLG As Boolean
    ''' <summary>
    ''' Both flags are read in Load and applied in txt_No_Validated: CD_FLG keeps only the first 10
    ''' characters of the number, and CD_FLG2 drops its last character.
    ''' </summary>
    Private CD_FLG2 As Boolean
    Private Cute_Len As Integer
    ''' <summary>
    ''' School_Mode 0 selects kana-only labels, messages and report template, and any other value
    ''' selects kanji wording; it is set from the Mode element of the config by ReadXml and again by
    ''' CreateNo.
    ''' </summary>
    Private School_Mode As Integer
    Private Strubg As String
    ''' <summary>
    ''' Read from Flg_Print; only the value 1 lets Set_Map show the print button Button5.
    ''' </summary>
    Dim P_Flg As Integer
    ''' <summary>
    ''' Path of the XML config read by ReadXml and CreateNo; both skip reading when the file does
    ''' not exist, leaving the field defaults in place.
    ''' </summary>
    Dim School As String = Application.StartupPath & "\SpJrConfig.xml"
    ''' <summary>
    ''' Eleven message slots filled by Local_Msg_Set in the chosen wording; slot 0 is shown when a
    ''' number has no user row.
    ''' </summary>
    Dim LOCAL_MSG(10) As String
    ''' <summary>
    ''' Picks the line colour in Set_Map, read from the PenColor element; Set_Map has colours for 0
    ''' through 7.
    ''' </summary>
    Dim Pen_color As Integer

    Dim SvrConnection As String
    Dim JrConnection As String

    ''' <summary>
    ''' Rental_Count, WK_Point and WK_Kaisu describe the card last drawn and are read again by
    ''' Button5_Click, so the printout always reflects that card.
    ''' </summary>
    Dim Rental_Count As Long
    Dim WK_Point As Double
    ''' <summary>
    ''' Loans needed per route segment; it is 5 until CreateNo replaces it with 区間冊数 from Ｔ＿基本情報,
    ''' which becomes 0 when that column is null.
    ''' </summary>
    Dim Selection_Count As Double = 5
    Dim WK_Kaisu As Double

    ''' <summary>
    ''' Route coordinates: first index 0 holds X and 1 holds Y, and the second index 0 to 20 gives
    ''' 21 points, so 20 segments; filled by GetPointData.
    ''' </summary>
    Dim LOCAL_POINT(2, 20) As Long
    Dim CONTOROL_POINT(2, 20) As Long

    '名寄せクラスの変数宣言
    Private m_ClsSerchCute As ClsSerchCute = Nothing
    '名寄せ区分 '2007/07/17
    '他システムの利用者Noが１件でも該当した場合、右記にTrue
    Private m_bOthersBookNo1 As Boolean = False
    ''' <summary>
    ''' Set in the constructor when GetRecCount_OthersGestsNo returns more than zero;
    ''' txt_No_Validated then passes each number through SerchGuestNo before the lookup.
    ''' </summary>
    Private m_bOthersGuestNo1 As Boolean = False


    'Pictureboxに描画用パラメータ '2009/11/09
    Private lngPenStyle As Long = 0 'ペンのスタイル
    Private lngPenWidth As Long = 4        'ペンの幅
    ''' <summary>
    ''' Colour used by the Bezier test buttons Button1 and Button2.
    ''' </summary>
    Private lngPenColor As Color = Color.Red   'ペンの色

    'サウンド再生用フラグ
    Private Const SND_SYNC As Integer = &H0
    Private Const SND_ASYNC As Integer = &H1
    Private Const SND_MEMORY As Integer = &H4
    Private Const SND_LOOP As Integer = &H8
    Private Const SND_NOSTOP As Integer = &H10
    Private Const SND_NOWAIT As Integer = &H2000

    ''' <summary>
    ''' PlaySound from winmm with the file name marshalled as an ANSI string; Wave_Sub calls it with
    ''' SND_ASYNC.
    ''' </summary>
    <DllImport("winmm.dll", EntryPoint:="PlaySound")> _
    Private Shared Function PlaySound(<MarshalAs(UnmanagedType.LPStr)> ByVal pszSound As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    End Function


    ''' <summary>
    ''' Order matters here: ReadXml must fill School_Mode and the other config fields, and
    ''' m_ClsSerchCute must get its connection before its count is asked for; CreateNo then loads
    ''' Selection_Count, and Load repeats it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        '処理は、InitializeComponent 呼び出しの後に追加します。
        '名寄せクラスの生成・名寄せ区分の取得 '2007/07/17
        m_ClsSerchCute = New ClsSerchCute
        ReadXml()

        '名寄せクラスの初期化
        m_ClsSerchCute.Conn(MC.Str.GetServerConnection)

        If m_ClsSerchCute.GetRecCount_OthersGestsNo > 0 Then
            m_bOthersGuestNo1 = True
        End If

        '最大文字数設定(1020)
        If m_bOthersBookNo1 = True Then
            txt_No.MaxLength = 20
        End If

        CreateNo()


    End Sub

    Private Sub frm_05_Map_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' KeyPreview lets frm_05_Map_KeyDown see Enter pressed in txt_No before the text box does.
        KeyPreview = True                '親フォームがKeyイベントを受ける

        Me.WindowState = FormWindowState.Normal     '通常

        ' CreateNo runs again after the constructor, re-reading the config and Selection_Count;
        ' Local_Msg_Set relies on School_Mode being set by then.
        CreateNo()
        Local_Msg_Set()

        ' The blank map must be in place, and GetPointData must fill LOCAL_POINT, before the first
        ' lookup can draw.
        PB_Map.Image = Image.FromFile(Application.StartupPath & "/Bitmap/map_1024.bmp")
        GetPointData()

        txt_No.Focus()                  '初期フォーカス設定

        ' The two truncation flags are read here, so they apply from the first Validated on.
        CD_FLG = MC.Ctr.GetCD_FLG
        CD_FLG2 = MC.Ctr.GetCute_CD_FLG

    End Sub
    Private Sub frm_05_Map_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Mono validates the box while it still has the focus, so its txt_No.Focus() after the
            ' lookup is lost and the next scan's Enter presses a button. The move is made without
            ' validation, and the box is validated after it, where its Focus() holds.
            Dim leaving As Control = Me.ActiveControl
            ' (txt_No_Validating is empty, so only Validated is run.)
            txt_No.CausesValidation = False
            ' Arguments are forward, tab stops only, nested controls and wrap around, so Enter
            ' acts like Tab wherever the focus is.
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            txt_No.CausesValidation = True
            ' Validated is invoked directly only when focus really left txt_No, so Enter in other
            ' controls just moves on.
            If leaving Is txt_No And Not Me.ActiveControl Is txt_No Then txt_No_Validated(txt_No, Nothing)
            e.Handled = True
        End If
    End Sub

    Private Sub Btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Exit.Click
        ' Clearing first disposes the loaded map bitmap before the form closes.
        Btn_Clear_Click(sender, e)
        Me.Close()
    End Sub

    '##################################################
    '　クリア
    '##################################################
    Private Sub Btn_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Clear.Click
        txt_No.Text = ""
        lbl_Gakunen.Text = ""
        lbl_Class.Text = ""
        lbl_ClassNo.Text = ""
        lbl_Name.Text = ""
        lbl_NameKana.Text = ""
        txt_Count.Text = ""
        txt_WorldCount.Text = ""

        Button5.Visible = False

        ' Stopping the timer ends the blinking; the five pictures are then hidden explicitly
        ' because the timer leaves them in whatever phase it last set.
        Timer1.Enabled = False

        PB_1.Visible = False
        PB_2.Visible = False
        PB_3.Visible = False
        PB_4.Visible = False
        PB_5.Visible = False

        txt_No.Focus()

        ' The old bitmap is disposed before the reload so its file and memory are released.
        ' Assigning a fresh image also repaints the box, which removes the lines Set_Map drew with
        ' CreateGraphics.
        If Not PB_Map.Image Is Nothing Then
            PB_Map.Image.Dispose()
            PB_Map.Image = Nothing
        End If

        PB_Map.Image = Image.FromFile(Application.StartupPath & "/Bitmap/map_1024.bmp")

    End Sub

    '##################################################
    '　利用者番号.Key_Press
    '##################################################
    Private Sub txt_No_KeyPress(ByVal sender As System.Object, _
                                ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_No.KeyPress

        '0-9,BackSpace,A-Z 以外は入力を受け付けない
        If ((e.KeyChar < "0"c) Or ("9"c < e.KeyChar)) _
        And (e.KeyChar <> vbBack) _
        And ((Char.ToUpper(e.KeyChar) < "A"c) Or ("Z"c < Char.ToUpper(e.KeyChar))) Then
            ' Setting Handled drops the key, so only digits, backspace and letters A to Z in
            ' either case reach the box.
            e.Handled = True
        End If

        ' KeyPress runs before the typed key is added, so this narrowing applies to the text
        ' already in the box.
        If IsHalf(txt_No.Text) = False Then
            txt_No.Text = StrConv(txt_No.Text, VbStrConv.Narrow, 0)
        End If

        'エンコーディングオブジェクトの取得
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        ' Validated leaves txt_No empty while the previous card stays on screen. For the next
        ' number, the first key finds length 0 and the second finds length 1, so the old display
        ' is cleared as the second character is typed. Map_clea is used rather than
        ' Btn_Clear_Click because it leaves the text being typed alone.
        If Len(txt_No.Text) = 1 Then
            Map_clea()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns True when every character takes one byte in Shift_JIS and False at the first
    ''' two-byte character. An empty value leaves through Exit Function and so returns False, the
    ''' Boolean default.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean
        Dim i As Long
        Dim c As Long
        Dim enc As System.Text.Encoding
        enc = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then Exit Function
        For i = 1 To Len(Value)
            c = enc.GetByteCount(Mid(Value, i, 1))
            If c = 2 Then
                Return False
            End If
        Next
        Return True
    End Function

    '##################################################
    '　利用者番号.Validating()
    '##################################################
    Private Sub txt_No_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_No.Validating

    End Sub

    '##################################################
    '　利用件数の取得
    '##################################################
    Private Sub GetReatalCount(ByVal IN_NO As String)
        '変数定義
        Dim SQL As String               'Sql文格納用（発行するSQL）
        Dim cn As New SqlConnection      'コネクションオブジェクト生成
        Dim cm As New SqlCommand         'コマンドオブジェクト生成
        Dim dr As SqlDataReader          'データリーダー用
        Dim m_start As String  '#Ver.1.6.0.1
        Dim m_end As String     '#Ver.1.6.0.1

        ' Selects the April-to-March year holding today. In January to March it runs from April 1
        ' of the previous year to March 31 of this year; in April to December it runs from April 1
        ' of this year to March 31 of next year. Every month falls in one of the two cases, so
        ' both bounds are always set.
        Select Case Month(Now)
            Case 1, 2, 3            '#Ver.1.2.1.87 4月以降に起動した場合、その年度の4/1以降の利用を抽出する
                '#Ver.1.2.3.1　上記の処理を下記に変更
                m_start = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                m_end = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12  '#Ver.1.4.0.2 省略されていたcase文を付加
                '貸出しされた月(現在の月)が4月の場合
                '#Ver.1.2.3.1　上記の処理を下記に変更
                m_start = "'" & Year(Now) & "/04/01'"
                m_end = "'" & Year(Now) + 1 & "/03/31'"
        End Select
        'Sqlの発行
        '条件項目，日付範囲の処理を追加 #Ver.1.3.0
        '移転先が年度をまたいで定着している場合の処理漏れを修正 #Ver.1.6.0.1
        Dim stract As String = " Ｔ＿貸出.貸出年月日 between '" & m_start & "' and '" & m_end & "' "
        ' m_start and m_end already carry quotes and this literal adds another pair, giving
        ' doubled quotes around each date; the Replace turns each pair back into one quote. The
        ' string is never empty, so the Replace always runs.
        If stract <> "" Then
            stract = Replace(stract, "''", "'")
        End If
        SQL = "SELECT COUNT(*) AS 貸出冊数 "
        SQL = SQL & "FROM Ｔ＿貸出 "
        SQL = SQL & "WHERE (生徒番号= "
        ' The number goes in as a parameter while the date range is concatenated; CDec below needs
        ' a numeric string, which the caller has checked with IsNumeric.
        SQL = SQL & "@IN_NO) AND (" & stract & ") " & vbCrLf


        '接続文字列の設定
        cn.ConnectionString = MC.Str.GetServerConnection()

        'コマンドオブジェクトの設定
        cm.Connection = cn      'コネクション
        cm.CommandText = SQL    'Sql文
        cm.Parameters.AddWithValue("@IN_NO", CDec(IN_NO))

        'SQLの発行
        cn.Open()

        'データリーダに実行結果の取得
        dr = cm.ExecuteReader()

        'データの取得
        If dr.HasRows = False Then
            ' COUNT(*) without grouping returns one row even when nothing matches, so a count of 0
            ' normally arrives through the Else branch; this branch only resets the count and
            ' draws nothing.
            Rental_Count = 0
            If Not (dr Is Nothing) Then dr.Close()
            If Not (cn Is Nothing) Then cn.Close()
            Exit Sub
        Else
            ' The count must be stored before Set_Map runs, because Set_Map reads Rental_Count
            ' rather than taking it as an argument.
            Do While dr.Read()
                Rental_Count = CLng(dr("貸出冊数"))
                Set_Map()
            Loop
            '終了処理
            If Not (dr Is Nothing) Then dr.Close()
            If Not (cn Is Nothing) Then cn.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reads ImagePoint.xml into LOCAL_POINT. The root's child elements are taken in order as X, Y,
    ''' X, Y for points 0 to 20, so the file needs 42 such elements, each with its number as first
    ''' child text.
    ''' </summary>
    Private Sub GetPointData()

        Dim w_document As XmlDocument       'XmlDocument の宣言
        Dim w_element As XmlElement
        Dim w_element_node As XmlElement
        Dim no As Long

        w_document = New XmlDocument()      'XMLから読み込む際に必要
        ' With no resolver, loading cannot fetch external entities or DTDs.
        w_document.XmlResolver = Nothing

        ' Load sits outside the Try, so a missing or malformed file raises out of GetPointData and
        ' so out of the form's Load.
        w_document.Load(Application.StartupPath & "\Database\ImagePoint.xml")

        Try
            w_element = w_document.DocumentElement

            ' With Option Strict Off the returned XmlNode is cast to XmlElement at run time, so a
            ' comment node among the children raises InvalidCastException, which the XmlException
            ' handler does not catch.
            w_element_node = w_element.FirstChild()

            '座標を取得
            For no = 0 To 20
                LOCAL_POINT(0, no) = CLng(w_element_node.ChildNodes(0).Value)
                w_element_node = w_element_node.NextSibling
                LOCAL_POINT(1, no) = CLng(w_element_node.ChildNodes(0).Value)
                If no = 20 Then
                    Exit For
                End If
                w_element_node = w_element_node.NextSibling
            Next no

            w_document = Nothing
        Catch ex As XmlException
            MessageBox.Show(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Same walk as GetPointData over ImageContorolPoint.xml, and it stores into LOCAL_POINT as
    ''' well, so calling it replaces the coordinates Set_Map draws from.
    ''' </summary>
    Private Sub GetContorolPointData()

        Dim w_document As XmlDocument       'XmlDocument の宣言
        Dim w_element As XmlElement
        Dim w_element_node As XmlElement
        Dim no As Long

        w_document = New XmlDocument()      'XMLから読み込む際に必要
        w_document.XmlResolver = Nothing

        w_document.Load(Application.StartupPath & "\Database\ImageContorolPoint.xml")

        Try
            w_element = w_document.DocumentElement

            w_element_node = w_element.FirstChild()

            '座標を取得
            For no = 0 To 20
                LOCAL_POINT(0, no) = CLng(w_element_node.ChildNodes(0).Value)
                w_element_node = w_element_node.NextSibling
                LOCAL_POINT(1, no) = CLng(w_element_node.ChildNodes(0).Value)
                If no = 20 Then
                    Exit For
                End If
                w_element_node = w_element_node.NextSibling
            Next no

            w_document = Nothing
        Catch ex As XmlException
            MessageBox.Show(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Draws progress for Rental_Count: each Selection_Count loans advance one segment of the
    ''' 20-segment route, and every 20 segments complete a lap. The lines go straight onto the
    ''' control through CreateGraphics, so they are not kept in PB_Map.Image and vanish when the box
    ''' repaints or the image is reloaded.
    ''' </summary>
    Private Sub Set_Map()

        Dim myGraphics As Graphics
        myGraphics = PB_Map.CreateGraphics()
        Dim no As Long
        Dim dbl_Wk As Double
        Dim P_Array(3) As tagPOINT

        txt_Count.Text = CStr(Rental_Count)

        ' Worked examples with Selection_Count 5: 37 loans give WK_Point Int(7.4) = 7, no lap, lap
        ' display 1 and seven segments. 120 loans give 24, so WK_Kaisu = 1, WK_Point = 4 and lap
        ' display 2. 100 loans give 20, so WK_Kaisu = 1 and WK_Point = 0, which is shown as 20 so
        ' the whole route is drawn.
        dbl_Wk = 20
        ' When Selection_Count is 0 the division is skipped and WK_Point keeps the value the
        ' previous card left in it.
        If Selection_Count > 0 Then
            WK_Point = Int(Rental_Count / Selection_Count)
        End If
        ' Up to 19, WK_Point is drawn as it is; from 20 on, it is split into full laps and a
        ' remainder.
        If WK_Point > 19 Then
            WK_Kaisu = Int(WK_Point / dbl_Wk)
            WK_Point = Int(WK_Point Mod dbl_Wk)
        Else
            WK_Kaisu = 0
        End If
        ' The displayed lap is one more than the completed laps, so a reader with no full lap sees
        ' 1.
        txt_WorldCount.Text = CStr(WK_Kaisu + 1)
        If WK_Kaisu > 0 Then
            If WK_Point = 0 Then
                txt_WorkPoint.Text = CStr(20)
            Else
                txt_WorkPoint.Text = CStr(WK_Point)
            End If
        Else
            txt_WorkPoint.Text = CStr(WK_Point)
        End If

        Dim myPen As Pen

        ' Segment no joins point no to point no + 1, so the largest count, 20, reaches index 20,
        ' the last one LOCAL_POINT holds; a count of 0 draws nothing.
        For no = 0 To CLng(txt_WorkPoint.Text) - 1

            'Point
            '#Ver.1.3.0.0
            P_Array(0).X = LOCAL_POINT(0, no)
            P_Array(0).Y = LOCAL_POINT(1, no)
            P_Array(1).X = Center_Point("X", no, LOCAL_POINT(0, no), LOCAL_POINT(0, no + 1))
            P_Array(1).Y = Center_Point("Y", no, LOCAL_POINT(1, no), LOCAL_POINT(1, no + 1))
            P_Array(2).X = LOCAL_POINT(0, no + 1)
            P_Array(2).Y = LOCAL_POINT(1, no + 1)

            ''ペンの作成
            Select Case Pen_color
                Case 0
                    myPen = New Pen(Color.Red, 5)   '基本色の赤のペンを作成
                Case 1
                    myPen = New Pen(Color.Black, 5) '基本色の黒のペンを作成
                Case 2
                    myPen = New Pen(Color.Blue, 5)
                Case 3
                    myPen = New Pen(Color.FromArgb(128, 255, 255), 5) '水色
                Case 4
                    myPen = New Pen(Color.Lime, 5)
                Case 5
                    myPen = New Pen(Color.FromArgb(255, 192, 192), 5)
                Case 6
                    myPen = New Pen(Color.White, 5) '白
                Case 7
                    myPen = New Pen(Color.Yellow, 5) '黄色
            End Select

            'Pictureboxに直線を描画。
            myGraphics.DrawLine(myPen, CInt(P_Array(0).X), CInt(P_Array(0).Y), CInt(P_Array(2).X), CInt(P_Array(2).Y))

            'ペンを解放
            myPen.Dispose()


        Next no

        'グラフィックを解放
        myGraphics.Dispose()

        ' The print button appears only when at least one segment was drawn and Flg_Print in the
        ' config is 1.
        If Val(txt_WorkPoint.Text) >= 1 Then
            If P_Flg = 1 Then
                Button5.Visible = True

            End If
        End If

        ' A completed lap loads the five celebration pictures, starts Timer1 blinking them every
        ' 500 ms and plays the sound; Btn_Clear_Click and Map_clea stop and hide them again.
        If Val(WK_Kaisu) >= 1 Then
            PB_1.Image = Image.FromFile(Application.StartupPath & "/images/Ok_Chr1.jpg")
            PB_2.Image = Image.FromFile(Application.StartupPath & "/images/Ok_Chr2.jpg")
            PB_3.Image = Image.FromFile(Application.StartupPath & "/images/Ok_Chr2.jpg")
            PB_4.Image = Image.FromFile(Application.StartupPath & "/images/Ok_Chr2.jpg")
            PB_5.Image = Image.FromFile(Application.StartupPath & "/images/Ok_Chr2.jpg")

            Timer1.Interval = 500
            Timer1.Enabled = True

            PB_1.Visible = True
            PB_2.Visible = True
            PB_3.Visible = True
            PB_4.Visible = True
            PB_5.Visible = True

            Wave_Sub()

        End If

    End Sub

    ''' <summary>
    ''' Returns the midpoint of S_P and E_P, rounded down from the smaller end, then shifted by a
    ''' fixed offset chosen by segment index P and axis XY. Example: S_P 100 and E_P 151 give Int(51
    ''' / 2) + 100 = 125 in either order; for P 0 this becomes 105 on X and 145 on Y. A P outside 0
    ''' to 19 gets no shift.
    ''' </summary>
    Private Function Center_Point(ByVal XY As String, ByVal P As Long, ByVal S_P As Long, ByVal E_P As Long) As Long
        Dim WK_Point As Long

        If E_P > S_P Then
            ' 中間に位置する点座標を計算
            WK_Point = CLng(Int(Math.Abs(E_P - S_P) / 2) + S_P)
        Else
            '中間に位置する点座標を計算
            WK_Point = CLng(Int(Math.Abs(E_P - S_P) / 2) + E_P)
        End If

        Select Case P
            Case 0
                If XY = "X" Then
                    WK_Point = WK_Point - 20
                Else
                    WK_Point = WK_Point + 20
                End If

            Case 1
                If XY = "X" Then
                    WK_Point = WK_Point + 20
                Else
                    WK_Point = WK_Point - 20
                End If

            Case 2
                If XY = "X" Then
                    WK_Point = WK_Point - 70
                Else
                    WK_Point = WK_Point + 70
                End If

            Case 3
                If XY = "X" Then
                    WK_Point = WK_Point - 30
                Else
                    WK_Point = WK_Point - 0
                End If

            Case 4
                If XY = "X" Then
                    WK_Point = WK_Point - 20
                Else
                    WK_Point = WK_Point + 20
                End If

            Case 5
                If XY = "X" Then
                    WK_Point = WK_Point + 30
                Else
                    WK_Point = WK_Point - 30
                End If

            Case 6
                If XY = "X" Then
                    WK_Point = WK_Point - 30
                Else
                    WK_Point = WK_Point + 30
                End If

            Case 7
                If XY = "X" Then
                    WK_Point = WK_Point - 10
                Else
                    WK_Point = WK_Point + 10
                End If

            Case 8
                If XY = "X" Then
                    WK_Point = WK_Point - 0
                Else
                    WK_Point = WK_Point + 10
                End If

            Case 9
                If XY = "X" Then
                    WK_Point = WK_Point - 20
                Else
                    WK_Point = WK_Point - 20
                End If

            Case 10
                If XY = "X" Then
                    WK_Point = WK_Point - 40
                Else
                    WK_Point = WK_Point - 20
                End If

            Case 11
                If XY = "X" Then
                    WK_Point = WK_Point + 30
                Else
                    WK_Point = WK_Point - 30
                End If

            Case 12
                If XY = "X" Then
                    WK_Point = WK_Point + 30
                Else
                    WK_Point = WK_Point - 30
                End If

            Case 13
                If XY = "X" Then
                    WK_Point = WK_Point + 30
                Else
                    WK_Point = WK_Point - 30
                End If

            Case 14
                If XY = "X" Then
                    WK_Point = WK_Point + 20
                Else
                    WK_Point = WK_Point - 20
                End If

            Case 15
                If XY = "X" Then
                    WK_Point = WK_Point - 30
                Else
                    WK_Point = WK_Point + 30
                End If

            Case 16
                If XY = "X" Then
                    WK_Point = WK_Point + 70
                Else
                    WK_Point = WK_Point + 20
                End If

            Case 17
                If XY = "X" Then
                    WK_Point = WK_Point + 20
                Else
                    WK_Point = WK_Point - 20
                End If

            Case 18
                If XY = "X" Then
                    WK_Point = WK_Point - 20
                Else
                    WK_Point = WK_Point + 20
                End If

            Case 19
                If XY = "X" Then
                    WK_Point = WK_Point + 20
                Else
                    WK_Point = WK_Point + 20
                End If
        End Select

        Return WK_Point

    End Function

    ''' <summary>
    ''' Draws one fixed cubic Bezier from P0 to P3, bent by P1 and P2, in lngPenColor at width 4 as
    ''' a drawing test on the map.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        'Graphicsオブジェクトの取得
        Dim objGraphics As Graphics
        objGraphics = PB_Map.CreateGraphics

        Dim objPen As Pen

        ' 始点、制御点、終点　P0は始点。P3は終点、P1とP2が制御点
        Dim P0 As Point = New Point(156, 464)
        Dim P1 As Point = New Point(150, 472)
        Dim P2 As Point = New Point(115, 451)
        Dim P3 As Point = New Point(121, 443)

        ' ベジェ曲線の描画
        objPen = New Pen(lngPenColor, 4)
        objGraphics.DrawBezier(objPen, P0, P1, P2, P3)

        ' オブジェクトの解放
        objPen.Dispose()
        objGraphics.Dispose()

    End Sub
    'ベジェ曲線の描画
    'p0=起点座標　p1=制御点１座標　p2=制御点２座標　p3終点座標
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        'Graphicsオブジェクトの取得
        Dim objGraphics As Graphics
        objGraphics = PB_Map.CreateGraphics

        Dim objPen_2 As Pen

        ' Option Strict Off converts the text box strings to Integer here; an empty or non-numeric
        ' box raises InvalidCastException.
        Dim p0 As Point = New Point(txt_Start_1_X.Text, txt_Start_1_Y.Text)
        Dim p1 As Point = New Point(txt_Contorol_1_X.Text, txt_Contorol_1_Y.Text)
        Dim p2 As Point = New Point(txt_Contorol_2_X.Text, txt_Contorol_2_Y.Text)
        Dim p3 As Point = New Point(txt_End_1_X.Text, txt_End_1_Y.Text)

        objPen_2 = New Pen(lngPenColor, 4)

        objGraphics.DrawBezier(objPen_2, p0, p1, p2, p3)

        ' オブジェクトの解放
        objPen_2.Dispose()
        objGraphics.Dispose()
    End Sub
    ''' <summary>
    ''' Test line from the top-left corner of the map to 100,100.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim myGraphics As Graphics
        myGraphics = PB_Map.CreateGraphics()

        'ペンの作成
        Dim myPen As Pen = New Pen(Color.Black, 3)

        '指定ペンでフォームに直線を描画。
        myGraphics.DrawLine(myPen, 0, 0, 100, 100)

        'ペンを解放
        myPen.Dispose()

        'グラフィックを解放
        myGraphics.Dispose()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim myGraphics As Graphics
        myGraphics = PB_Map.CreateGraphics()

        'ペンの作成
        Dim myPen As Pen = New Pen(Color.Black, 4)

        ' Uses only the start and end boxes; CInt raises on empty or non-numeric text.
        myGraphics.DrawLine(myPen, CInt(txt_Start_1_X.Text), CInt(txt_Start_1_Y.Text), CInt(txt_End_1_X.Text), CInt(txt_End_1_Y.Text))

        'ペンを解放
        myPen.Dispose()

        'グラフィックを解放
        myGraphics.Dispose()
    End Sub

    '======================================================================
    '　機能：利用者番号を作成
    '======================================================================
    Private Function CreateNo()

        ' Only 区間冊数 is read back from the row, into Selection_Count, although many settings are
        ' selected. The function also re-reads the config as ReadXml does. It returns the
        ' exception text on failure and Nothing otherwise, and both callers discard the value.
        Dim SQL As String               'Sql文取得用
        Dim cn As New SqlConnection      'コネクションオブジェクト生成
        Dim cm As New SqlCommand         'コマンドオブジェクト生成
        Dim dr As SqlDataReader          'データリーダー用

        SQL = "SELECT [最大貸出可能冊数(職員）], "
        SQL = SQL & "[最大貸出可能冊数(生徒）], "
        SQL = SQL & "[個人貸出期間(職員）], "
        SQL = SQL & "[個人貸出期間(生徒）], "
        SQL = SQL & "クラス貸出期間, "
        SQL = SQL & "[最大貸出可能冊数フラグ(職員）], "
        SQL = SQL & "[最大貸出可能冊数フラグ(生徒）], "
        SQL = SQL & "[個人貸出期間フラグ(職員）],"
        SQL = SQL & " [個人貸出期間フラグ(生徒）], "
        SQL = SQL & "クラス貸出期間フラグ, "
        SQL = SQL & "貸出期間延長, "
        SQL = SQL & "貸出期間延長チェック, "
        SQL = SQL & "帯出禁止フラグ, "
        SQL = SQL & "情報保護, "
        SQL = SQL & "ラベル１段印刷, "
        SQL = SQL & "ラベル３段印刷, "
        SQL = SQL & "貸出実績表示, "
        SQL = SQL & "蔵書スタート番号, "
        SQL = SQL & "蔵書エンド番号, "
        SQL = SQL & "生徒スタート番号, "
        SQL = SQL & "生徒エンド番号, "
        SQL = SQL & "不明図書処理回数, "
        SQL = SQL & "登録番号自動表示, "
        SQL = SQL & "予約表示, "
        SQL = SQL & "予約表示フラグ, "
        SQL = SQL & "図書記号項目,"
        SQL = SQL & "個人宛メッセージ, "
        SQL = SQL & "返却日貸出, "
        SQL = SQL & "自動返却貸出, "
        SQL = SQL & "集計名1, "
        SQL = SQL & "集計スタート1, "
        SQL = SQL & "集計エンド1, "
        SQL = SQL & "集計名2, "
        SQL = SQL & "集計スタート2, "
        SQL = SQL & "集計エンド2, "
        SQL = SQL & "集計名3, "
        SQL = SQL & "集計スタート3, "
        SQL = SQL & "集計エンド3, "
        SQL = SQL & "集計名4, "
        SQL = SQL & "集計スタート4, "
        SQL = SQL & "集計エンド4, "
        SQL = SQL & "区間冊数, "
        SQL = SQL & "貸出返却画面クリア時間 "
        SQL = SQL & "FROM Ｔ＿基本情報"

        'MODE取得
        If System.IO.File.Exists(School) Then
            Dim strData As String       'XMLからデータを格納するための文字列
            Dim w_node As Integer
            Dim xmlText As XmlTextReader

            w_node = 1
            xmlText = New XmlTextReader(School)
            xmlText.XmlResolver = Nothing
            ' Each matching element is read with ReadString, which moves the reader past its text.
            ' CInt raises on a non-numeric Mode, Flg_Print or PenColor, and this part is outside
            ' the Try.
            Do While xmlText.Read()
                strData = xmlText.LocalName()
                If strData = "Mode" Then
                    School_Mode = CInt(xmlText.ReadString())
                End If

                If xmlText.LocalName = "Flg_Print" Then
                    P_Flg = CInt(xmlText.ReadString())
                End If
                If xmlText.LocalName = "UseMstDir" Then
                    Strubg = xmlText.ReadString()
                End If

                If xmlText.LocalName = "PenColor" Then
                    Pen_color = CInt(xmlText.ReadString())
                End If

                If xmlText.LocalName = "Img_OK_On" Then
                Else
                End If
            Loop
            xmlText.Close()
        End If


        'SQLの発行
        Try
            '接続文字列の設定
            cn.ConnectionString = MC.Str.GetServerConnection()

            'コマンドオブジェクトの設定
            cm.Connection = cn      'コネクション
            cm.CommandText = SQL    'Sql文

            cn.Open()

            'データリーダに実行結果の取得
            dr = cm.ExecuteReader()
            ' The result of Read is not checked: with no row in Ｔ＿基本情報 the column access raises,
            ' the Catch turns it into the return value, and Selection_Count keeps its earlier
            ' value.
            dr.Read()

            'データの取得
            If dr("区間冊数") Is DBNull.Value Then
                ' A null segment size becomes 0, which makes Set_Map skip its division.
                Selection_Count = 0
            Else
                Selection_Count = CInt(dr("区間冊数"))
            End If
        Catch ex As Exception
            CreateNo = ex.ToString
        Finally
            ' dr is still Nothing if the failure came before ExecuteReader, hence the checks.
            If Not (dr Is Nothing) Then dr.Close()

            'コネクションの終了
            If Not (cn Is Nothing) Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Fills the fixed labels, the exit button and LOCAL_MSG in kana-only wording for School_Mode 0
    ''' and kanji wording otherwise; it must run after School_Mode is read.
    ''' </summary>
    Private Sub Local_Msg_Set()

        If School_Mode = 0 Then
            lbl_Mesage.Text = "りようカードをにゅうりょくしてください。"

            lbl_Gakunen_Etc.Text = "ねん"
            lbl_Class_Etc.Text = "くみ"
            lbl_ClassNo_Etc.Text = "ばん"
            lbl_Name_Etc.Text = "なまえ"

            lbl_Count_Etc.Text = "さつ"
            lbl_WorldCount.Text = "しゅうめ"

            Btn_Exit.Text = "もどる"

            LOCAL_MSG(0) = "このりようカードは、りようできません。"
            LOCAL_MSG(1) = "ひづけのはんいが、ちがっています。"
            LOCAL_MSG(2) = "としょかんのりようじっせきがありません。"
            LOCAL_MSG(3) = ""
            LOCAL_MSG(4) = ""
            LOCAL_MSG(5) = ""
            LOCAL_MSG(6) = ""
            LOCAL_MSG(7) = ""
            LOCAL_MSG(8) = ""
            LOCAL_MSG(9) = ""
            LOCAL_MSG(10) = ""
        Else
            lbl_Mesage.Text = "利用カードを入力して下さい。"

            lbl_Gakunen_Etc.Text = "年"
            lbl_Class_Etc.Text = "組"
            lbl_ClassNo_Etc.Text = "番"
            lbl_Name_Etc.Text = "氏　名"

            lbl_Count_Etc.Text = "冊"
            lbl_WorldCount.Text = "周目"

            Btn_Exit.Text = "戻　る"

            LOCAL_MSG(0) = "この利用カードは、利用できません。"
            LOCAL_MSG(1) = "日付の範囲が、違っています。（当年度内のみです。）"
            LOCAL_MSG(2) = "図書館の利用実績がありません。"
            LOCAL_MSG(3) = ""
            LOCAL_MSG(4) = ""
            LOCAL_MSG(5) = ""
            LOCAL_MSG(6) = ""
            LOCAL_MSG(7) = ""
            LOCAL_MSG(8) = ""
            LOCAL_MSG(9) = ""
            LOCAL_MSG(10) = ""


        End If
    End Sub

    '##################################################
    '　利用者番号.Validated()
    '##################################################
    Private Sub txt_No_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_No.Validated

        '#Ver1.4.1.3
        If Button5.Visible = True Then
            ' Hides the previous card's print button whenever a number was entered; Set_Map shows
            ' it again if this card qualifies.
            If Len(txt_No.Text) <> 0 Then
                Button5.Visible = False
            End If
        End If

        '　エンコーディングオブジェクトの取得
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        Dim OLDNO As String = ""

        ' The number may be mapped through SerchGuestNo first: a non-empty result replaces the
        ' typed number, and an empty one leaves it.
        If m_bOthersGuestNo1 = True Then
            OLDNO = m_ClsSerchCute.SerchGuestNo(Me.txt_No.Text)
            If OLDNO <> "" Then
                Me.txt_No.Text = OLDNO
            End If
            '利用者番号に全角値が入る事があるため、文字数を切捨てる。
            '2007/09/30 司書LANを参考に追加
            sjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

            ' Cuts the number to 20 Shift_JIS bytes: 22 one-byte digits become the first 20, while
            ' full-width characters count two bytes each, so ten of them fill the limit.
            If sjisEnc.GetByteCount(Me.txt_No.Text) > 19 Then
                Me.txt_No.Text = New String(sjisEnc.GetChars(sjisEnc.GetBytes(Me.txt_No.Text), 0, 20))
                Me.txt_No.SelectionStart = Len(Me.txt_No.Text)
            End If
        Else
            '　エンコーディングオブジェクトの取得
            sjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
        End If

        ' The truncations run in this order, so with both flags set a 12-character scan becomes
        ' its first 10 characters and then its first 9.
        If CD_FLG = True Then
            txt_No.Text = Mid(txt_No.Text, 1, 10)
        End If
        If CD_FLG2 = True Then
            '可変桁対応 '2010/04/12
            Cute_Len = Len(txt_No.Text)
            ' The length check keeps Mid from receiving a length of -1 on an empty box.
            If Cute_Len <> 0 Then
                txt_No.Text = Mid(txt_No.Text, 1, Cute_Len - 1)
            End If
        End If

        ' Non-numeric input shows the error in the mode's wording, empties the box and returns, so
        ' no lookup or drawing happens.
        If Len(txt_No.Text) > 0 Then
            '利用者番号のチェック
            If IsNumeric(Me.txt_No.Text) = False Then
                If School_Mode = 0 Then
                    System.Windows.Forms.MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Else
                    System.Windows.Forms.MessageBox.Show("入力した番号が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
                txt_No.Focus()
                txt_No.Text = ""
                Exit Sub
            End If
        End If

        If Len(txt_No.Text) > 0 Then

            Dim cm As SqlCommand
            Dim cn As New SqlConnection      'コネクションオブジェクト生成
            cm = New SqlCommand         'コマンドオブジェクト生成
            Dim dr As SqlDataReader

            'SQL文 
            Dim SQL As String
            ' ISNULL already turns nulls into empty strings, so the DBNull checks below are a
            ' second guard.
            SQL = "SELECT ISNULL(利用者,'')AS 利用者, "
            SQL = SQL & "ISNULL(利用者氏名,'')AS 利用者氏名, "
            SQL = SQL & "ISNULL(ふりがな,'')AS ふりがな "
            SQL = SQL & "FROM Ｔ＿利用者 "
            SQL = SQL & "WHERE 利用者番号= "
            SQL = SQL & "@NO"

            '接続文字列の設定
            cn.ConnectionString = MC.Str.GetServerConnection()

            'コマンドオブジェクトの設定
            cm.Connection = cn      'コネクション
            cm.CommandText = SQL    'Sql文
            ' The number is sent as Decimal, so leading zeros are dropped and 00123 is sent as
            ' 123.
            cm.Parameters.AddWithValue("@NO", CDec(txt_No.Text))

            'SQLの発行
            cn.Open()

            'データリーダに実行結果の取得
            dr = cm.ExecuteReader()

            'データの取得
            If dr.HasRows = False Then
                ' An unknown number clears the whole screen, shows LOCAL_MSG(0) and returns before
                ' any count is taken.
                Btn_Clear_Click(sender, e)
                System.Windows.Forms.MessageBox.Show(LOCAL_MSG(0), "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If Not (dr Is Nothing) Then dr.Close()
                If Not (cn Is Nothing) Then cn.Close()
                Exit Sub
            Else
                dr.Read()

                'データの取得
                If dr("利用者氏名") Is DBNull.Value Then
                    lbl_Name.Text = ""
                Else
                    lbl_Name.Text = CStr(dr("利用者氏名")).ToString
                End If

                If dr("ふりがな") Is DBNull.Value Then
                    lbl_NameKana.Text = ""
                Else
                    ' Converts to full width and then to hiragana, so half-width katakana such as
                    ' ﾀﾛｳ becomes たろう.
                    lbl_NameKana.Text = StrConv(StrConv(CStr(dr("ふりがな")).ToString, VbStrConv.Wide, 0), VbStrConv.Hiragana, 0)
                End If

                '終了処理
                If Not (dr Is Nothing) Then dr.Close()
                If Not (cn Is Nothing) Then cn.Close()

            End If
        Else
            ' An empty number after the truncations looks nothing up, and the sub returns before
            ' the box is cleared.
            If School_Mode = 0 Then

                If txt_No.Text <> "" Then
                    MsgBox("ばんごうをにゅうりょくしてください。", MsgBoxStyle.OkOnly, "にゅうりょくエラー")
                End If
                Exit Sub
            Else
                If txt_No.Text <> "" Then
                    MsgBox("番号を入力してください。", MsgBoxStyle.OkOnly, "入力エラー")
                End If
                Exit Sub
            End If
        End If

        If Len(txt_No.Text) > 0 Then
            ' GetReatalCount both counts and draws through Set_Map; the count is written to
            ' txt_Count again here.
            GetReatalCount(txt_No.Text)
            txt_Count.Text = CStr(Rental_Count)
        End If

        '入力チェック
        If IsHalf(txt_No.Text) = False Then
            txt_No.Text = StrConv(txt_No.Text, VbStrConv.Narrow, 0)
        End If

        If Len(txt_No.Text) > 0 Then
            '利用者番号のチェック
            If IsNumeric(Me.txt_No.Text) = False Then
                MsgBox("入力方式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                txt_No.Focus()
            End If
        End If

        ' Clearing the box prepares for the next scan while the name, count and map stay on
        ' screen; txt_No_KeyPress clears them on the next number's second keystroke.
        txt_No.Text = ""
        txt_No.Focus()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Static keeps the phase between ticks. The first tick sets 1 and shows PB_2 and PB_4; the
        ' next wraps to 0 and shows PB_1, PB_3 and PB_5, alternating every Interval.
        Static Blink_State As Int32

        Blink_State += 1
        If Blink_State = 2 Then
            Blink_State = 0
        End If

        If Blink_State = 0 Then
            PB_1.Visible = True
            PB_2.Visible = False
            PB_3.Visible = True
            PB_4.Visible = False
            PB_5.Visible = True
        End If

        If Blink_State = 1 Then
            PB_1.Visible = False
            PB_2.Visible = True
            PB_3.Visible = False
            PB_4.Visible = True
            PB_5.Visible = False
        End If

    End Sub
    Private Sub Wave_Sub()

        Dim p As Integer

        Try
            ' SND_ASYNC returns at once, so the form keeps responding while the sound plays. A
            ' missing winmm raises DllNotFoundException, which derives from TypeLoadException and
            ' is therefore caught.
            p = PlaySound(Application.StartupPath & "\Wave\SpWave2.WAV", 0, SND_ASYNC)
        Catch ex As TypeLoadException
            ' winmm exists only on Windows; elsewhere the lap is finished without the sound.
        End Try


    End Sub

    ''' <summary>
    ''' Builds the report from the last card drawn: the template depends on School_Mode and the
    ''' sheet on WK_Point, so it must run after Set_Map.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        '_対策 2005/11/01
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        Me.Cursor = Cursors.WaitCursor

        'テンプレートのオープン
        If School_Mode = 0 Then
            XlsReportCtrl1.FileName = Application.StartupPath & "\Report\Jｒ.xls"
        Else
            XlsReportCtrl1.FileName = Application.StartupPath & "\Report\Jｒ2.xls"
        End If


        XlsReportCtrl1.Start.File()

        ' テンプレートの読み込み開始
        Select Case WK_Point
            ' WK_Point selects the sheet and matching map picture, 1 to 19 directly. A lap that
            ' ended exactly, such as 100 loans at 5 per segment, leaves 0, which selects sheet 20.
            Case 1
                XlsReportCtrl1.Page.Begin("世界旅行1", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map01.jpg")

            Case 2
                XlsReportCtrl1.Page.Begin("世界旅行2", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map02.jpg")

            Case 3
                XlsReportCtrl1.Page.Begin("世界旅行3", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map03.jpg")

            Case 4
                XlsReportCtrl1.Page.Begin("世界旅行4", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map04.jpg")

            Case 5
                XlsReportCtrl1.Page.Begin("世界旅行5", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map05.jpg")

            Case 6
                XlsReportCtrl1.Page.Begin("世界旅行6", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map06.jpg")

            Case 7
                XlsReportCtrl1.Page.Begin("世界旅行7", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map07.jpg")

            Case 8
                XlsReportCtrl1.Page.Begin("世界旅行8", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map08.jpg")

            Case 9
                XlsReportCtrl1.Page.Begin("世界旅行9", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map09.jpg")

            Case 10
                XlsReportCtrl1.Page.Begin("世界旅行10", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map10.jpg")

            Case 11
                XlsReportCtrl1.Page.Begin("世界旅行11", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map11.jpg")

            Case 12
                XlsReportCtrl1.Page.Begin("世界旅行12", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map12.jpg")

            Case 13
                XlsReportCtrl1.Page.Begin("世界旅行13", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map13.jpg")

            Case 14
                XlsReportCtrl1.Page.Begin("世界旅行14", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map14.jpg")

            Case 15
                XlsReportCtrl1.Page.Begin("世界旅行15", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map15.jpg")

            Case 16
                XlsReportCtrl1.Page.Begin("世界旅行16", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map16.jpg")

            Case 17
                XlsReportCtrl1.Page.Begin("世界旅行17", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map17.jpg")

            Case 18
                XlsReportCtrl1.Page.Begin("世界旅行18", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map18.jpg")

            Case 19
                XlsReportCtrl1.Page.Begin("世界旅行19", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map19.jpg")

            Case 20, 0
                XlsReportCtrl1.Page.Begin("世界旅行20", "1")
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "/Report/map20.jpg")

        End Select

        XlsReportCtrl1.Cell("**日付").Value = MC.Str.GetWareki(Now)
        If Val(WK_Kaisu) > 0 Then
            XlsReportCtrl1.Cell("**おめでとう").Value = "ゴール、おめでとう！！！！"
        Else
            XlsReportCtrl1.Cell("**おめでとう").Value = ""

        End If
        XlsReportCtrl1.Cell("**学年").Value = ""
        XlsReportCtrl1.Cell("**クラス").Value = ""

        ' Mode 1 prints the kanji name; any other mode prints the hiragana reading, falling back
        ' to the name when the reading is empty.
        If School_Mode = 1 Then
            XlsReportCtrl1.Cell("**生徒氏名1").Value = CType(lbl_Name.Text, String)
        Else
            If lbl_NameKana.Text = "" Then
                XlsReportCtrl1.Cell("**生徒氏名1").Value = CType(lbl_Name.Text, String)

            Else
                XlsReportCtrl1.Cell("**生徒氏名1").Value = CType(lbl_NameKana.Text, String)
            End If
        End If
        XlsReportCtrl1.Cell("**冊数").Value = CType(txt_Count.Text, String)
        ' The map picture chosen above is drawn into the MAP cell from PictureBox1.
        XlsReportCtrl1.Cell("**MAP").Canvas.Draw(PictureBox1.Image, 10, 0)
        XlsReportCtrl1.Cell("**周目").Value = CType(txt_WorldCount.Text, String)
        XlsReportCtrl1.Page.End()
        XlsReportCtrl1.Option.ViewCaption = "せかいぼうけんりょこう"
        XlsReportCtrl1.Option.ViewZoom = -2

        Me.Cursor = Cursors.Arrow

        ' The preview is sized to the MDI parent's width and height.
        XlsReportCtrl1.Out.PreView(0, 0, frm_00_MDI.Instance.Width, frm_00_MDI.Instance.Height)

    End Sub


    Private Sub XlsReportCtrl1_Error(ByVal sender As System.Object, ByVal e As VBReport.XlsReportCtrl.XlsReportEventArgs) Handles XlsReportCtrl1.Error
        ' Shows the report control's message, with its error number's enum name as the caption.
        MessageBox.Show(XlsReportCtrl1.ErrorMessage, CType(XlsReportCtrl1.ErrorNo, XlsReportCtrl.xlError).ToString())
    End Sub

    ''' <summary>
    ''' Same reset as Btn_Clear_Click except that txt_No keeps its text and focus, since it runs
    ''' while a number is being typed.
    ''' </summary>
    Private Sub Map_clea()
        lbl_Gakunen.Text = ""
        lbl_Class.Text = ""
        lbl_ClassNo.Text = ""
        lbl_Name.Text = ""
        lbl_NameKana.Text = ""
        txt_Count.Text = ""
        txt_WorldCount.Text = ""

        Button5.Visible = False

        Timer1.Enabled = False

        PB_1.Visible = False
        PB_2.Visible = False
        PB_3.Visible = False
        PB_4.Visible = False
        PB_5.Visible = False

        If Not PB_Map.Image Is Nothing Then
            PB_Map.Image.Dispose()
            PB_Map.Image = Nothing
        End If

        PB_Map.Image = Image.FromFile(Application.StartupPath & "/Bitmap/map_1024.bmp")

    End Sub

    ''' <summary>
    ''' Walks every node of the config and picks Mode, Flg_Print, UseMstDir and PenColor wherever
    ''' they appear, so a later occurrence overwrites an earlier one; a missing file leaves all four
    ''' at their defaults.
    ''' </summary>
    Private Sub ReadXml()

        Dim strData As String           'XMLからデータを格納するための文字列
        Dim main As Boolean = False
        Dim w_node As Integer
        Dim xmlText As XmlTextReader

        If System.IO.File.Exists(School) Then

            w_node = 1
            xmlText = New XmlTextReader(School)
            xmlText.XmlResolver = Nothing
            Do While xmlText.Read()
                strData = xmlText.LocalName()
                If strData = "Mode" Then
                    School_Mode = CInt(xmlText.ReadString())
                End If

                If xmlText.LocalName = "Flg_Print" Then
                    P_Flg = CInt(xmlText.ReadString())
                End If


                If xmlText.LocalName = "UseMstDir" Then
                    Strubg = xmlText.ReadString()
                End If


                If xmlText.LocalName = "PenColor" Then
                    Pen_color = CInt(xmlText.ReadString())
                End If


                If xmlText.LocalName = "Img_OK_On" Then
                Else
                End If
            Loop
            xmlText.Close()
        End If

    End Sub

End Class
