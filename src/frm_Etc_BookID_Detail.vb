' Builds and shows a book detail page for one book ID. Assigning txt_BookID drives everything: it
' resets the HTML buffer with a header, reads the mode settings from SpJrConfig.xml, sets the
' connection string, and appends a bibliographic table from Ｔ＿図書詳細. It then appends a holdings
' table from Ｔ＿図書 with one row per copy, closes the document, writes it to a Shift_JIS file and
' navigates the embedded browser to that file. For each copy the loan status comes from
' GetRentalCount, with GetRentalCount2 as a fallback, and both leave a date in the shared
' RENTAL_DATE field that the holdings row then prints. The query methods open and close their own
' connections, and the Connection string they use must be set before they run.
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Windows.Forms

Public Class frm_Etc_BookID_Detail
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Only its ConnectionString is used here, copied into Connection by the txt_BookID setter;
    ''' each query method declares a local Cn that hides this field.
    ''' </summary>
    Private Cn As New SqlClient.SqlConnection()
    ''' <summary>
    ''' Each query method declares a local String named SQL that hides this field inside that
    ''' method.
    ''' </summary>
    Private SQL As SqlClient.SqlCommand
    Private Cn2 As New SqlClient.SqlConnection()
    Private SQL2 As SqlClient.SqlCommand

    Private School_Mode As Integer  '---" 1" = 個別サーバー用 / "2"=共同用サーバー
    Private Strubg As String
    ''' <summary>
    ''' Path of the settings file read on each txt_BookID assignment; if the file is absent,
    ''' School_Mode and Strubg keep their previous values.
    ''' </summary>
    Private School As String = Application.StartupPath & "\SpJrConfig.xml"

    Public OwnerFormName As String

    Private IN_BOOK_ID As String
    ''' <summary>
    ''' Buffer for the whole page: SetHTML_HEADER overwrites it, the GetBookInfo methods and
    ''' SetHTML_FOOTER append to it, and SaveHTML writes it out, in that order.
    ''' </summary>
    Private HTML_WK As String = ""

    ''' <summary>
    ''' Fixed output file, replaced on each assignment of txt_BookID and then loaded into
    ''' AxWebBrowser1.
    ''' </summary>
    Dim fileName As String = Application.StartupPath & "\Database\BookID_Detail.html"

    ''' <summary>
    ''' Date for the copy being written, set by GetRentalCount or GetRentalCount2 and read by
    ''' GetBookInfo2 right after those calls for the same copy.
    ''' </summary>
    Private RENTAL_DATE As String = ""

    ''' <summary>
    ''' Connection string used by GetBookInfo1, GetBookInfo2 and GetRentalCount; empty until the
    ''' txt_BookID setter fills it.
    ''' </summary>
    Dim Connection As String

#Region "インスタンス"
    ''' <summary>
    ''' Set to the form itself in the Load handler, so other code can reach the open detail form
    ''' through frm_Etc_BookID_Detail_Instance.
    ''' </summary>
    Private Shared _frm_Etc_BookID_Detail_Instance As frm_Etc_BookID_Detail

    Public Shared Property frm_Etc_BookID_Detail_Instance() As frm_Etc_BookID_Detail
        Get
            Return _frm_Etc_BookID_Detail_Instance
        End Get
        Set(ByVal value As frm_Etc_BookID_Detail)
            _frm_Etc_BookID_Detail_Instance = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Setting this property rebuilds and shows the whole page for the given ID; the getter only
    ''' returns the last ID set.
    ''' </summary>
    Public Property txt_BookID() As String
        Get
            Return IN_BOOK_ID
        End Get
        Set(ByVal Value As String)
            IN_BOOK_ID = Value

            ' Must run first: it assigns HTML_WK rather than appending, which discards the
            ' previous book's page.
            SetHTML_HEADER()

            '--- 読み込み部分 -----------------
            If File.Exists(School) Then
                Dim xmlIn As New XmlTextReader(School)
                ' Reads through the file; when a node is named Mode or UseMstDir, ReadString takes
                ' its text content. A Mode value that is not numeric makes CInt throw.
                While xmlIn.Read
                    Select Case xmlIn.LocalName
                        Case "Mode"
                            School_Mode = CInt(xmlIn.ReadString)
                    End Select
                    If xmlIn.LocalName = "UseMstDir" Then
                        Strubg = xmlIn.ReadString
                    End If
                End While
                xmlIn.Close()
            End If

            ' Connection copies the server connection string; GetBookInfo1, GetBookInfo2 and
            ' GetRentalCount build their own connections from it.
            Cn.ConnectionString = MC.Str.GetServerConnection
            Cn2.ConnectionString = MC.Str.GetKanendoConnection()
            Connection = Cn.ConnectionString()

            ' The Boolean results of both GetBookInfo calls are not checked: whatever a method
            ' appended before returning stays in the page, and the page is still saved and shown.
            GetBookInfo1(Value)

            GetBookInfo2(Value)

            SetHTML_FOOTER()

            ' The file must be written before Navigate, which loads the page from disk.
            SaveHTML()

            AxWebBrowser1.Navigate(fileName)

        End Set
    End Property

    ''' <summary>
    ''' Registers this form as the shared instance and places it at the top-left corner; KeyPreview
    ''' lets the form's KeyPress handler see keys before the focused control does.
    ''' </summary>
    Private Sub frm_Etc_BookID_Detail_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _frm_Etc_BookID_Detail_Instance = Me

        ' 初期処理
        ' キープレビュー
        Me.KeyPreview = True

        ' フォーカス
        AxWebBrowser1.Focus()

        ' ロケーション
        Me.Left = 0
        Me.Top = 0

        ' ウィンドウ状態
        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Enter moves focus to the next tab-stop control, wrapping at the end, and is marked handled
    ''' so the focused control does not also process it.
    ''' </summary>
    Private Sub frm_Etc_BookID_Detail_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            Me.SelectNextControl(Me.ActiveControl, True, True, False, True)
            e.Handled = True
        End If
    End Sub


    Private Sub Btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Exit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starts a new page by assigning HTML_WK; the charset in the META tag matches the code page
    ''' 932 encoding that SaveHTML writes with.
    ''' </summary>
    Private Sub SetHTML_HEADER()

        HTML_WK = "<HTML>" & vbCrLf
        HTML_WK = HTML_WK & "<HEAD>" & vbCrLf
        HTML_WK = HTML_WK & "<META http-equiv='Content-Type' content='text/html; charset=Shift_JIS'>" & vbCrLf
        HTML_WK = HTML_WK & "<META http-equiv='Content-Style-Type' content='text/css'> " & vbCrLf
        HTML_WK = HTML_WK & "<TITLE></TITLE>" & vbCrLf
        HTML_WK = HTML_WK & "</HEAD>" & vbCrLf
        HTML_WK = HTML_WK & "<BODY>" & vbCrLf
        HTML_WK = HTML_WK & "<HR>" & vbCrLf
        HTML_WK = HTML_WK & "<H4>【蔵書詳細】</H4>" & vbCrLf

    End Sub

    ''' <summary>
    ''' Closes the BODY and HTML elements opened by SetHTML_HEADER; it only appends, so it must come
    ''' after both GetBookInfo calls.
    ''' </summary>
    Private Sub SetHTML_FOOTER()

        HTML_WK = HTML_WK & "</BODY>" & vbCrLf
        HTML_WK = HTML_WK & "</HTML>" & vbCrLf


    End Sub

    ''' <summary>
    ''' Appends a label/value table of bibliographic fields for the given ID and returns True, or
    ''' False when the ID is empty, no row matches or any step throws.
    ''' </summary>
    Private Function GetBookInfo1(ByVal IN_BOOK_ID As String) As Boolean

        Dim dr As SqlDataReader = Nothing
        Dim SQL As String
        Dim Cn As New SqlClient.SqlConnection()
        Dim Cm As New SqlClient.SqlCommand()

        GetBookInfo1 = True
        ' Nothing also equals "" in a VB string comparison, so a null ID leaves here too, before
        ' any database access.
        If IN_BOOK_ID = "" Then
            GetBookInfo1 = False
            Exit Function
        End If

        '----- SQL 作成 ------------------------------------------
        SQL = ""
        SQL = SQL & "SELECT "
        ' Null text columns become a full-width space so each value cell has content; 版年 falls
        ' back to 0 instead and is blanked below.
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.書名,'　') AS 書名, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.書名かな,'　') AS 書名かな , "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.副書名,'　') AS 副書名 , "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.副書名かな,'　') AS 副書名かな , "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.叢書名等,'　') AS 叢書名等 , "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.叢書名等かな,'　') AS 叢書名等かな , "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.著者名,'　') AS 著者名, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.著者名かな,'　') AS 著者名かな, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.出版社,'　') AS 出版社, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.版年,0) AS 出版年, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.頁数,'　') AS 頁数, "
        ' The price is converted to text so that ISNULL can give it the same full-width space
        ' fallback as the text columns.
        SQL = SQL & "ISNULL(CONVERT(nvarchar(20),Ｔ＿図書詳細.本体価格),'　') AS 本体価格, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.ISBN,'　') AS ISBN, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.内容紹介,'　') AS 内容紹介, "
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.件名,'　') AS 件名 "
        SQL = SQL & "FROM Ｔ＿図書詳細 "
        SQL = SQL & "WHERE Ｔ＿図書詳細.ID=@ID "

        Try

            ' コネクションへSQL設定
            Cn.ConnectionString = Connection


            ' コマンド作成
            Cm.Connection = Cn
            Cm.CommandText = SQL
            ' The ID is bound as a parameter rather than concatenated into the SQL text.
            Cm.Parameters.Add("@ID", IN_BOOK_ID)

            ' SQL実行
            Cn.Open()
            dr = Cm.ExecuteReader()

            ' Exit Function inside Try still runs Finally, which closes the reader and the
            ' connection; nothing has been added to HTML_WK yet at this point.
            If dr.HasRows = False Then              'データがない場合
                GetBookInfo1 = False
                Exit Function
            End If

            HTML_WK = HTML_WK & "<TABLE border='0' width='100%'>" & vbCrLf
            HTML_WK = HTML_WK & "    <TBODY>" & vbCrLf

            ' Each matching row appends its own set of label rows; each kana reading goes in an
            ' unlabeled row under its main field.
            Do While dr.Read

                HTML_WK = HTML_WK & "        <TR><TD width='100'>書名</TD><TD>：</TD><TD>" & HtmlText(dr.Item("書名")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'></TD><TD>　</TD><TD>" & HtmlText(dr.Item("書名かな")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>副書名</TD><TD>：</TD><TD>" & HtmlText(dr.Item("副書名")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'></TD><TD>　</TD><TD>" & HtmlText(dr.Item("副書名かな")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>叢書名等</TD><TD>：</TD><TD>" & HtmlText(dr.Item("叢書名等")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'></TD><TD>　</TD><TD>" & HtmlText(dr.Item("叢書名等かな")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>著者名</TD><TD>：</TD><TD>" & HtmlText(dr.Item("著者名")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'></TD><TD>　</TD><TD>" & HtmlText(dr.Item("著者名かな")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>出版社</TD><TD>：</TD><TD>" & HtmlText(dr.Item("出版社")) & "</TD></TR>" & vbCrLf
                ' A year of 0, which is what a null 版年 becomes, gives an empty cell; for example 0
                ' shows blank and 2005 shows 2005.
                If CDbl(CStr(dr.Item("出版年"))) = 0 Then
                    HTML_WK = HTML_WK & "        <TR><TD width='100'>出版年</TD><TD>：</TD><TD></TD></TR>" & vbCrLf
                Else
                    HTML_WK = HTML_WK & "        <TR><TD width='100'>出版年</TD><TD>：</TD><TD>" & HtmlText(dr.Item("出版年")) & "</TD></TR>" & vbCrLf
                End If
                HTML_WK = HTML_WK & "        <TR><TD width='100'>頁数</TD><TD>：</TD><TD>" & HtmlText(dr.Item("頁数")) & "</TD></TR>" & vbCrLf
                ' A numeric price goes through CInt. The full-width space that replaces a null
                ' price is passed through HtmlText instead.
                If IsNumeric(dr.Item("本体価格")) Then
                    ' CInt rounds the text to a whole number, so a value of 1980.40 prints as
                    ' 1980.
                    HTML_WK = HTML_WK & "        <TR><TD width='100'>本体価格</TD><TD>：</TD><TD>" & CInt(CStr(dr.Item("本体価格"))) & "</TD></TR>" & vbCrLf
                Else
                    HTML_WK = HTML_WK & "        <TR><TD width='100'>本体価格</TD><TD>：</TD><TD>" & HtmlText(dr.Item("本体価格")) & "</TD></TR>" & vbCrLf
                End If
                HTML_WK = HTML_WK & "        <TR><TD width='100'>ISBN</TD><TD>：</TD><TD>" & HtmlText(dr.Item("ISBN")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>内容紹介</TD><TD>：</TD><TD>" & HtmlText(dr.Item("内容紹介")) & "</TD></TR>" & vbCrLf
                HTML_WK = HTML_WK & "        <TR><TD width='100'>件名</TD><TD>：</TD><TD>" & HtmlText(dr.Item("件名")) & "</TD></TR>" & vbCrLf

            Loop

            HTML_WK = HTML_WK & "    </TBODY>" & vbCrLf
            HTML_WK = HTML_WK & "</TABLE>" & vbCrLf


        Catch ex As System.Exception
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
            GetBookInfo1 = False
            Exit Function
        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Appends the holdings table, one row per copy ordered by 登録番号, with each copy's status. It
    ''' has no declared return type, so it returns an Object holding True or False on the same rules
    ''' as GetBookInfo1.
    ''' </summary>
    Private Function GetBookInfo2(ByVal IN_BOOK_ID As String)

        Dim dr As SqlDataReader = Nothing
        Dim SQL As String
        Dim Cn As New SqlClient.SqlConnection()
        Dim Cm As New SqlClient.SqlCommand()
        Dim RentalCount As Long

        GetBookInfo2 = True
        If IN_BOOK_ID = "" Then
            GetBookInfo2 = False
            Exit Function
        End If

        '----- SQL 作成 ------------------------------------------
        SQL = ""
        SQL = SQL & "SELECT "
        SQL = SQL & "Ｔ＿図書.登録番号, "
        SQL = SQL & "Ｔ＿図書.受入日 , "
        SQL = SQL & "ISNULL(Ｔ＿図書.請求番号,'') AS 請求番号 , "          '----- 190330 修正
        SQL = SQL & "ISNULL(Ｔ＿図書.保管場所,'') AS 保管場所 , "
        SQL = SQL & "ISNULL(Ｔ＿図書.媒体種別CD,'') AS 媒体種別CD, "         '----- 2016/08/29 (図書)媒体種別コード追加
        SQL = SQL & "ISNULL(Ｔ＿図書.媒体種別,'') AS 媒体種別, "
        SQL = SQL & "ISNULL(Ｔ＿図書.別置記号,'') AS 別置記号 , "
        SQL = SQL & "Ｔ＿図書.不明図書フラグ , "
        SQL = SQL & "Ｔ＿図書.除籍フラグ , "
        SQL = SQL & "Ｔ＿図書.帯出禁止フラグ  "
        ' The LEFT JOIN keeps copies that have no Ｔ＿図書詳細 row; all selected columns come from Ｔ＿図書.
        SQL = SQL & "FROM  Ｔ＿図書 LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID " & vbCrLf
        SQL = SQL & "WHERE Ｔ＿図書.ID=@ID "
        SQL = SQL & "ORDER BY Ｔ＿図書.登録番号 ASC"

        Try

            ' コネクションへSQL設定
            Cn.ConnectionString = Connection

            ' コマンド作成
            Cm.Connection = Cn
            Cm.CommandText = SQL
            Cm.Parameters.Add("@ID", IN_BOOK_ID)

            ' SQL実行
            Cn.Open()
            dr = Cm.ExecuteReader()

            If dr.HasRows = False Then              'データがない場合
                GetBookInfo2 = False
                Exit Function
            End If

            ' The section heading and column headers are written only once the query has found at
            ' least one copy.
            HTML_WK = HTML_WK & "<HR>" & vbCrLf
            HTML_WK = HTML_WK & "<H4>【所蔵情報】</H4>" & vbCrLf
            HTML_WK = HTML_WK & "<TABLE border='3'>" & vbCrLf
            HTML_WK = HTML_WK & "    <TBODY>" & vbCrLf
            HTML_WK = HTML_WK & "        <TR>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>登録番号</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>受入日</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>請求記号</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>保管場所</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>媒体種別</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>別置記号</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>状態</TD>" & vbCrLf
            HTML_WK = HTML_WK & "            <TD>返却予定日</TD>" & vbCrLf
            HTML_WK = HTML_WK & "        </TR>" & vbCrLf

            Do While dr.Read

                ' A copy with no open loan is checked again against the history table; whichever
                ' method runs last leaves its date in RENTAL_DATE for this row.
                RentalCount = GetRentalCount(dr.Item("登録番号"))
                If RentalCount = 0 Then
                    RentalCount = GetRentalCount2(dr.Item("登録番号"))
                End If
                HTML_WK = HTML_WK & "        <TR>" & vbCrLf
                ' Pads the registration number to ten digits, for example 123 becomes 0000000123.
                HTML_WK = HTML_WK & "            <TD>" & Format(dr.Item("登録番号"), "0000000000") & "</TD>"
                HTML_WK = HTML_WK & "            <TD>" & MC.Str.GetWareki(dr.Item("受入日")) & "</TD>"
                HTML_WK = HTML_WK & "            <TD>" & HtmlText(dr.Item("請求番号")) & "</TD>"
                HTML_WK = HTML_WK & "            <TD>" & HtmlText(dr.Item("保管場所")) & "</TD>"
                HTML_WK = HTML_WK & "            <TD>" & HtmlText(dr.Item("媒体種別")) & "</TD>"
                HTML_WK = HTML_WK & "            <TD>" & HtmlText(dr.Item("別置記号")) & "</TD>"

                ' Select Case True takes the first case whose condition is True, so the order sets
                ' priority: withdrawn beats loan-prohibited when both flags are set, and every
                ' flag beats loan status. Only the 貸出中 case writes an eighth cell under 返却予定日.
                Select Case True
                    Case dr.Item("帯出禁止フラグ") And dr.Item("除籍フラグ")
                        HTML_WK = HTML_WK & "            <TD>除籍</TD>"
                    Case dr.Item("帯出禁止フラグ")
                        HTML_WK = HTML_WK & "            <TD>帯出禁止</TD>"
                    Case dr.Item("除籍フラグ")
                        HTML_WK = HTML_WK & "            <TD>除籍</TD>"
                    Case dr.Item("不明図書フラグ")
                        HTML_WK = HTML_WK & "            <TD>不明</TD>"
                    Case RentalCount = 1
                        HTML_WK = HTML_WK & "            <TD>貸出中</TD>"
                        HTML_WK = HTML_WK & "            <TD>" & RENTAL_DATE & "</TD>"
                    ' When reached, 帯出禁止フラグ is already False because the second case did not
                    ' match, so a copy with no flags and no loan lands here.
                    Case Not dr.Item("帯出禁止フラグ")
                        HTML_WK = HTML_WK & "            <TD>貸出可能</TD>"
                End Select
                HTML_WK = HTML_WK & "        </TR>" & vbCrLf
            Loop

            HTML_WK = HTML_WK & "    </TBODY>" & vbCrLf
            HTML_WK = HTML_WK & "</TABLE>" & vbCrLf

        Catch ex As System.Exception
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
            GetBookInfo2 = False
            Exit Function
        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Returns 1 when Ｔ＿貸出 has any row for the copy with 貸出中フラグ = 1, otherwise 0, including on any
    ''' exception. Its own connection lets it run while the caller's reader is still open on
    ''' another.
    ''' </summary>
    Private Function GetRentalCount(ByVal IN_BOOK_NO As Double) As Long
        Dim dr As SqlDataReader = Nothing
        Dim SQL As String
        Dim Cn As New SqlClient.SqlConnection()
        Dim Cm As New SqlClient.SqlCommand()

        '----- SQL 作成 ------------------------------------------
        SQL = "SELECT 登録番号, 返却予定日 "
        SQL = SQL & "FROM Ｔ＿貸出 "
        ' The number is concatenated into the SQL text as VB formats it, for example 123 gives
        ' WHERE 登録番号=123.
        SQL = SQL & "WHERE 登録番号=" & IN_BOOK_NO & " "
        SQL = SQL & "AND 貸出中フラグ= 1 "

        Try

            ' コネクションへSQL設定
            Cn.ConnectionString = Connection


            ' コマンド作成
            Cm.Connection = Cn
            Cm.CommandText = SQL

            ' SQL実行
            Cn.Open()
            dr = Cm.ExecuteReader()

            ' If several open loans match, RENTAL_DATE ends with the last one read; with no rows
            ' it keeps its previous value.
            Do While dr.Read
                RENTAL_DATE = MC.Str.GetWareki(dr.Item("返却予定日"))
            Loop

            ' HasRows is still valid after the reads above, so the result depends only on whether
            ' any row matched.
            If dr.HasRows = False Then              'データがない場合
                GetRentalCount = 0
                Exit Function
            End If
            GetRentalCount = 1
            Exit Function

        Catch ex As System.Exception
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
            GetRentalCount = 0
            Exit Function
        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same shape as GetRentalCount but reads Ｔ＿貸出履歴 with no flag filter, so it returns 1 when any
    ''' history row exists for the copy, and RENTAL_DATE takes 返却年月日 of the last row read.
    ''' </summary>
    Private Function GetRentalCount2(ByVal IN_BOOK_NO As Double) As Long
        Dim dr As SqlDataReader = Nothing
        Dim SQL As String
        Dim Cn As New SqlClient.SqlConnection()
        Dim Cm As New SqlClient.SqlCommand()

        ' Cleared first so that no earlier copy's date survives this call.
        RENTAL_DATE = ""

        '----- SQL 作成 ------------------------------------------
        SQL = "SELECT 登録番号,返却年月日 "
        SQL = SQL & "FROM Ｔ＿貸出履歴 "
        SQL = SQL & "WHERE 登録番号=" & IN_BOOK_NO

        Try

            ' コネクションへSQL設定
            Cn.ConnectionString = MC.Str.GetServerConnection


            ' コマンド作成
            Cm.Connection = Cn
            Cm.CommandText = SQL

            ' SQL実行
            Cn.Open()
            dr = Cm.ExecuteReader()

            Do While dr.Read
                RENTAL_DATE = MC.Str.GetWareki(dr.Item("返却年月日"))
            Loop


            If dr.HasRows = False Then              'データがない場合
                GetRentalCount2 = 0
                Exit Function
            End If
            GetRentalCount2 = 1
            Exit Function

        Catch ex As System.Exception
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
            GetRentalCount2 = 0
            Exit Function
        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Escapes text for HTML, with Nothing or DBNull giving an empty string; for example
    ''' A&amp;B&lt;C&gt; becomes A&amp;amp;B&amp;lt;C&amp;gt;.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Dim s As String = CStr(value)
        ' & must be replaced first. Otherwise the entities added below would be escaped again, so
        ' < would become &amp;lt;.
        s = s.Replace("&", "&amp;")
        s = s.Replace("<", "&lt;")
        s = s.Replace(">", "&gt;")
        s = s.Replace("""", "&quot;")
        s = s.Replace("'", "&#39;")
        Return s
    End Function

    ''' <summary>
    ''' Replaces the output file with HTML_WK encoded in code page 932, matching the Shift_JIS
    ''' charset declared in the header; an I/O error here is not caught and propagates out of the
    ''' txt_BookID setter.
    ''' </summary>
    Private Sub SaveHTML()

        Dim sw As StreamWriter

        If File.Exists(fileName) = True Then
            File.Delete(fileName)
        End If

        sw = New StreamWriter(fileName, False, System.Text.Encoding.GetEncoding(932))

        sw.Write(HTML_WK)

        sw.Close()

    End Sub


End Class
