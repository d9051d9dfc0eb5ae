' Looks up loan and reservation rows in SQL Server and turns them into screen output:
' CreateRental_Class_WK4 fills the work table m_tblRental_WK4, and the other functions write text
' to Mssage and may recolour it through Chenge_Color. CreateRental_Class_WK4, CreateYoyakuMessage
' and CreateMessage share the form-level Cn connection and SQL command, and each one closes Cn and
' clears SQL's parameters in Finally, so the next caller finds them reset. CreateYoyakuMessage
' calls Junban while its own reader is still open. Junban first calls YoyakuID, which leaves its
' result in the form-level BOOKID that Junban then reads. Every Catch appends a timestamped
' exception text to SPJr_ERR.txt in the startup folder.
Option Strict Off
Option Explicit On

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form
#Region " SQL定義 "
#End Region
#Region " Form変数定義 "
#End Region

    ''' <summary>
    ''' Returns True after loading the rows, or False after logging an exception. An empty IN_Gakka
    ''' drops the 学科 condition, while 学年 and クラス are always matched, with Nothing bound as "".
    ''' </summary>
    Public Function CreateRental_Class_WK4(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String) As Boolean
        Dim STR_SQL_WK As String
        Dim str_Todate1 As String
        Dim str_Todate2 As String
        ' Rows are emptied on each call so the table holds only this call's results; columns
        ' persist, so the schema below is built only on the first call.
        m_tblRental_WK4.Rows.Clear()

        If m_tblRental_WK4.Columns.Count = 0 Then
            m_tblRental_WK4.Clear()
            m_tblRental_WK4.Columns.Clear()
            ' Rows are later added as a positional object array, so this column order must match
            ' nData indexes 0 to 9 in the read loop.
            Call m_tblRental_WK4.Columns.Add(New DataColumn("書名", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("返却予定日", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("請求番号", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("延長", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("取消", GetType(String)))
            Call m_tblRental_WK4.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        Dim c_reader As SqlClient.SqlDataReader

        STR_SQL_WK = "SELECT "
        ' When Information_Protect is True, every row's title is replaced by a fixed asterisk
        ' string inside the query itself.
        If m_gBaseInfo.Information_Protect = True Then
            STR_SQL_WK = STR_SQL_WK & "'**************' AS 書名, "
        Else
            STR_SQL_WK = STR_SQL_WK & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
        End If
        STR_SQL_WK = STR_SQL_WK & "Ｔ＿貸出.登録番号, "
        STR_SQL_WK = STR_SQL_WK & "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        STR_SQL_WK = STR_SQL_WK & "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        ' Flag 1 gives '△' and 状況_LONG 3; any other value, including 0, gives '○' and 4. The read
        ' loop reads these columns by the aliases 貸出フラグ and 返却日, not by the table column names.
        STR_SQL_WK = STR_SQL_WK & "(CASE Ｔ＿貸出.貸出中フラグ WHEN 1 THEN '△' ELSE '○' END) AS 貸出フラグ, "
        STR_SQL_WK = STR_SQL_WK & "ISNULL(Ｔ＿貸出.返却年月日,'') AS 返却日, "
        STR_SQL_WK = STR_SQL_WK & "ISNULL(Ｔ＿図書.請求番号,'')AS 請求番号, "
        STR_SQL_WK = STR_SQL_WK & "(CASE Ｔ＿貸出.貸出中フラグ WHEN 1 THEN 3 else 4 END) AS 状況_LONG "
        STR_SQL_WK = STR_SQL_WK & "FROM (Ｔ＿貸出 "
        STR_SQL_WK = STR_SQL_WK & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        STR_SQL_WK = STR_SQL_WK & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        ' 生徒番号=0 limits the result to loan rows carrying user number 0.
        STR_SQL_WK = STR_SQL_WK & "WHERE Ｔ＿貸出.生徒番号=0 "

        ' With an empty IN_Gakka the text has no @Gakka reference, although the parameter is still
        ' bound below.
        If IN_Gakka = "" Then
        Else
            STR_SQL_WK = STR_SQL_WK & "AND Ｔ＿貸出.学科=@Gakka "
        End If

        STR_SQL_WK = STR_SQL_WK & "AND Ｔ＿貸出.学年=@Gakunen "
        STR_SQL_WK = STR_SQL_WK & "AND Ｔ＿貸出.クラス=@Class "

        ' STR_DATES_RENTAL goes through CDate and is inlined as yyyy/MM/dd; a value CDate cannot
        ' parse throws here, before the Try, so it reaches the caller unlogged.
        STR_SQL_WK = STR_SQL_WK & "AND (Ｔ＿貸出.貸出年月日='" & Format(CDate(STR_DATES_RENTAL), "yyyy/MM/dd") & "' "
        STR_SQL_WK = STR_SQL_WK & "OR Ｔ＿貸出.返却年月日='" & Format(CDate(STR_DATES_RENTAL), "yyyy/MM/dd") & "') "
        ' RentalResultsIndication 0 admits both flag 0 and flag 1 rows; any other value admits
        ' only flag 0.
        STR_SQL_WK = STR_SQL_WK & "AND (Ｔ＿貸出.貸出中フラグ=0 "
        If m_gBaseInfo.RentalResultsIndication = 0 Then
            '返却済資料表示・非表示(0:表示する、1:表示しない)
            STR_SQL_WK = STR_SQL_WK & "OR Ｔ＿貸出.貸出中フラグ=1 "
        End If
        STR_SQL_WK = STR_SQL_WK & ") "

        ' オプション処理（貸出日付絞込み）作成
        Dim STR_OP_WHERE As String
        STR_OP_WHERE = ""
        ' Picks the April to March year that contains today: in months 1 to 3 of year Y the range
        ' is (Y-1)/04/01 to Y/03/31, and in months 4 to 12 it is Y/04/01 to (Y+1)/03/31.
        Select Case Month(Now)
            Case 1 To 3
                Str_Todate1 = "'" & CStr(Year(DateAdd(DateInterval.Year, -1, CDate(Now)))) & "/04/01'"
                Str_Todate2 = "'" & CStr(Year(Now)) & "/03/31'"
            Case 4 To 12
                Str_Todate1 = "'" & CStr(Year(Now)) & "/04/01'"
                Str_Todate2 = "'" & CStr(Year(Now) + 1) & "/03/31'"
        End Select
        ' Str_Todate1 and Str_Todate2 already carry quotes and are quoted again here, giving
        ' ''Y/04/01''; the Replace below collapses each doubled pair into one. STR_OP_WHERE is
        ' non-empty at that point, so the Replace always runs.
        STR_OP_WHERE = " Ｔ＿貸出.貸出年月日 between '" & Str_Todate1 & "' and '" & Str_Todate2 & "' "

        ' 置換処理
        If STR_OP_WHERE <> "" Then STR_OP_WHERE = Replace(STR_OP_WHERE, "''", "'")

        ' This range applies to 貸出年月日, so a row whose 返却年月日 matches the day but that was lent
        ' before April 1 of the current year is still excluded.
        STR_SQL_WK = STR_SQL_WK & " AND (" & STR_OP_WHERE & ") " & vbCrLf
        ' ORDER BYを追記 返却日付順
        STR_SQL_WK = STR_SQL_WK & "ORDER BY Ｔ＿貸出.貸出中フラグ ASC, Ｔ＿貸出.返却予定日 ASC, Ｔ＿貸出.貸出年月日 ASC, Ｔ＿貸出.登録番号 ASC "

        Debug.Print(STR_SQL_WK)

        ' Cn is configured and opened only when it is closed; if it is already open, SQL keeps
        ' whatever Connection it had.
        Try
            SQL.CommandText = STR_SQL_WK
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@Gakka", If(IN_Gakka, ""))
            SQL.Parameters.AddWithValue("@Gakunen", If(IN_Gakunen, ""))
            SQL.Parameters.AddWithValue("@Class", If(IN_Class, ""))
            If Cn.State = Data.ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            c_reader = SQL.ExecuteReader
            ' AcceptChanges after each Add marks the new row Unchanged, so the table never holds
            ' pending Added rows.
            While c_reader.Read()
                'NEW取込み
                Dim dr As DataRowCollection = _
                    m_tblRental_WK4.Rows
                Dim nData(9) As Object
                ' CStr on a DBNull would throw; the ISNULL wrappers and the masked title keep
                ' these string columns non-null.
                nData(0) = CStr(c_reader.Item("書名"))                '書名
                nData(1) = CDbl(c_reader.Item("登録番号"))            '登録番号
                nData(2) = CStr(c_reader.Item("貸出年月日"))          '貸出年月日
                nData(3) = CStr(c_reader.Item("返却予定日"))          '返却予定日
                nData(4) = CStr(c_reader.Item("貸出フラグ"))          '貸出中フラグ
                nData(5) = CStr(c_reader.Item("返却日"))              '返却日付
                nData(6) = CStr(c_reader.Item("請求番号"))            '請求番号
                ' 延長 and 取消 get the same image file paths on every row, built from ImagePath.
                nData(7) = ImagePath & "en.jpg"                       '延長フラグ
                nData(8) = ImagePath & "tori.jpg"                     '取消フラグ
                ' Stored without conversion into the Long column; the CASE yields only 3 or 4.
                nData(9) = c_reader.Item("状況_LONG")                 '状況
                dr.Add(nData)
                m_tblRental_WK4.AcceptChanges()
            End While
            CreateRental_Class_WK4 = True
        Catch ex As Exception
            ' STR_SQL_WK is reused for the log line, so the failing SQL text is not written, only
            ' the time, exception and method name.
            STR_SQL_WK = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :CreateRental_Class_WK4"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(STR_SQL_WK) : sw.Close()

            CreateRental_Class_WK4 = False
        Finally
            ' Runs on success and failure alike, so Cn is left closed and SQL has no parameters
            ' after every call.
            If c_reader IsNot Nothing Then c_reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try
    End Function


    ''' <summary>
    ''' Reads the reservations of m_strBeforeGuest, earliest 予約日 first, and looks only at the first
    ''' row. If ReserveIndicationFlag is True, it writes m_LOCAL_MSG(31) to Mssage when Junban
    ''' confirms this user is first in line, then returns True. It returns False when there are no
    ''' rows, the flag is not 0, or an exception occurs.
    ''' </summary>
    Private Function CreateYoyakuMessage()
        Dim SQL_WK As String
        Dim str_Todate1 As String
        Dim str_Todate2 As String
        Dim reader As SqlClient.SqlDataReader
        ''' 予約者のメッセージ作成

        SQL_WK = "SELECT Ｔ＿図書詳細.書名, "
        SQL_WK = SQL_WK & "Ｔ＿図書.登録番号, "
        ' The LEFT JOIN leaves 貸出中フラグ NULL for a copy with no loan row; NULL=1 is not true, so IIf
        ' maps NULL and every value other than 1 to 0.
        SQL_WK = SQL_WK & "(IIf([貸出中フラグ]=1,1,0)) AS 貸出中フラグ "
        SQL_WK = SQL_WK & "FROM (((Ｔ＿予約 INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) "
        SQL_WK = SQL_WK & "INNER JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) "
        SQL_WK = SQL_WK & "INNER JOIN Ｔ＿図書 ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID) "
        SQL_WK = SQL_WK & "LEFT JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号 "
        SQL_WK = SQL_WK & "WHERE (((Ｔ＿予約.生徒番号)=@Guest) "
        SQL_WK = SQL_WK & "AND ((IIf([貸出中フラグ]=1,1,0))=0)) "

        ' オプション処理（貸出日付絞込み）作成
        Dim STR_OP_WHERE As String
        STR_OP_WHERE = ""
        Select Case Month(Now)
            Case 1 To 3
                Str_Todate1 = "'" & CStr(Year(DateAdd(DateInterval.Year, -1, CDate(Now)))) & "/04/01'"
                Str_Todate2 = "'" & CStr(Year(Now)) & "/03/31'"
            Case 4 To 12
                Str_Todate1 = "'" & CStr(Year(Now)) & "/04/01'"
                Str_Todate2 = "'" & CStr(Year(Now) + 1) & "/03/31'"
        End Select
        ' Same April to March range and quote collapse as in CreateRental_Class_WK4. Copies with
        ' no loan row have a NULL 貸出年月日 that fails BETWEEN, so only copies lent within the current
        ' range remain.
        STR_OP_WHERE = " Ｔ＿貸出.貸出年月日 between '" & Str_Todate1 & "' and '" & Str_Todate2 & "' "

        ' 置換処理
        If STR_OP_WHERE <> "" Then STR_OP_WHERE = Replace(STR_OP_WHERE, "''", "'")

        SQL_WK = SQL_WK & " AND (" & STR_OP_WHERE & ") " & vbCrLf

        SQL_WK = SQL_WK & "ORDER BY Ｔ＿予約.予約日 ASC"
        Debug.Print(SQL_WK)

        Try
            SQL.CommandText = SQL_WK
            SQL.Parameters.Clear()
            ' Nothing in m_strBeforeGuest is bound as "".
            SQL.Parameters.AddWithValue("@Guest", If(m_strBeforeGuest, ""))
            If Cn.State = Data.ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            reader = SQL.ExecuteReader

            ' Exit Function inside Try still runs Finally, which closes the reader and Cn.
            If reader.HasRows = False Then
                CreateYoyakuMessage = False
                Exit Function
            End If

            reader.Read()

            If reader.Item("貸出中フラグ") = 0 Then            '貸出中フラグが0の時
                If m_gBaseInfo.ReserveIndicationFlag = True Then        '予約資料順序答は1は2の場合
                    ' Both arguments are converted to Double under Option Strict Off, so a
                    ' non-numeric m_strBeforeGuest throws InvalidCastException, which the Catch
                    ' below handles. Junban runs while this reader is still open on the shared Cn.
                    If Junban(CStr(reader.Item("登録番号")), m_strBeforeGuest) = True Then    '生徒の中で予約順序がいちばん古い場合
                        Select Case m_gBaseInfo.ReserveIndication
                            Case 0
                                Mssage.Text = ""
                                Mssage.Text = m_LOCAL_MSG(31)
                                Chenge_Color(4)
                            Case 1
                                Mssage.Text = ""
                                ' Titles longer than 16 characters are cut to their first 15, so a
                                ' 20-character title shows 15 characters and a 16-character title
                                ' is shown whole.
                                If Len(CStr(reader.Item("書名"))) > 16 Then
                                    Mssage.Text = m_LOCAL_MSG(31) & "/ " & CStr(reader.Item("書名")).Substring(0, 15) & " / " & CStr(reader.Item("登録番号"))
                                Else
                                    Mssage.Text = m_LOCAL_MSG(31) & "/ " & CStr(reader.Item("書名")) & " / " & CStr(reader.Item("登録番号"))
                                End If
                                Chenge_Color(4)
                        End Select
                    Else
                        CreateYoyakuMessage = True
                        Exit Function
                    End If
                    ' A ReserveIndication other than 0 or 1 leaves Mssage untouched but still
                    ' returns True.
                    CreateYoyakuMessage = True
                    Exit Function
                End If
            Else
                CreateYoyakuMessage = False    '貸出中だったらFalseをセットしてReturn
                Exit Function
            End If
        Catch ex As Exception
            SQL_WK = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :CreateYoyakuMessage"
            Dim sw_err As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw_err.Write(SQL_WK) : sw_err.Close()

            ' The Catch closes the reader and Cn itself, and Finally then calls Close again, which
            ' is harmless on an already closed SqlDataReader or SqlConnection.
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            CreateYoyakuMessage = False
            Exit Function
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the title of copy BOOKNO has exactly one reservation, or when the earliest
    ''' 予約日 belongs to Riyousya. It returns False when there are none or when someone else is
    ''' earliest, and it stays at the Boolean default False after an exception.
    ''' </summary>
    Private Function Junban(ByVal BOOKNO As Double, ByVal Riyousya As Double) As Boolean
        'ここではデータを扱わないがDataTableが使えるので追加
        Dim RDRRows As New DataTable
        ' The local Cn and SQL shadow the shared fields, on which CreateYoyakuMessage's reader is
        ' still open while this runs.
        Dim Cn As New SqlClient.SqlConnection
        Dim SQL As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        RDRRows.Columns.Add(New DataColumn("ID", GetType(Double)))
        RDRRows.Columns.Add(New DataColumn("予約日", GetType(String)))
        RDRRows.Columns.Add(New DataColumn("生徒番号", GetType(Double)))
        Dim STR_SQL_WK As String

        ' The return value is ignored; only the form-level BOOKID that YoyakuID sets is used. When
        ' no copy matches, YoyakuID leaves BOOKID with whatever value it held before.
        Call YoyakuID(BOOKNO)   'ID取得

        ' STR_SQL_WK starts as Nothing, which & treats as an empty string.
        STR_SQL_WK = STR_SQL_WK & "SELECT Ｔ＿予約.予約日, Ｔ＿予約.ID, Ｔ＿予約.生徒番号 " & vbCrLf
        STR_SQL_WK = STR_SQL_WK & "FROM Ｔ＿予約 " & vbCrLf

        STR_SQL_WK = STR_SQL_WK & "WHERE Ｔ＿予約.ID= "
        STR_SQL_WK = STR_SQL_WK & CStr(BOOKID) & " "

        ' Grouping on all three selected columns collapses duplicate reservations with the same
        ' date, ID and user into one row.
        STR_SQL_WK = STR_SQL_WK & "GROUP BY Ｔ＿予約.予約日, Ｔ＿予約.ID, Ｔ＿予約.生徒番号 " & vbCrLf
        STR_SQL_WK = STR_SQL_WK & "ORDER BY Ｔ＿予約.予約日 "

        Try
            SQL.CommandText = STR_SQL_WK
            If Cn.State = Data.ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            reader = SQL.ExecuteReader
            If reader.HasRows Then
                While reader.Read()
                    'NEW取込み
                    Dim dr As DataRowCollection = RDRRows.Rows
                    Dim nData(2) As Object
                    nData(0) = CDbl(reader.Item("ID"))         'ID
                    nData(1) = CStr(reader.Item("予約日"))     '予約日
                    nData(2) = CDbl(reader.Item("生徒番号"))   '生徒番号
                    dr.Add(nData)
                    RDRRows.AcceptChanges()
                End While
                ' A single reservation returns True without comparing the user number.
                If RDRRows.Rows.Count = 1 Then
                    Junban = True
                    Exit Try
                Else
                    ' Both values are Doubles turned into text by CStr, so equal numbers such as
                    ' 1234 and 1234 give equal strings.
                    If CStr(RDRRows.Rows(0).Item(2)) = CStr(Riyousya) Then
                        Junban = True
                        Exit Try
                    Else
                        Junban = False
                    End If
                End If
            Else
                Junban = False
            End If
            ' Leaves the Try for the code after End Try; Finally still runs and closes the reader
            ' and connection.
            Exit Try    'Tryを抜ける
        Catch ex As Exception
            STR_SQL_WK = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :Junban"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(STR_SQL_WK) : sw.Close()

            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            Exit Function
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from MC.Str.GetServerConnection and looks for reservations on the
    ''' title of copy BookNo where the copy's loan row has flag 0. If any exist, it shows a
    ''' returned-reservation message with the earliest reservation date and then moves focus; with
    ''' no rows it returns True.
    ''' </summary>
    Private Function YoyakuBook(ByVal BookNo As Double)
        Dim Cn As New SqlClient.SqlConnection
        Dim SQL As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim STR_SQL_WK As String

        STR_SQL_WK = "SELECT Ｔ＿貸出.登録番号"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿予約.ID"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿貸出.貸出中フラグ"
        STR_SQL_WK = STR_SQL_WK & ", ISNULL(Ｔ＿利用者.利用者,'') AS 利用者 "
        STR_SQL_WK = STR_SQL_WK & ", ISNULL(Ｔ＿利用者.利用者氏名,'')AS 利用者氏名"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿利用者.ふりがな"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿予約.予約日 "
        ' The LEFT JOIN keeps reservations with no matching Ｔ＿利用者 row; ISNULL then gives '' for
        ' the name columns.
        STR_SQL_WK = STR_SQL_WK & "FROM ((Ｔ＿予約 INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) INNER JOIN (Ｔ＿図書 INNER JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号) ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID) LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号 "
        STR_SQL_WK = STR_SQL_WK & "WHERE Ｔ＿図書.登録番号 = "
        STR_SQL_WK = STR_SQL_WK & CStr(BookNo) & " "
        STR_SQL_WK = STR_SQL_WK & "And Ｔ＿貸出.貸出中フラグ = 0 "
        STR_SQL_WK = STR_SQL_WK & "GROUP BY Ｔ＿貸出.登録番号"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿予約.ID"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿貸出.貸出中フラグ"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿図書.登録番号"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿利用者.利用者"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿利用者.利用者氏名"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿利用者.ふりがな"
        STR_SQL_WK = STR_SQL_WK & ", Ｔ＿予約.予約日"

        STR_SQL_WK = STR_SQL_WK & " ORDER BY Ｔ＿予約.予約日 ASC"

        Try
            Cn.ConnectionString = MC.Str.GetServerConnection()
            SQL.Connection = Cn
            SQL.CommandText = STR_SQL_WK
            Cn.Open()
            reader = SQL.ExecuteReader
            'データが検索されない場合
            If reader.HasRows = False Then
                YoyakuBook = True
                Exit Function
            End If

            reader.Read()
            ' The reserver's name is masked unless ReserveIndication_Name is True and
            ' Flg_Yayakumei differs from "1"; only then is 利用者氏名 shown.
            If m_gBaseInfo.ReserveIndication_Name = False Then
                Mssage.Text = "予約資料が返却されました。 予約日 " & Format(reader.Item("予約日"), "yyyy/MM/dd") & " 予約者 " & "＊＊＊＊＊＊"
            Else
                If Flg_Yayakumei = "1" Then
                    Mssage.Text = "予約資料が返却されました。 予約日 " & Format(reader.Item("予約日"), "yyyy/MM/dd") & " 予約者 " & "＊＊＊＊＊＊"
                Else
                    Mssage.Text = "予約資料が返却されました。 予約日 " & Format(reader.Item("予約日"), "yyyy/MM/dd") & " 予約者 " & CStr(reader.Item("利用者氏名"))
                End If
            End If

            ' Focus goes to txt_AllCode while Group_Code is visible, and to txt_BooksCode
            ' otherwise.
            If Group_Code.Visible Then
                txt_AllCode.Focus()
            Else
                txt_BooksCode.Focus()
            End If
            Exit Try
        Catch ex As Exception
            STR_SQL_WK = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :YoyakuBook"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(STR_SQL_WK) : sw.Close()

            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            Exit Function
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds Ｔ＿図書詳細.ID for 登録番号 BookNo and stores it in the form-level BOOKID. It returns -1 when
    ''' no row matches; when a row is found, its own result stays at the Double default 0, so
    ''' callers read BOOKID instead.
    ''' </summary>
    Private Function YoyakuID(ByVal BookNo As Double) As Double
        Dim Cn As New SqlClient.SqlConnection
        Dim SQL As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim STR_SQL_WK As String

        STR_SQL_WK = "SELECT Ｔ＿図書.登録番号, Ｔ＿図書詳細.ID "
        STR_SQL_WK = STR_SQL_WK & "FROM Ｔ＿図書 INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        STR_SQL_WK = STR_SQL_WK & "WHERE Ｔ＿図書.登録番号 = "
        STR_SQL_WK = STR_SQL_WK & CStr(BookNo) & " " & vbCrLf
        STR_SQL_WK = STR_SQL_WK & "GROUP BY Ｔ＿図書.登録番号, Ｔ＿図書詳細.ID "
        Try
            Cn.ConnectionString = MC.Str.GetServerConnection()
            SQL.Connection = Cn
            SQL.CommandText = STR_SQL_WK
            Cn.Open()
            reader = SQL.ExecuteReader
            'データが検索されない場合
            If reader.HasRows = False Then
                YoyakuID = -1
                Exit Function
            End If
            reader.Read()
            ' CInt rounds a fractional ID to the nearest even integer and throws OverflowException
            ' outside the Int32 range, which the Catch below logs.
            BOOKID = CDbl(CInt(reader.Item("ID")).ToString)
            Exit Try
        Catch ex As Exception
            STR_SQL_WK = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :YoyakuID"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(STR_SQL_WK) : sw.Close()

            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            Exit Function
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Exits when m_strBeforeGuest is empty and clears Mssage for user 0 unless lbl_Simei shows the
    ''' class-loan marker. Otherwise it reads the ID=1 message stored for that user and shows it
    ''' with Chenge_Color(4).
    ''' </summary>
    Private Function CreateMessage()
        Dim SQLstr As String
        Dim reader As SqlClient.SqlDataReader

        If m_strBeforeGuest <> "" Then                                     '前利用者／前クラス連続貸出利用者ナンバーをチェックし
            ' Comparing the string with 0 converts it to Double, so a non-numeric m_strBeforeGuest
            ' throws InvalidCastException here, outside the Try.
            If m_strBeforeGuest = 0 And lbl_Simei.Text <> "*クラス貸出*" Then    '利用者："0"かつクラス貸出で無い場合
                Mssage.Text = ""
                Exit Function
            End If

            SQLstr = "SELECT Ｔ＿メッセージ.メッセージ "
            SQLstr = SQLstr & "FROM Ｔ＿メッセージ "
            SQLstr = SQLstr & "WHERE ID=1 AND Ｔ＿メッセージ.生徒番号 = "
            SQLstr = SQLstr & "@Guest "
            ' Grouping collapses identical message texts, and only the first one read is used.
            SQLstr = SQLstr & "GROUP BY Ｔ＿メッセージ.メッセージ"
        Else
            Exit Function                               '前利用者／前クラス連続貸出利用者ナンバーがない場合処理
        End If

        Try
            SQL.CommandText = SQLstr
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@Guest", m_strBeforeGuest)
            If Cn.State = Data.ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            reader = SQL.ExecuteReader()
            If reader.HasRows = False Then
                CreateMessage = True
                Exit Function
            End If
            reader.Read()
            ' Both branches write the same thing, so for any non-class display the stored message
            ' replaces whatever Mssage held; for the class-loan marker the query still runs but
            ' Mssage is left as it was.
            If Mssage.Text <> "" And lbl_Simei.Text <> "*クラス貸出*" Then        '他にもっていたらどうしようもない。あきらめる。
                Mssage.Text = ""
                Mssage.Text = reader.Item("メッセージ").ToString
                Chenge_Color(4)
            ElseIf lbl_Simei.Text <> "*クラス貸出*" Then      '利用者の表示は「返しなさい」をだす
                Mssage.Text = ""
                Mssage.Text = reader.Item("メッセージ").ToString
                Chenge_Color(4)
            End If
            Exit Try    'Tryを抜ける
        Catch ex As Exception
            SQLstr = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :CreateMessage"
            Dim sw_err As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw_err.Write(SQLstr) : sw_err.Close()
            ' This Catch also shows the exception in a MessageBox before returning False.
            MessageBox.Show(ex.ToString & ":CreateMessage")
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            CreateMessage = False
            Exit Function
        Finally
            If reader IsNot Nothing Then reader.Close()
            If Cn.State = Data.ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try

    End Function

End Class
