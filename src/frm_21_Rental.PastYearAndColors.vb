' Code for the lending form that checks loans, reads class loans from a past-year database, finds
' overdue records, marks books as returned, and sets the form's colours, sounds and input focus.
' Henkyakus reuses the form-wide Cn and SQL objects, and MEErrar reuses Cn2. M_KClass and M_H
' build a new connection and command on every call. M_H writes the return date held in Nitiji_K,
' which lbl_Kasidasi_TextChanged sets from the loan-date label. The focus handlers restart
' Timer_Clear, and its Tick handler resets the screen. Every database routine appends exceptions
' to SPJr_ERR.txt in the startup folder.
Imports System.Data.SqlClient
Imports main.MC

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '接続文字列の設定
    '接続文字列の設定

    '「BaseInfo」クラスのデータを参照する変数
    '「LOCAL_MSG」クラスのデータを参照する変数


    '---------------------------------------------------------------
    ' 関数名 Henkyakus
    ' 機能   PC起動時の返却処理
    ' 返り値 貸出中の有無
    '---------------------------------------------------------------

    Private Function Henkyakus() As String

        Dim strFiscalYaerStart As String
        Dim strFiscalYearEnd As String
        Dim DR As SqlDataReader
        Dim strSQL As String

        ' Finds the book m_strBeforeBookNo only while it has a loan row with the on-loan flag set
        ' to 1. A loan-date range for the current fiscal year is appended to this query below.
        strSQL = "SELECT Ｔ＿図書.登録番号 "
        strSQL = strSQL + "FROM Ｔ＿図書 INNER JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号 "
        strSQL = strSQL + "WHERE Ｔ＿貸出.貸出中フラグ=1 "
        strSQL = strSQL + "AND Ｔ＿図書.登録番号= @BookNo"

        Dim strDayWhere As String = ""

        ' The fiscal year runs from April 1 to March 31, so January to March belong to the year
        ' that began the previous April. For example, February 2025 gives '2024/04/01' to
        ' '2025/03/31', and May 2025 gives '2025/04/01' to '2026/03/31'.
        Select Case Month(Now)
            Case 1, 2, 3
                '過年度
                strFiscalYaerStart = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                strFiscalYearEnd = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                '過年度＋１
                strFiscalYaerStart = "'" & Year(Now) & "/04/01'"
                strFiscalYearEnd = "'" & (Year(Now) + 1) & "/03/31'"
        End Select

        ' Both bounds already carry their own quotes, so wrapping them again gives text such as
        ' between ''2024/04/01'' and ''2025/03/31''. The Replace just below collapses each doubled
        ' quote to one, which leaves between '2024/04/01' and '2025/03/31'.
        strDayWhere = " Ｔ＿貸出.貸出年月日 between '" & strFiscalYaerStart & "' and '" & strFiscalYearEnd & "' "

        If strDayWhere <> "" Then
            '文字列置換
            strDayWhere = Replace(strDayWhere, "''", "'")
        End If

        '期間の指定
        strSQL = strSQL & " AND (" & strDayWhere _
        & ") " & vbCrLf

        Try
            ' SQL is shared with the rest of the form, so clearing its parameters first stops an
            ' @BookNo left by an earlier call from being added twice.
            SQL.CommandText = strSQL
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@BookNo", m_strBeforeBookNo)
            '接続
            If Cn.State = ConnectionState.Closed Then
                ' The connection string and the command's connection are set only while Cn is
                ' closed. An already open Cn is used as it stands.
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            'SQLの実行
            DR = SQL.ExecuteReader
            ' The Boolean result is returned through the String return type, so the caller gets
            ' the text of True or False. The Catch path leaves through Exit Function, which gives
            ' the default value for String.
            If DR.HasRows = False Then
                Return False
            Else
                DR.Read()
                Return True
            End If
        Catch oExcept As Exception
            Dim Mssage As String
            ' The message holds the current time, the full exception text and the routine name.
            ' StreamWriter opened with True appends to SPJr_ERR.txt in the system default
            ' encoding.
            Mssage = vbCrLf & vbCrLf & CStr(Now) & ":" & oExcept.ToString & " :Henkyakus"
            Dim reader As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            reader.Write(Mssage)
            reader.Close()

            '後処理
            If Not DR Is Nothing Then
                DR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

            '処理を抜ける
            Exit Function
        Finally
            '後処理
            If Not DR Is Nothing Then
                DR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    '---------------------------------------------------------------
    ' 関数名 Color_Chenge
    ' 機能   背景色変更
    ' 返り値 無し
    '---------------------------------------------------------------
    Private Sub Color_Chenge()
        ' Chooses colours by comparing the mode label with local messages 10 and 11, which the
        ' inline notes mark as class lending and class return. Any other mode leaves the colours
        ' unchanged.
        Select Case lbl_Proc.Text()
            Case m_LOCAL_MSG(10) '"クラス貸出"
                ' When the name box shows the class-lending placeholder, the colours are left as
                ' they are. Any other name gets the pale blue form and blue mode label.
                If txt_Simei.Text = "*クラス貸出*" Then
                Else
                    Me.BackColor = System.Drawing.Color.FromArgb(234, 234, 255)
                    lbl_Proc.BackColor = Color.Blue
                    lbl_Proc.ForeColor = Color.White
                End If
            Case m_LOCAL_MSG(11) '"クラス返却"
                ' When Cls equals 1, a class return gets the plain grey form from
                ' Color_Chenge_Class. Otherwise it gets a pale red form and a red mode label.
                If Cls = 1 Then
                    Call Color_Chenge_Class()
                Else
                    Me.BackColor = System.Drawing.Color.FromArgb(255, 250, 250)
                    lbl_Proc.BackColor = Color.Red
                    lbl_Proc.ForeColor = Color.White
                End If
            Case Else
        End Select
    End Sub

    '---------------------------------------------------------------
    ' 関数名 Color_Chenge_Class
    ' 機能   背景色変更（クラス）
    ' 返り値 無し
    '---------------------------------------------------------------
    Private Sub Color_Chenge_Class()
        Me.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
    End Sub

    '---------------------------------------------------------------
    ' 関数名 Chenge_Color
    ' 機能   文字の背景色と装飾変更
    ' 返り値 無し
    '---------------------------------------------------------------
    Private Sub Chenge_Color(ByVal non As Integer)
        ' Styles the Mssage label by case number. Case 1 gives a transparent background with
        ' Mincho 15.75. Case 2 gives red with Gothic 20.25 and plays SpWave.WAV. Case 3 gives
        ' light yellow with Gothic 20.25 and plays SpWave3.WAV. Case 4 gives transparent with
        ' Gothic 21.75 and the ActiveCaption text colour. Any other number changes nothing.
        Select Case non
            Case 1
                Mssage.BackColor = System.Drawing.Color.Transparent
                Mssage.Font = New System.Drawing.Font("ＭＳ 明朝", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
                Mssage.ForeColor = System.Drawing.SystemColors.ControlText
            Case 2
                Mssage.BackColor = System.Drawing.Color.Red
                Mssage.Font = New System.Drawing.Font("ＭＳ ゴシック", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))

                Mssage.ForeColor = System.Drawing.Color.Black
                Dim strPath As String
                strPath = Application.StartupPath & "\Wave\SpWave.WAV"

                Try
                    ' The sound file is found under the Wave folder beside the executable. Only
                    ' DllNotFoundException is handled here, and any other exception from PlaySound
                    ' reaches the caller.
                    Call PlaySound(strPath, 0, 1)
                Catch ex As DllNotFoundException
                    'winmm.dll の無い環境では音を鳴らさない
                End Try
                Exit Sub
            Case 3
                Mssage.BackColor = System.Drawing.Color.LightYellow
                Mssage.Font = New System.Drawing.Font("ＭＳ ゴシック", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
                '表示内容を明るくする
                Mssage.ForeColor = System.Drawing.Color.Black

                Dim strPath As String
                strPath = Application.StartupPath & "\Wave\SpWave3.WAV"

                Try
                    Call PlaySound(strPath, 0, 1)
                Catch ex As DllNotFoundException
                    'winmm.dll の無い環境では音を鳴らさない
                End Try
                Exit Sub
            Case 4
                Mssage.BackColor = System.Drawing.Color.Transparent
                Mssage.Font = New System.Drawing.Font("ＭＳ ゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
                Mssage.ForeColor = System.Drawing.SystemColors.ActiveCaption
            Case Else
        End Select
    End Sub

    '***********************************************************************
    '   関数名  :   M_KClass
    ' 
    '   機能    :   クラス貸出明細リストデータ取得（過年度）
    '
    '   備考    :   なし
    '
    '   返り値  :   処理結果
    '
    '***********************************************************************
    Private Function M_KClass(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String)

        ' Fills m_tblRental_Kanendo with class loans read from the past-year database named by
        ' m_Connection_Kanendo. It returns True after a complete read and False after a logged
        ' exception. The table is emptied first, so an empty result leaves no rows.
        Dim m_dr As SqlDataReader
        Dim m_Cn As New SqlClient.SqlConnection
        Dim m_Sql As New SqlClient.SqlCommand

        '------
        'ﾃﾞｰﾀｸﾘｱ
        m_tblRental_Kanendo.Rows.Clear()

        'ﾃｰﾌﾞﾙがｸﾘｱできてないときの対応
        If m_tblRental_Kanendo.Columns.Count = 0 Then
            ' The ten columns are rebuilt only when the table has none. Their order must match the
            ' ten values added for each row in the loop below.
            m_tblRental_Kanendo.Clear()
            m_tblRental_Kanendo.Columns.Clear()
            m_tblRental_Kanendo.Columns.Add(New DataColumn("書名", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("返却予定日", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("請求番号", GetType(String)))
            '2003.7.23 ADD
            m_tblRental_Kanendo.Columns.Add(New DataColumn("延長", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("取消", GetType(String)))
            m_tblRental_Kanendo.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If


        'SQL文の設定
        Dim sql_txt As String
        sql_txt = "SELECT "
        ' When Information_Protect is True, every title comes back as a fixed mask, so titles are
        ' never read from the past-year data.
        If m_gBaseInfo.Information_Protect = True Then
            sql_txt &= "'**************' AS 書名, "
        Else
            sql_txt &= "ISNULL(Ｔ＿貸出.書名,'')AS 書名, "
        End If
        sql_txt &= "Ｔ＿貸出.登録番号, "
        sql_txt &= "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        sql_txt &= "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        sql_txt &= "'×' AS 貸出フラグ, "
        sql_txt &= "ISNULL(Ｔ＿貸出.返却年月日,'') AS 返却日 , "
        sql_txt &= "ISNULL(Ｔ＿貸出.請求番号,'')AS 請求番号, "
        sql_txt &= "0 AS 状況_LONG "
        sql_txt &= "FROM Ｔ＿貸出 "
        ' Student number 0 selects class loans rather than loans to a student. The flag column is
        ' always the literal '×', and 状況_LONG is always 0.
        sql_txt &= "WHERE Ｔ＿貸出.生徒番号=0 "
        ' An empty department value matches rows whose department is a single space, and no @Gakka
        ' parameter is added. Grade and class are always passed as parameters.
        If IN_Gakka = "" Then
            sql_txt &= "AND Ｔ＿貸出.学科=' ' "
        Else
            sql_txt &= "AND Ｔ＿貸出.学科=@Gakka "
            m_Sql.Parameters.AddWithValue("@Gakka", IN_Gakka)
        End If
        sql_txt &= "AND Ｔ＿貸出.学年=@Gakunen "
        m_Sql.Parameters.AddWithValue("@Gakunen", IN_Gakunen)
        sql_txt &= "AND Ｔ＿貸出.クラス=@Class "
        m_Sql.Parameters.AddWithValue("@Class", IN_Class)
        ' With RentalResultsIndication at 0 or 1, only loans still out and past their due date are
        ' listed. The due date is compared as yyyy/MM/dd text against today's date, so 2024/05/09
        ' sorts before 2024/05/10.
        If m_gBaseInfo.RentalResultsIndication = 0 Or m_gBaseInfo.RentalResultsIndication = 1 Then
            sql_txt &= "AND Ｔ＿貸出.貸出中フラグ=1 AND Ｔ＿貸出.返却予定日 < '" & Format(Now, "yyyy/MM/dd") & "' "
        End If

        '(ADD)2003.02.04
        Try
            'SQLの構築
            m_Cn.ConnectionString = m_Connection_Kanendo
            m_Sql.Connection = m_Cn

            m_Sql.CommandText = sql_txt
            '接続
            m_Cn.Open()
            'SQLの実行
            m_dr = m_Sql.ExecuteReader()

            '取得したデータ件数分ループ
            Do While m_dr.Read()

                ' A null call number becomes an empty string. The 延長 and 取消 columns receive the
                ' paths of the en.jpg and tori.jpg images under ImagePath. AcceptChanges after
                ' each row leaves every loaded row unchanged, so the rows count as loaded rather
                ' than as edits.
                If m_dr.Item("請求番号") Is DBNull.Value Then
                    'データ行を追加
                    m_tblRental_Kanendo.Rows.Add(New Object() {CType(m_dr.Item("書名"), String) _
                                                , CType(m_dr.Item("登録番号"), Double) _
                                                , CType(m_dr.Item("貸出年月日"), String) _
                                                , CType(m_dr.Item("返却予定日"), String) _
                                                , CType(m_dr.Item("貸出フラグ"), String) _
                                                , CType(m_dr.Item("返却日"), String) _
                                                , "" _
                                                , ImagePath & "en.jpg" _
                                                , ImagePath & "tori.jpg" _
                                                , m_dr.Item("状況_LONG")})
                Else
                    'データ行を追加
                    m_tblRental_Kanendo.Rows.Add(New Object() {CType(m_dr.Item("書名"), String) _
                                                , CType(m_dr.Item("登録番号"), Double) _
                                                , CType(m_dr.Item("貸出年月日"), String) _
                                                , CType(m_dr.Item("返却予定日"), String) _
                                                , CType(m_dr.Item("貸出フラグ"), String) _
                                                , CType(m_dr.Item("返却日"), String) _
                                                , CType(m_dr.Item("請求番号"), String) _
                                                , ImagePath & "en.jpg" _
                                                , ImagePath & "tori.jpg" _
                                                , m_dr.Item("状況_LONG")})
                End If

                '変更をコミットする
                m_tblRental_Kanendo.AcceptChanges()

            Loop
        Catch oExcept As Exception
            ' The exception is logged with the routine name, and False is returned. The Finally
            ' block still runs after the Return.
            Dim Mssage As String
            Mssage = vbCrLf & vbCrLf & CStr(Now) & ":" & oExcept.ToString & " :M_KClass"
            Dim reader As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            reader.Write(Mssage)
            reader.Close()

            '後処理
            If Not m_dr Is Nothing Then
                m_dr.Close()
            End If

            If m_Cn.State = ConnectionState.Open Then
                m_Cn.Close()
            End If

            '処理を中断する
            Return False
        Finally

            '後処理
            If Not m_dr Is Nothing Then
                m_dr.Close()
            End If

            If m_Cn.State = ConnectionState.Open Then
                m_Cn.Close()
            End If

        End Try

        ' This line is reached only when the read loop finished without an exception.
        Return True

    End Function

    '***********************************************************************
    '   関数名  :   MEErrar
    ' 
    '   機能    :   エラーレポート
    '
    '   備考    :   なし
    '
    '   返り値  :   延滞データの有無
    '
    '   機能説明:   貸出一覧
    '
    '***********************************************************************
    Private Function MEErrar() As Boolean

        ' Reports whether any loan still out has a due date before April 1 of the current fiscal
        ' year. That means an overdue loan carried over from an earlier fiscal year.
        Dim DR As SqlClient.SqlDataReader
        Dim LEND_DATE As String
        Dim TodayDate As Date
        Dim RT As Date

        Select Case Month(Now)
            Case 1, 2, 3
                ' For example, any date from January to March 2025 gives 2024/04/01, and any date
                ' from April to December 2025 gives 2025/04/01. RT does not take part in the
                ' query.
                TodayDate = CDate(CStr(Year(Now) - 1) & "/04/01")
                RT = Format(Now, "yyyy/MM/dd")

            Case Else
                TodayDate = CDate(CStr(Year(Now)) & "/04/01")
                RT = Format(Now, "yyyy/MM/dd")

        End Select

        ' A guest code of 0 means a class loan, matched by the department, grade and class labels.
        ' Any other value is matched as a student number. The CDbl conversion runs outside the
        ' Try, so non-numeric text throws to the caller.
        If CDbl(txt_GuestCode.Text) = 0 Then

            LEND_DATE = "SELECT Ｔ＿貸出.返却予定日 "
            LEND_DATE = LEND_DATE & "FROM Ｔ＿貸出 "
            LEND_DATE = LEND_DATE & "WHERE Ｔ＿貸出.生徒番号 = "
            LEND_DATE = LEND_DATE & CStr(0) & " "
            LEND_DATE = LEND_DATE & "And Ｔ＿貸出.学科 = @Gakka "
            LEND_DATE = LEND_DATE & " And Ｔ＿貸出.学年 = "
            LEND_DATE = LEND_DATE & "@Gakunen "
            LEND_DATE = LEND_DATE & " And Ｔ＿貸出.クラス = @Class "

            LEND_DATE = LEND_DATE & "And Ｔ＿貸出.返却予定日 < '"
            ' The Date is turned into text with the current culture's date format when it is
            ' joined to the string, and the text is then quoted as a literal.
            LEND_DATE = LEND_DATE & TodayDate
            LEND_DATE = LEND_DATE & "' And Ｔ＿貸出.貸出中フラグ = 1 "
            LEND_DATE = LEND_DATE & "GROUP BY Ｔ＿貸出.返却予定日"
        Else
            LEND_DATE = "SELECT Ｔ＿貸出.返却予定日 "
            LEND_DATE = LEND_DATE & "FROM Ｔ＿貸出 "
            LEND_DATE = LEND_DATE & "WHERE Ｔ＿貸出.生徒番号 = "
            LEND_DATE = LEND_DATE & "@GuestCode "
            LEND_DATE = LEND_DATE & "And Ｔ＿貸出.返却予定日 < '"
            LEND_DATE = LEND_DATE & TodayDate
            LEND_DATE = LEND_DATE & "' And Ｔ＿貸出.貸出中フラグ = 1 "
            LEND_DATE = LEND_DATE & "GROUP BY Ｔ＿貸出.返却予定日"
        End If

        Try
            ' Cn2 is shared by the form. Each call sets its connection string and creates a new
            ' command from it, so no parameters carry over from an earlier call.
            Cn2.ConnectionString = m_Connection
            SQL2 = Cn2.CreateCommand()
            SQL2.CommandText = LEND_DATE
            ' All four parameters are added whichever query was built. The branch chosen above
            ' decides which of them the SQL uses.
            SQL2.Parameters.AddWithValue("@Gakka", lbl_Gakka.Text)
            SQL2.Parameters.AddWithValue("@Gakunen", lbl_Gakunen.Text)
            SQL2.Parameters.AddWithValue("@Class", lbl_Class.Text)
            SQL2.Parameters.AddWithValue("@GuestCode", CDbl(txt_GuestCode.Text))
            Cn2.Open()
            DR = SQL2.ExecuteReader()

            ' Only the presence of rows counts. The grouping by due date does not change whether
            ' any row exists.
            If DR.HasRows = False Then
                Return False
            Else
                Return True
            End If

        Catch oExcept As Exception
            Dim Mssage As String
            Mssage = vbCrLf & vbCrLf & CStr(Now) & ":" & oExcept.ToString & " :"
            Dim reader As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            reader.Write(Mssage)
            reader.Close()

            '処理を抜ける
            Return False
        Finally

            '後処理
            If Not DR Is Nothing Then
                DR.Close()
            End If
            If Cn2.State = ConnectionState.Open Then

                Cn2.Close()
            End If
        End Try

    End Function

    '***********************************************************************
    '   関数名  :   GetAllFiles
    ' 
    '   機能    :   ディレクトリ配下の全てファイルを取得する
    '
    '   備考    :   なし
    '
    '   返り値  :   なし
    '
    '   機能説明:   全てファイルを取得する
    '***********************************************************************
    Private Sub GetAllFiles(ByVal folder As String, ByVal searchPattern As String, ByRef files As ArrayList)

        'フォルダにあるすべてのファイルを取得
        Dim fs As String() = System.IO.Directory.GetFiles(folder, searchPattern)
        ' Files from this folder are added before any subfolder is searched, so the list comes out
        ' depth-first in directory order. Errors from GetFiles or GetDirectories are not caught
        ' and stop the whole walk.
        files.AddRange(fs)
        'フォルダにあるすべてのサブフォルダーを取得
        Dim ds As String() = System.IO.Directory.GetDirectories(folder)
        'サブフォルダーにあるすべてのファイルを取得ループ
        For Each d As String In ds
            ' The same list is passed down each recursive call, so every file found at any depth
            ' is added to the caller's ArrayList.
            Me.GetAllFiles(d, searchPattern, files)
        Next d

    End Sub
    '***********************************************************************
    '   関数名  :   Kanendo_Henkyaku
    ' 
    '   機能    :   過年度返却
    '
    '   備考    :   なし
    '
    '   返り値  :   Boolen
    '
    '   機能説明:   過年度の貸出データの返却する
    '               Rental_Henkyakuの過年度Ver
    '               frm_26_Update_Rental！T_Update処理Ｔ＿貸出更新処理をM_Kを使用
    '***********************************************************************
    Private Function Kanendo_Henkyaku(ByVal BookNo As Double, Optional ByVal NextKasidasi_FLG As Boolean = False) As Boolean

        ' Sets TC to 1 and marks the book returned through M_H. It returns True whatever M_H did,
        ' because M_H logs its own errors and reports nothing back.
        Dim m_Cn As New SqlClient.SqlConnection
        Dim m_Sql As New SqlClient.SqlCommand

        '処理中
        TC = 1

        Call M_H(BookNo, GetServerConnection())

        Return True

    End Function

    '***********************************************************************
    '   関数名  :   M_H
    ' 
    '   機能    :   返却日の設定を行う（ﾅｼﾞｮｴｯﾄ）
    '
    '   備考    :   なし
    '
    '   返り値  :   なし
    '
    '   機能説明:   frm_26_Update_Rental！T_Update処理
    '***********************************************************************
    Private Function M_H(ByVal IN_BookNo As Double, ByVal IN_Connection As String)


        Dim m_Connection As String
        Dim m_cn As New SqlClient.SqlConnection
        Dim m_Sql As New SqlClient.SqlCommand
        Dim m_strUpdate As String

        Try
            ' Sets the flag to 0 and writes the return date only on rows still flagged as on loan
            ' for this book, so running it again for the same book changes nothing. The date
            ' literal opens with a quote and a space.
            m_strUpdate = "UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 0, Ｔ＿貸出.返却年月日 = ' "
            ' Nitiji_K comes from lbl_Kasidasi_TextChanged as the loan-date label's date. If that
            ' handler has not yet run, the value it leaves here is whatever Nitiji_K held before.
            m_strUpdate = m_strUpdate & Nitiji_K & "' "
            m_strUpdate = m_strUpdate & "WHERE Ｔ＿貸出.貸出中フラグ=1 AND Ｔ＿貸出.登録番号= "
            ' The book number is joined in as text. A whole Double such as 12345 becomes 12345.
            m_strUpdate = m_strUpdate & CStr(IN_BookNo)
            ' The connection string is fetched from GetServerConnection here, not taken from
            ' IN_Connection.
            m_Connection = GetServerConnection()
            'SQLの構築
            m_cn.ConnectionString = m_Connection
            m_Sql.Connection = m_cn
            m_cn.Open()
            m_Sql.CommandText = m_strUpdate
            ' The number of updated rows is not checked, so a book with no open loan passes
            ' without any error.
            m_Sql.ExecuteNonQuery()

        Catch oExcept As Exception
            Dim Mssage As String
            Mssage = vbCrLf & vbCrLf & CStr(Now) & ":" & oExcept.ToString & " :M_H"
            Dim reader As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            reader.Write(Mssage)
            reader.Close()

            '後処理
            If m_cn.State = ConnectionState.Open Then
                m_cn.Close()
            End If

            '処理を抜ける
            Exit Function
        End Try
        '後処理
        If m_cn.State = ConnectionState.Open Then
            m_cn.Close()
        End If


    End Function

    ''' <summary>
    ''' Hides both date pickers and restarts the clear timer. The focus then depends on whether the
    ''' on-hold list, the read-only guest box or normal entry applies.
    ''' </summary>
    Private Sub txt_BooksCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_BooksCode.GotFocus
        dtp_Now.Visible = False
        dtp_HenkouYotei.Visible = False

        ' A ClearTime of 0 or less leaves Timer_Clear as it is, so the automatic screen clear is
        ' not started from this box.
        If m_gBaseInfo.ClearTime > 0 Then
            Timer_Clear.Enabled = True
            Timer_Clear.Interval = m_gBaseInfo.ClearTime
        End If
        '保留一覧リストボックスが表示されている時
        If Group_Code.Visible = True Then
            ' While the on-hold list Group_Code is shown, the guest and book boxes are disabled,
            ' and focus moves to txt_AllCode.
            txt_GuestCode.TabStop = False
            txt_GuestCode.Enabled = False
            btn_Search.Enabled = False
            txt_BooksCode.TabStop = False
            txt_BooksCode.Enabled = False
            txt_AllCode.Focus()
        ElseIf txt_GuestCode.ReadOnly = True Then
            ' A read-only guest code means a guest has already been entered. Guest entry and
            ' search are locked, and only the book box is highlighted.
            txt_GuestCode.TabStop = False
            txt_GuestCode.Enabled = False
            btn_Search.Enabled = False
            txt_BooksCode.BackColor = System.Drawing.Color.Khaki
        Else
            ' Khaki marks the box that has focus, and the LostFocus handler puts it back to white.
            txt_BooksCode.TabStop = True
            txt_BooksCode.Enabled = True
            txt_BooksCode.BackColor = System.Drawing.Color.Khaki
        End If
    End Sub

    Private Sub txt_BooksCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_BooksCode.LostFocus
        txt_BooksCode.BackColor = System.Drawing.Color.White
    End Sub

    ''' <summary>
    ''' Follows the same rules as the book box, and also refreshes the history grid when the on-hold
    ''' list is shown or the guest code is empty.
    ''' </summary>
    Private Sub txt_GuestCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_GuestCode.GotFocus
        dtp_Now.Visible = False
        dtp_HenkouYotei.Visible = False

        If m_gBaseInfo.ClearTime > 0 Then
            Timer_Clear.Enabled = True
            Timer_Clear.Interval = m_gBaseInfo.ClearTime
        End If
        '保留一覧リストボックスが表示されている時
        If Group_Code.Visible = True Then
            txt_GuestCode.TabStop = False
            txt_GuestCode.Enabled = False
            btn_Search.Enabled = False
            txt_BooksCode.TabStop = False
            txt_BooksCode.Enabled = False
            txt_AllCode.Focus()
            dgHistory.Refresh()
        ElseIf txt_GuestCode.ReadOnly = True Then
            txt_GuestCode.TabStop = False
            txt_GuestCode.Enabled = False
            btn_Search.Enabled = False
        Else
            If (txt_GuestCode.Text = "") Then
                dgHistory.Refresh()
            End If
            txt_BooksCode.TabStop = True
            txt_BooksCode.Enabled = True
            txt_GuestCode.BackColor = System.Drawing.Color.Khaki
        End If
    End Sub

    Private Sub txt_GuestCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_GuestCode.LostFocus
        txt_GuestCode.BackColor = System.Drawing.Color.White
    End Sub

    '---------------------------------------------------------------
    ' プロシージャ名 m_tblRental_ColumnChanged
    ' 機能   編集状態に変更する
    ' 返り値 無し
    '---------------------------------------------------------------
    Private Sub m_tblRental_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles m_tblRental.ColumnChanged

        ' Any value change in the rental table, while the grid's current cell is in column 1,
        ' sends focus back to the book-code box.
        If dgHistory.CurrentCell.ColumnNumber = 1 Then
            txt_BooksCode.Focus()
        End If


    End Sub

    Private Sub dgHistory_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgHistory.MouseUp
        'データグリッドビューのクリックがすんだら初期状態に戻す
        If m_tblRental.Rows.Count = 0 Then
            ' An empty table also clears the caption, so the 40-record note appears only when
            ' there are rows.
            dgHistory.CaptionText = ""
        Else
            '--指定行の選択-------------
            dgHistory.Select(dgHistory.CurrentCell.RowNumber)
            ' Selecting the row and then setting the same cell again keeps the highlighted row and
            ' the current cell together after a click.
            dgHistory.CurrentCell = New DataGridCell(dgHistory.CurrentCell.RowNumber, dgHistory.CurrentCell.ColumnNumber)
            '-------------------
            dgHistory.CaptionText = "※返却処理済貸出データは40件のみ表示されます。"
        End If
        ' Focus goes back to the on-hold entry box, to an empty enabled guest box, or to the book
        ' box, in that order of precedence.
        If Group_Code.Visible = True Then
            txt_AllCode.Focus()
        ElseIf txt_GuestCode.Enabled = True And txt_GuestCode.Text.Length = 0 Then
            txt_GuestCode.Focus()
        Else
            txt_BooksCode.Focus()
        End If
        dgHistory.Refresh()

    End Sub

    ''' <summary>
    ''' Restarts the clear timer just like the other entry boxes, but does not change any box's
    ''' state.
    ''' </summary>
    Private Sub txt_AllCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_AllCode.GotFocus

        dtp_Now.Visible = False
        dtp_HenkouYotei.Visible = False

        If m_gBaseInfo.ClearTime > 0 Then
            Timer_Clear.Enabled = True
            Timer_Clear.Interval = m_gBaseInfo.ClearTime
        End If

    End Sub

    '---------------------------------------------------------------
    ' プロシージャ名 Timer_Clear_Tick
    ' 機能   タイマー処理
    ' 返り値 無し
    '---------------------------------------------------------------
    Private Sub Timer_Clear_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Clear.Tick
        ' FormInfoClear(True) resets the form, and then the rental rows are removed and the grid
        ' is repainted.
        Call FormInfoClear(True)

        m_tblRental.Rows.Clear()
        dgHistory.Refresh()

        ' Focus goes to the on-hold box when it is shown, to the guest box in class-lending mode,
        ' and to the book box otherwise. The message label then goes back to T_LibraryMessage.
        If Group_Code.Visible = True Then
            txt_AllCode.Focus()
        ElseIf lbl_Proc.Text = m_LOCAL_MSG(10) Then     'クラス貸出
            txt_GuestCode.Focus()
        Else
            txt_BooksCode.Focus()
        End If
        Mssage.Text = T_LibraryMessage
    End Sub

    Private Sub lbl_Kasidasi_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl_Kasidasi.TextChanged

        ' Text that is not a date leaves both dtp_Now and Nitiji_K unchanged.
        If IsDate(lbl_Kasidasi.Text) Then
            ' Only the year, month and day are kept. For example, 2024/05/10 13:45 becomes
            ' 2024/05/10 00:00.
            dtp_Now.Value = New Date(CInt(CStr(CDate(lbl_Kasidasi.Text).Year)) _
                                        , CInt(CStr(CDate(lbl_Kasidasi.Text).Month)) _
                                        , CInt(CStr(CDate(lbl_Kasidasi.Text).Day)))
            dtp_Now.CustomFormat = GetWareki(dtp_Now.Value)
            ' With the time at midnight, CStr gives just the date. That date is what M_H writes as
            ' the return date.
            Nitiji_K = CStr(dtp_Now.Value)
        End If

    End Sub
End Class
