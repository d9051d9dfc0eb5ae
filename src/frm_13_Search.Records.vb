Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

#Region "変数等"

    ''' <summary>
    ''' One search condition. but_search_Click fills SearchItemName and SearchItemFrom for
    ''' SearchKey(0) to SearchKey(2) and clears SearchItemTo on all four keys before each search.
    ''' </summary>
    Friend Structure Rec_Search
        Dim SearchItemName As String   ' 検索項目名
        Dim SearchItemFrom As String   ' 検索範囲（自）
        Dim SearchItemTo As String     ' 検索範囲（至）
        Dim SearchItemJoin As String   ' 検索 同時条件
        Dim Syomei As String           ' 書名
        Dim Tyosyamei As String        ' 著者名
        Dim Sousyomei As String        ' 叢書名
        Dim Bunrui As String           ' 分類
        Dim Naiyou As String           ' 内容・紹介
        Dim Hokan As String            ' NDC
    End Structure

    ''' <summary>
    ''' One result row. Its fields follow the column order of the SELECT in getData, with 登録番号 held
    ''' as Double.
    ''' </summary>
    Public Structure Rec_SearchData
        Dim TourokuNO As Double        ' T:登録番号
        Dim ID As Integer              ' DM:識別コード
        Dim Syomei As String           ' DM:書名
        Dim SyomeiKana As String       ' DM:書名かな
        Dim Tyosyamei As String        ' DM:著者名
        Dim TyosyameiKana As String    ' DM:著者名かな
        Dim Sousyomei As String        ' DM:叢書名
        Dim SousyomeiKana As String    ' DM:叢書名かな
        Dim Syuppan As String          ' DM:出版社
        Dim Hokan As String            ' Main:保管場所（元 DM:ISBN）
        Dim Naiyou As String           ' DM:内容紹介
        Dim Seikyu As String           ' Main:請求番号
        Dim Bunrui As String           ' Main:分類記号
        Dim Bunrui_S As String         ' Main:分類記号 小分類（※このフィールドは使っていない）
        Dim Kasidasi_F As String       ' Main:貸出中フラグ（※このフィールドは使っていない）
    End Structure
#End Region

#Region "レコード件数の取得"
    ''' <summary>
    ''' Counts the rows that getData would read. It uses the same join and the same 除籍フラグ = 0
    ''' filter, wrapped in a subquery named ALL_DATA so that COUNT runs over the joined rows. COUNT
    ''' on 登録番号 skips rows where that column is NULL.
    ''' </summary>
    Friend Shared Function getDataCount(ByVal sWhere As String, ByVal Connection As String) As Integer
        Dim con As SqlConnection = New SqlConnection
        Dim cmd As SqlCommand = New SqlCommand
        Dim SQL As String

        ' 件数の取得
        SQL = "SELECT COUNT(ALL_DATA.登録番号) AS REC_COUNT "

        SQL = SQL & "FROM "
        SQL = SQL & "(SELECT  "
        SQL = SQL & "Ｔ＿図書.登録番号,"
        SQL = SQL & "Ｔ＿図書詳細.ID,"
        SQL = SQL & "Ｔ＿図書詳細.書名,"
        SQL = SQL & "Ｔ＿図書詳細.書名かな,"
        SQL = SQL & "Ｔ＿図書詳細.著者名,"
        SQL = SQL & "Ｔ＿図書詳細.著者名かな,"
        SQL = SQL & "Ｔ＿図書詳細.叢書名等,"
        SQL = SQL & "Ｔ＿図書詳細.叢書名等かな,"
        SQL = SQL & "Ｔ＿図書詳細.出版社,"
        SQL = SQL & "Ｔ＿図書.保管場所,"
        SQL = SQL & "Ｔ＿図書詳細.内容紹介,"
        SQL = SQL & "Ｔ＿図書.請求番号,"
        SQL = SQL & "Ｔ＿図書.分類記号 "
        SQL = SQL & "FROM Ｔ＿図書 "
        ' The LEFT JOIN keeps a book that has no Ｔ＿図書詳細 row, and its detail columns come back
        ' NULL.
        SQL = SQL & "LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "

        ' Where 条件に追加
        If sWhere <> "" Then
            ' sWhere is pasted in as raw SQL and joined with "and" to the fixed filter. For
            ' example, sWhere "A" gives "WHERE A and Ｔ＿図書.除籍フラグ= 0) AS ALL_DATA". An empty sWhere
            ' leaves only the 除籍フラグ condition.
            SQL = SQL & "WHERE " & sWhere & " and "
        Else
            SQL = SQL & "WHERE "
        End If
        ' Where 条件に追加
        SQL = SQL & "Ｔ＿図書.除籍フラグ= 0) AS ALL_DATA "

        Try
            con.ConnectionString = Connection
            cmd.Connection = con
            con.Open()

            cmd.CommandText = SQL
            ' ExecuteScalar returns the single REC_COUNT value, the first column of the first row.
            Return CInt(cmd.ExecuteScalar)

        Catch ex As Exception
            ' On any failure the user sees the full exception text, and the return value is 0. A
            ' caller therefore gets the same value for a failed count as for no matching rows.
            MessageBox.Show("レコード件数の取得に失敗しました。" & vbCrLf & ex.ToString, _
                "レコード件数取得エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If

        End Try

    End Function
#End Region

#Region "全レコード取得"
    ''' <summary>
    ''' Builds the row query with the same FROM, join and WHERE as getDataCount, so the count passed
    ''' on as Rec_Count matches the rows read. The actual read is left to ReadData.
    ''' </summary>
    Friend Shared Function getData(ByVal sWhere As String, ByVal Connection As String, ByVal Rec_Count As Integer) As Integer
        Dim con As SqlConnection = New SqlConnection
        Dim cmd As SqlCommand = New SqlCommand
        Dim dr As SqlDataReader
        Dim SQL As String
        Dim Data As Rec_SearchData

        SQL = "SELECT "
        SQL = SQL & "Ｔ＿図書.登録番号,"                                                          ' T:登録番号
        SQL = SQL & "Ｔ＿図書詳細.ID,"                                                          ' DM:ID
        ' ISNULL turns NULL text, such as detail columns missing because of the LEFT JOIN, into an
        ' empty string.
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.書名,''),"               ' DM:書名
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.書名かな,''),"       ' DM:書名かな
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.著者名,''),"           ' DM:著者名
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.著者名かな,''),"   ' DM:著者名かな
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.叢書名等,''),"       ' DM:叢書名
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.叢書名等かな,'')," ' DM:叢書名かな
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.出版社,''),"           ' DM:出版社
        SQL = SQL & "ISNULL(Ｔ＿図書.保管場所,''),"               ' Main:保管場所（元 DM:ISBN）
        SQL = SQL & "ISNULL(Ｔ＿図書詳細.内容紹介,''),"       ' DM:内容紹介
        SQL = SQL & "ISNULL(Ｔ＿図書.請求番号,''),"               ' Main:請求番号
        SQL = SQL & "ISNULL(Ｔ＿図書.分類記号,'') "               ' Main:分類記号
        SQL = SQL & "FROM Ｔ＿図書 "
        SQL = SQL & "LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "

        ' Where 条件に追加
        If sWhere <> "" Then
            SQL = SQL & "WHERE " & sWhere & " and "
        Else
            SQL = SQL & "WHERE "
        End If
        ' Where 条件に追加
        SQL = SQL & "Ｔ＿図書.除籍フラグ= 0 "

        ' Rec_Count is only used to size the progress display.
        Return ReadData(SQL, Connection, Rec_Count)
    End Function

    ' Reads the rows of the SQL with the progress window (frm_Ex_Wait) up. Form1 shares it.
    Friend Shared Function ReadData(ByVal SQL As String, ByVal Connection As String, ByVal Rec_Count As Integer) As Integer
        ' Opens its own connection for each call, and Finally closes it whether or not the read
        ' succeeds.
        Dim con As SqlConnection = New SqlConnection
        Dim cmd As SqlCommand = New SqlCommand
        Dim dr As SqlDataReader

        Try
            con.ConnectionString = Connection
            cmd.Connection = con
            con.Open()

            cmd.CommandText = SQL
            dr = cmd.ExecuteReader()

            ' The progress window has Max set to Rec_Count. Value counts the rows read so far, and
            ' the loop updates the window once per row.
            With New frm_Ex_Wait
                .Title = "しょりちゅう......"
                .Max = Rec_Count
                .Value = 1
                .Show()

                Dim pv As Integer = 0
                Do While dr.Read()
                    pv += 1
                    .Value = pv
                    ' The text shows pv - 1, so while the first row is being handled it reads "0 /
                    ' N".
                    .Msg = "しょりちゅう．．．．" & vbCrLf & vbCrLf & _
                        Format(pv - 1, "#,##0").ToString & " / " & Format(Rec_Count, "#,##0").ToString
                    .Refresh()
                    ' DoEvents lets the window handle clicks during the loop. That is the only way
                    ' the Cancel check below can ever see DialogResult.Cancel.
                    Application.DoEvents()
                    ' 取消
                    If .DialogResult = Windows.Forms.DialogResult.Cancel Then Exit Do
                Loop
                .Close()
                .Dispose()

            End With

        Catch ex As Exception
            ' The failure message is shown, and 0 is returned.
            MessageBox.Show("レコードの取得に失敗しました。" & vbCrLf & ex.ToString, _
                "レコード件数取得エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If

        End Try

    End Function
#End Region

End Class
