' Shows one book's catalogue details and lending status, read from an Access (Jet) database.
' Setting txt_BookID drives the whole screen: it reads the display mode and the master-data folder
' from an XML file next to the executable, builds the connection string, fills the message table,
' and then runs two lookups. GetBookInfo1 fills title, author, publisher and summary, and
' GetBookInfo2 fills call number, location and a lending mark, asking GetRentalCount whether an
' open loan exists. School_Mode, Strubg, Connection and LOCAL_MSG are shared by these methods, so
' the setter's order of steps must be kept.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.Data.OleDb

Partial Public Class frm_Etc_BookID_Detail2
    Inherits System.Windows.Forms.Form
#Region "変数定義"
    '図書詳細画面インスタンス
    Private Shared _frm_Etc_BookID_Detail2_Instance As frm_Etc_BookID_Detail2

    '表示モード変数
    Private School_Mode As Integer
    '図書マスタの参照先設定
    Private Strubg As String

#Region "接続先ファイル設定"

    ''' <summary>
    ''' Path of the settings file in the startup folder. If the file is absent, School_Mode and
    ''' Strubg keep their earlier values, and on the first call the data source becomes just the
    ''' bare database file name.
    ''' </summary>
    Private School As String = Application.StartupPath & "\SpJrConfig.xml"

    Public OwnerFormName As String  '親画面のフォーム名取得

    ''' <summary>
    ''' Holds the ID given through txt_BookID. The two lookup functions take the ID as a parameter
    ''' of the same name, which hides this field inside them.
    ''' </summary>
    Private IN_BOOK_ID As String '図書ID
    'コネクション
    Private Connection As String

    ''' <summary>
    ''' 画面上の表示メッセージ変数定義
    ''' システムモードの値によって、表示メッセージを変更する
    ''' </summary>
    ''' <remarks>
    ''' 0:SCH-JR 本稼動用
    ''' その他:SPNet 用
    ''' </remarks>
    Dim LOCAL_MSG(13) As String
#End Region

#End Region

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

#Region "プロパティー"

    ''' <summary>
    ''' Shared access to the open detail form, which the Load handler stores here.
    ''' </summary>
    Public Shared Property frm_Etc_BookID_Detail2_Instance() As frm_Etc_BookID_Detail2
        Get
            Return _frm_Etc_BookID_Detail2_Instance
        End Get
        Set(ByVal Value As frm_Etc_BookID_Detail2)
            _frm_Etc_BookID_Detail2_Instance = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this property stores the ID and, as a side effect, reloads the settings and
    ''' refreshes every field on the screen.
    ''' </summary>
    Public Property txt_BookID() As String

        Get
            Return IN_BOOK_ID
        End Get

        Set(ByVal Value As String)

            IN_BOOK_ID = Value

            If System.IO.File.Exists(School) Then

                Dim i As Integer = 1
                Dim reader As New XmlTextReader(School)

                ' With no resolver, the reader does not fetch external entities or DTDs named in
                ' the settings file.
                reader.XmlResolver = Nothing

                ' Scans every node, so if an element appears more than once, the last one wins. A
                ' Mode text that is not numeric makes CInt throw, and the error escapes the
                ' setter.
                Do While (reader.Read())
                    Dim tag As String
                    tag = reader.LocalName
                    If tag = "Mode" Then
                        School_Mode = CInt(reader.ReadString)
                    End If
                    If reader.LocalName = "UseMstDir" Then
                        ' Joined straight onto the database file name below, so the folder value
                        ' must end with a path separator.
                        Strubg = reader.ReadString
                    End If

                Loop
                reader.Close()

            End If

            'コネクション設定
            Connection = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Strubg & "Sp_dbv50.mdb"

            ' Must run before GetBookInfo2, which picks its status text from LOCAL_MSG.
            Local_Msg_Set()

            ' The Boolean results are ignored. A failed lookup simply leaves its text boxes as
            ' they were.
            GetBookInfo1(Value)

            GetBookInfo2(Value)

        End Set

    End Property

#End Region

#Region "画面ロード処理"

    '---------------------------------------------------------------------------
    '   機能：画面固有のロード処理
    '   引数：なし
    '
    '   戻値：なし
    '---------------------------------------------------------------------------
    Private Sub frm_Etc_BookID_Detail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'メインフォームにインスタンスを設定
        _frm_Etc_BookID_Detail2_Instance = Me


        '全てのキーの入力を参照するか設定
        KeyPreview = True

        '表示位置を設定
        Me.Left = 0
        ' KeyPreview lets the form's KeyPress handler see keys before the focused control does.
        Me.Top = 0

    End Sub

#End Region

#Region "キープレス処理"
    '-------------------------------------------------------------------------------
    '   機能：KeyPressイベント
    '         ※EnterKeyをTabKeyにする
    '
    '   備考：
    '-------------------------------------------------------------------------------
    Private Sub frm_Etc_BookID_Detail_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        'KeyPressで判別するのは、e.KeyCharプロパティを使用する

        '押下キーが改行の場合
        If e.KeyChar = vbCr Then
            'EnterKeyをTabKeyに置き換える
            '※e.Handled  => KeyPress イベントが処理されたことを示す
            '※SelectNextControl  => アクティブでコントロールの次の位置にフォーカスを移動する

            SelectNextControl(ActiveControl, True, True, False, True)

            ' Marking the key handled stops the Enter character from reaching the control that had
            ' focus.
            e.Handled = True


        End If
    End Sub
#End Region

#Region "戻るボタン"
    '※終了ボタン
    Private Sub Btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Exit.Click
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Returns False for an empty ID or for any error, and True otherwise. Exceptions are swallowed
    ''' here and never reach the caller.
    ''' </summary>
    Private Function GetBookInfo1(ByVal IN_BOOK_ID As String) As Boolean


        'データスキーマ
        Dim oRs As OleDbDataReader
        Dim oComm As OleDbCommand
        'コネクション
        Dim oConn As New OleDbConnection

        Dim strSql As String

        'コマンド
        oComm = New OleDbCommand

        'デフォルトをTrueに設定
        GetBookInfo1 = True

        'INパラメータが空であればExitFunction
        If IN_BOOK_ID = "" Then
            GetBookInfo1 = False

            Exit Function
        End If


        strSql = ""
        strSql = strSql & "SELECT "
        ' Each column is wrapped in IIF(ISNULL(...)) so a NULL comes back as a full-width space,
        ' and assigning it to a Text box never meets DBNull.
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.書名),'　',Ｔ＿図書詳細.書名) AS 書名, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.書名かな),'　',Ｔ＿図書詳細.書名かな) AS 書名かな , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.副書名),'　',Ｔ＿図書詳細.副書名) AS 副書名 , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.副書名かな),'　',Ｔ＿図書詳細.副書名かな) AS 副書名かな , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.叢書名等),'　',Ｔ＿図書詳細.叢書名等) AS 叢書名等 , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.叢書名等かな),'　',Ｔ＿図書詳細.叢書名等かな) AS 叢書名等かな , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.著者名),'　',Ｔ＿図書詳細.著者名) AS 著者名, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.著者名かな),'　',Ｔ＿図書詳細.著者名かな) AS 著者名かな, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.出版社),'　',Ｔ＿図書詳細.出版社) AS 出版社, "
        ' The 版年 column is returned under the alias 出版年.
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.版年),'　',Ｔ＿図書詳細.版年) AS 出版年, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.頁数),'　',Ｔ＿図書詳細.頁数) AS 頁数, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.本体価格),'　',Ｔ＿図書詳細.本体価格) AS 本体価格, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.ISBN),'　',Ｔ＿図書詳細.ISBN) AS ISBN, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.内容紹介),'　',Ｔ＿図書詳細.内容紹介) AS 内容紹介, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書詳細.件名),'　',Ｔ＿図書詳細.件名) AS 件名 "
        strSql = strSql & "FROM Ｔ＿図書詳細 "
        strSql = strSql & "WHERE Ｔ＿図書詳細.ID=? "

        Try

            'コネクションオープン
            oConn.ConnectionString = Connection
            oComm.Connection = oConn
            oComm.CommandText = strSql
            ' CDbl throws for an ID that is not numeric. That happens inside the Try, so the
            ' function returns False.
            oComm.Parameters.Add("@ID", OleDbType.Double).Value = CDbl(IN_BOOK_ID)
            oConn.Open()

            'コマンド実行
            oRs = oComm.ExecuteReader

            ' The result of Read is not checked. If no row matches, the column reads below throw,
            ' and the function returns False.
            oRs.Read()

            ' The series name goes on a second line, after a CR LF.
            Me.txtBookName.Text = oRs("書名") & vbCr & vbLf & oRs("叢書名等")
            Me.txtBookWritterName.Text = oRs("著者名")
            Me.txtBookSyuppannsya.Text = oRs("出版社")
            Me.txtBookNaiyou.Text = oRs("内容紹介")
        Catch oExcept As Exception


            If oRs Is Nothing = False Then
                oRs.Close()

            End If

            'コネクションクローズ
            If oConn Is Nothing = False Then
                oConn.Close()
            End If


            'デフォルト値をFalseを設定
            GetBookInfo1 = False

            ' Finally still runs after Exit Function, so the reader and connection are closed
            ' again there.
            Exit Function
        Finally

            If oRs Is Nothing = False Then
                oRs.Close()

            End If

            'コネクションクローズ
            If oConn Is Nothing = False Then
                oConn.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Has no As clause, so with Option Strict Off it returns an Object holding True or False. It
    ''' uses the same early exit and error pattern as GetBookInfo1.
    ''' </summary>
    Private Function GetBookInfo2(ByVal IN_BOOK_ID As String)

        'データスキーマ
        Dim oRs As OleDbDataReader
        Dim oComm As OleDbCommand
        'コネクション
        Dim oConn As New OleDbConnection

        Dim strSql As String

        'コマンド
        oComm = New OleDbCommand

        'デフォルトをTrueに設定
        GetBookInfo2 = True

        'INパラメータが空であればExitFunction
        If IN_BOOK_ID = "" Then
            GetBookInfo2 = False

            Exit Function
        End If

        strSql = ""
        strSql = strSql & "SELECT "
        ' 登録番号 and 受入日 are not wrapped with ISNULL, unlike the text columns.
        strSql = strSql & "Ｔ＿図書.登録番号, "
        strSql = strSql & "Ｔ＿図書.受入日 , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書.請求番号),'　',Ｔ＿図書.請求番号) AS 請求番号 , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書.保管場所),'　',Ｔ＿図書.保管場所) AS 保管場所 , "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書.媒体種別),'　',Ｔ＿図書.媒体種別) AS 媒体種別, "
        strSql = strSql & "IIF(ISNULL(Ｔ＿図書.別置記号),'　',Ｔ＿図書.別置記号) AS 別置記号 , "
        strSql = strSql & "Ｔ＿図書.不明図書フラグ , "
        strSql = strSql & "Ｔ＿図書.除籍フラグ , "
        strSql = strSql & "Ｔ＿図書.帯出禁止フラグ  "
        strSql = strSql & ",Ｔ＿図書.媒体種別CD "
        ' Joins Ｔ＿図書詳細, but every selected column comes from Ｔ＿図書.
        strSql = strSql & "FROM  Ｔ＿図書 LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID " & vbCrLf
        strSql = strSql & "WHERE Ｔ＿図書.ID=? "
        ' Only the first row is read, so when several rows share an ID, this ordering decides
        ' which row is used.
        strSql = strSql & "ORDER BY Ｔ＿図書.不明図書フラグ , Ｔ＿図書.除籍フラグ ,Ｔ＿図書.帯出禁止フラグ DESC"
        ' Receives 0 or 1 from GetRentalCount.
        Dim lBOOK_NO As Long    '図書の貸出中データが存在するかを返すために使用
        Try

            'コネクションオープン
            oConn.ConnectionString = Connection
            oComm.Connection = oConn
            oComm.CommandText = strSql
            oComm.Parameters.Add("@ID", OleDbType.Double).Value = CDbl(IN_BOOK_ID)
            oConn.Open()

            'コマンド実行
            oRs = oComm.ExecuteReader

            oRs.Read()

            Me.txtBookBunrui1.Text = oRs("請求番号")

            Me.txtBookHokanbasyo.Text = oRs("保管場所")

            ' The rental check runs before the flags are tested, even when a flag case decides the
            ' result.
            lBOOK_NO = GetRentalCount(oRs("登録番号"))

            ' Select Case True takes the first case that is true. The priority is: no lending,
            ' then withdrawn, then missing, then on loan, then available. For example, a book that
            ' is both withdrawn and on loan shows × with LOCAL_MSG(8).
            Select Case True

                '本が帯出を禁止されている場合
                Case CBool(oRs("帯出禁止フラグ"))
                    ' △ marks a book that may be used only inside the library.
                    Me.txtBookKasidasi1.Text = "△"
                    Me.txtBookKasidasi2.Text = LOCAL_MSG(7)

                    '本が除籍されている場合
                Case CBool(oRs("除籍フラグ"))
                    Me.txtBookKasidasi1.Text = "×"
                    Me.txtBookKasidasi2.Text = LOCAL_MSG(8)

                    '本が不明の場合
                Case CBool(oRs("不明図書フラグ"))
                    Me.txtBookKasidasi1.Text = "×"
                    Me.txtBookKasidasi2.Text = LOCAL_MSG(5)

                    '貸し出し中かを調べる
                Case lBOOK_NO = 1

                    Me.txtBookKasidasi1.Text = "×"
                    Me.txtBookKasidasi2.Text = LOCAL_MSG(9)
                ' No flag is set and no open loan was found, so the book can be lent.
                Case Else
                    Me.txtBookKasidasi1.Text = "○"
                    Me.txtBookKasidasi2.Text = LOCAL_MSG(6)

            End Select


        Catch oExcept As Exception


            If oRs Is Nothing = False Then
                oRs.Close()

            End If

            'コネクションクローズ
            If oConn Is Nothing = False Then
                oConn.Close()
            End If


            'デフォルト値をFalseを設定
            GetBookInfo2 = False

            Exit Function
        Finally

            If oRs Is Nothing = False Then
                oRs.Close()

            End If

            'コネクションクローズ
            If oConn Is Nothing = False Then
                oConn.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Returns 1 when Ｔ＿貸出 has any row for this registration number with 貸出中フラグ = 1, and 0
    ''' otherwise. Any error also gives 0, so a failed check shows the book as available.
    ''' </summary>
    Private Function GetRentalCount(ByVal IN_BOOK_NO As Double) As Long


        '戻り値デフォルトは0(借りられる）
        GetRentalCount = 0

        'データスキーマ
        Dim oRs As OleDbDataReader
        Dim oComm As New OleDbCommand

        'コネクション
        Dim oConn As New OleDbConnection

        'ＳＱＬ文の設定
        Dim strSql As String


        strSql = "SELECT 登録番号 "
        strSql = strSql & "FROM Ｔ＿貸出 "
        strSql = strSql & "WHERE 登録番号=? "
        strSql = strSql & "AND 貸出中フラグ= 1 "


        Try

            'オープン処理
            oConn.ConnectionString = Connection
            oComm.Connection = oConn
            oComm.CommandText = strSql
            oComm.Parameters.Add("@登録番号", OleDbType.Double).Value = IN_BOOK_NO
            oConn.Open()

            'コマンドの実行
            oRs = oComm.ExecuteReader


            ' HasRows tests for existence without reading any row, so two open loans still give 1.
            If oRs.HasRows = False Then


                'データがない場合は利用可能(0)
                GetRentalCount = 0

            Else
                'データがある場合は利用不可能(1)
                GetRentalCount = 1

            End If

        Catch ex As Exception


            'クローズ処理
            If oRs Is Nothing = False Then
                oRs.Close()
            End If

            'クローズ処理
            If oConn Is Nothing = False Then
                oConn.Close()
            End If


            '失敗場合
            GetRentalCount = 0

            Exit Function

        Finally

            'クローズ処理
            If oRs Is Nothing = False Then
                oRs.Close()
            End If

            'クローズ処理
            If oConn Is Nothing = False Then
                oConn.Close()
            End If


        End Try


    End Function

    ''' <summary>
    ''' Closes the form, the same as Btn_Exit.
    ''' </summary>
    Private Sub btmQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btmQuit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' モードによって、メッセージを変更する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Local_Msg_Set()
        'システムモードの値によって、表示メッセージを変更する
        If School_Mode = 0 Then
            ' Mode 0 uses wording written only in hiragana, and any other mode uses kanji wording.
            ' GetBookInfo2 reads indexes 5 (missing), 6 (available), 7 (in-library use only), 8
            ' (cannot be borrowed) and 9 (on loan).
            LOCAL_MSG(0) = "どくしょかんそうぶん"
            LOCAL_MSG(1) = "ほかの、パソコンでにゅうりょくちゅうです。"
            LOCAL_MSG(2) = "とうろくばんごうエラー"
            LOCAL_MSG(3) = "この本は、とうろくされてません。"
            LOCAL_MSG(4) = "とうろくばんごうエラー"
            LOCAL_MSG(5) = "この本は、ふめいになっています。"
            LOCAL_MSG(6) = "かしだしできます。"
            LOCAL_MSG(7) = "としょかんでりようしてください。"
            LOCAL_MSG(8) = "かりれない本です。"
            LOCAL_MSG(9) = "かしだしちゅうのため、かしだしできません。"
            LOCAL_MSG(10) = ""
        Else
            LOCAL_MSG(0) = "読書感想文"
            LOCAL_MSG(1) = "現在、他のパソコンで入力中です。"
            LOCAL_MSG(2) = "登録番号入力時エラー"
            LOCAL_MSG(3) = "該当する図書情報が存在しません。"
            LOCAL_MSG(4) = "登録番号入力時エラー"
            LOCAL_MSG(5) = "指定した図書は不明図書になっています。"
            LOCAL_MSG(6) = "貸出できます。"
            LOCAL_MSG(7) = "館内で利用してください。"
            LOCAL_MSG(8) = "除籍図書となっています。"
            LOCAL_MSG(9) = "貸出中のため、貸出できません。"
            LOCAL_MSG(10) = ""
        End If


    End Sub

    Private Sub btmPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btmPrint.Click

    End Sub

End Class
