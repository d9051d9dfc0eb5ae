' Reads the base settings row with one SELECT and copies the needed columns into the BaseInfo
' passed by the caller. ISNULL supplies defaults in the query (0, empty text, '1900/01/01',
' 9999999999 for end numbers), so most assignments never see DBNull. The server and Kanendo
' connection strings from MC.Str are stored in the two fields once the query has run. Errors are
' shown in a message box and not passed on, so the caller cannot tell a failure from an empty
' table.
Imports System.Data.SqlClient
Public Class clsCommon
    ''' <summary>
    ''' Set only after ExecuteReader succeeds; if opening or querying fails they keep their earlier
    ''' values.
    ''' </summary>
    Private m_connection As String
    Private m_connection_Kanendo As String
    ''' <summary>
    ''' BaseInfo is a Structure, so ByRef is what lets the filled values reach the caller.
    ''' </summary>
    Public Function GetBaseinfo(ByRef m_gBaseInfo As BaseInfo, Strubg As String) As Object
        Dim m_cn As New SqlConnection
        Dim rowcnt As Integer
        Dim m_cmd As SqlCommand
        Dim rtn_value As Object
        Dim reader As SqlDataReader
        ' Columns selected without ISNULL, such as 貸出返却画面クリア時間 and 予約者名表示, must hold values: a
        ' NULL there makes its assignment throw, and the Catch then reports it with the earlier
        ' fields already set.
        Dim Sql As String = _
        "SELECT 都道府県名" & _
        ",学校名" & _
        ",郵便番号" & _
        ",所在地 " & _
        ",校長名" & _
        ",最高学年" & _
        ",ISNULL([最大貸出可能冊数(職員）],0)AS 最大貸出可能冊数職員 " & _
        ",ISNULL([最大貸出可能冊数(生徒）],0)AS 最大貸出可能冊数生徒 " & _
        ",ISNULL([個人貸出期間(職員）],0)AS 個人貸出期間職員 " & _
        ",ISNULL([個人貸出期間(生徒）],0)AS 個人貸出期間生徒 " & _
        ",ISNULL(クラス貸出期間,0)As クラス貸出期間1 " & _
        ",ISNULL([最大貸出可能冊数フラグ(職員）],0)AS 最大貸出可能冊数フラグ職員" & _
        ",ISNULL([最大貸出可能冊数フラグ(生徒）],0)As 最大貸出可能冊数フラグ生徒" & _
        ",ISNULL([個人貸出期間フラグ(職員）],0)As 個人貸出期間フラグ職員" & _
        ",ISNULL([個人貸出期間フラグ(生徒）],0)As 個人貸出期間フラグ生徒 " & _
        ",ISNULL(クラス貸出期間フラグ,0)AS クラス貸出期間f" & _
        ",ISNULL(貸出期間延長,0)As 貸出期間延長1" & _
        ",ISNULL(貸出期間延長チェック,0)As 貸出期間延長ch" & _
        ",ISNULL(帯出禁止フラグ,0)As 帯出禁止f" & _
        ",ISNULL(情報保護,0)As 情報保護ch " & _
        ",ISNULL(ラベル１段印刷,'')AS ラベル１印刷1" & _
        ",ISNULL(ラベル３段印刷,'')As ラベル３印刷1" & _
        ",ISNULL(貸出実績表示,0)AS 貸出実績表示ch " & _
        ",ISNULL(蔵書スタート番号,0)AS 蔵書スタート番号1" & _
        ",ISNULL(蔵書エンド番号,9999999999)AS 蔵書エンド番号1" & _
        ",ISNULL(生徒スタート番号,0)AS 生徒スタート番号1" & _
        ",ISNULL(生徒エンド番号,9999999999)AS 生徒エンド番号1" & _
        ",ISNULL(不明図書処理回数,0)AS 不明図書処理回数1" & _
        ",ISNULL(登録番号自動表示,0)As 登録番号自動表示ch" & _
        ",ISNULL(予約表示,0)AS 予約表示ch" & _
        ",ISNULL(予約表示フラグ,0)As 予約表示f " & _
        ",図書記号項目" & _
        ",個人宛メッセージ" & _
        ",ISNULL(返却日貸出,0)As 返却日貸出ch " & _
        ",ISNULL(自動返却貸出,0)As 自動返却貸出ch" & _
        ",ISNULL(生徒並び替え１,'')AS 生徒並び１1" & _
        ",ISNULL(生徒並び替え２,'')As 生徒並び２1" & _
        ",ISNULL(生徒並び替え３,'')AS 生徒並び３1" & _
        ",ISNULL(生徒並び替え４,'')AS 生徒並び４1" & _
        ",ISNULL(生徒並び替え５,'')AS 生徒並び５1" & _
        ",ISNULL(生徒並び替え６,'')AS 生徒並び６1" & _
        ",ISNULL(区間冊数,0)AS 区間冊数1 " & _
        ",ISNULL(集計名１,'')AS 集計名１1" & _
        ",ISNULL(集計スタート１,'1900/01/01')AS 集計スタート１1" & _
        ",ISNULL(集計エンド１,'1900/01/01')AS 集計エンド１1" & _
        ",ISNULL(集計名２,'')AS 集計名２1" & _
        ",ISNULL(集計スタート２,'1900/01/01')AS 集計スタート２1" & _
        ",ISNULL(集計エンド２,'1900/01/01')AS 集計エンド２1" & _
        ",ISNULL(集計名３,'')AS 集計名３1" & _
        ",ISNULL(集計スタート３,'1900/01/01')AS 集計スタート３1" & _
        ",ISNULL(集計エンド３,'1900/01/01')AS 集計エンド３1" & _
        ",ISNULL(集計名４,'')AS 集計名４1" & _
        ",ISNULL(集計スタート４,'1900/01/01')AS 集計スタート４1" & _
        ",ISNULL(集計エンド４,'1900/01/01')AS 集計エンド４1" & _
        ",ISNULL(CD有無,0)AS CD有無ch" & _
        ",ISNULL(予約可能冊数,0)AS txt予約可能冊数1" & _
        ",ISNULL(受入日,0)AS 受入日ch" & _
        ",ISNULL(請求番号,0)AS 請求番号ch" & _
        ",ISNULL(自動バックアップ,0)AS 自動バックアップch" & _
        ",自動バックアップ指定" & _
        ",貸出返却画面クリア時間 " & _
        ",ISNULL(Ｔ＿基本情報.媒体チェック,0)AS 媒体チェック1" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日1,'')AS 指定休館日11 " & _
        ",ISNULL(Ｔ＿基本情報.指定休館日2,'')AS 指定休館日21" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日3,'')AS 指定休館日31 " & _
        ",ISNULL(Ｔ＿基本情報.指定休館日4,'')AS 指定休館日41" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日5,'')AS 指定休館日51" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日6,'')AS 指定休館日61" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日7,'')AS 指定休館日71" & _
        ",ISNULL(Ｔ＿基本情報.指定休館日10,'')AS 指定休館日101" & _
        ",予約者名表示 " & _
        ",ISNULL(Ｔ＿基本情報.その他,'')AS その他1" & _
        ",ISNULL(Ｔ＿基本情報.媒体チェック,0)AS 媒体ch3" & _
        ",ISNULL(Ｔ＿基本情報.予約保管期限,7)AS 予約保管期限1 " & _
        "FROM Ｔ＿基本情報"
        Try
            m_cn.ConnectionString = MC.Str.GetServerConnection
            m_cmd = m_cn.CreateCommand
            m_cmd.CommandText = Sql
            m_cn.Open()
            ' ExecuteReader runs the whole SELECT; the reader keeps the connection busy until it
            ' is closed below.
            reader = m_cmd.ExecuteReader()
            m_connection = MC.Str.GetServerConnection
            m_connection_Kanendo = MC.Str.GetKanendoConnection
            ' Only the first row is read; with no rows m_gBaseInfo is left exactly as passed in.
            If reader.HasRows Then
                reader.Read()

                ' Values convert implicitly from Object to each field's type, so a column whose
                ' data does not fit its field throws into the Catch.
                m_gBaseInfo.gMaxRentalCount.MaxRental_Sta = reader("最大貸出可能冊数職員")
                m_gBaseInfo.gMaxRentalCount.MaxRental_Stu = reader("最大貸出可能冊数生徒")
                m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Sta = reader("個人貸出期間職員")
                m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu = reader("個人貸出期間生徒")
                m_gBaseInfo.ClassRentalPeriod = reader("クラス貸出期間1")
                m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta = reader("最大貸出可能冊数フラグ職員")
                m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu = reader("最大貸出可能冊数フラグ生徒")
                m_gBaseInfo.gRentlPeriodFlag.RentalPeriodFlag_Sta = reader("個人貸出期間フラグ職員")
                m_gBaseInfo.gRentlPeriodFlag.RentalPeriodFlag_Stu = reader("個人貸出期間フラグ生徒")
                m_gBaseInfo.ClassRentalPeriod = reader("クラス貸出期間1")
                m_gBaseInfo.ClassRentalPeriodFlag = reader("クラス貸出期間f")
                m_gBaseInfo.RentalPeriodElongation = reader("貸出期間延長1")
                ' Numeric flags become Boolean: any nonzero value gives True, and the ISNULL
                ' default of 0 gives False.
                m_gBaseInfo.RentalPeriodFlag = reader("貸出期間延長ch")
                m_gBaseInfo.NotToBeTakenOutFlag = reader("帯出禁止f")
                m_gBaseInfo.Information_Protect = reader("情報保護ch")
                m_gBaseInfo.RentalResultsIndication = reader("貸出実績表示ch")
                ' CInt first, then the Integer converts to the Boolean field: 1 gives True, 0
                ' gives False.
                m_gBaseInfo.ReserveIndicationFlag = CInt(reader("予約表示f"))
                m_gBaseInfo.ReserveIndication = reader("予約表示ch")
                m_gBaseInfo.ReturntoRental = reader("返却日貸出ch")
                m_gBaseInfo.AutoReturn = reader("自動返却貸出ch")
                m_gBaseInfo.BookNoAutoIndication = reader("登録番号自動表示ch")
                m_gBaseInfo.BookStartNo = reader("蔵書スタート番号1")
                ' With no end number stored, the default 9999999999 becomes the upper bound.
                m_gBaseInfo.BookEndNo = reader("蔵書エンド番号1")
                m_gBaseInfo.StudentStartNo = reader("生徒スタート番号1")
                m_gBaseInfo.StudentEndNo = reader("生徒エンド番号1")
                m_gBaseInfo.gTotal1.Total1Title = reader("集計名１1")
                ' A missing tally start or end arrives as '1900/01/01', and a missing tally name
                ' arrives as an empty string.
                m_gBaseInfo.gTotal1.Total1Start = reader("集計スタート１1")
                m_gBaseInfo.gTotal1.Total1End = reader("集計エンド１1")
                m_gBaseInfo.gTotal2.Total2Title = reader("集計名２1")
                m_gBaseInfo.gTotal2.Total2Start = reader("集計スタート２1")
                m_gBaseInfo.gTotal2.Total2End = reader("集計エンド２1")
                m_gBaseInfo.gTotal3.Total3Title = reader("集計名３1")
                m_gBaseInfo.gTotal3.Total3Start = reader("集計スタート３1")
                m_gBaseInfo.gTotal3.Total3End = reader("集計エンド３1")
                m_gBaseInfo.gTotal4.Total4Title = reader("集計名４1")
                m_gBaseInfo.gTotal4.Total4Start = reader("集計スタート４1")
                m_gBaseInfo.gTotal4.Total4End = reader("集計エンド４1")
                m_gBaseInfo.ClearTime = reader("貸出返却画面クリア時間")
                m_gBaseInfo.Mediumcheck = reader("媒体チェック1")
                ' Only half-width spaces are removed, so "1 5" becomes "15"; full-width spaces
                ' stay in the string.
                m_gBaseInfo.gCloseDay.CloseDay1 = CStr(reader("指定休館日11")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay2 = CStr(reader("指定休館日21")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay3 = CStr(reader("指定休館日31")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay4 = CStr(reader("指定休館日41")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay5 = CStr(reader("指定休館日51")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay6 = CStr(reader("指定休館日61")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay7 = CStr(reader("指定休館日71")).Replace(" ", "")
                m_gBaseInfo.gCloseDay.CloseDay10 = CStr(reader("指定休館日101")).Replace(" ", "")
                m_gBaseInfo.ReserveIndication_Name = reader("予約者名表示")
            End If
            ' Closes the reader and then the connection on the normal path; the Finally block
            ' covers the connection when an exception skips these lines.
            If Not reader Is Nothing Then
                reader.Close()
            End If
            If Not m_cn Is Nothing Then
                m_cn.Close()
            End If
        Catch ex As Exception
            ' Only the message is shown; the exception is not rethrown.
            MessageBox.Show(ex.Message)
        Finally
            If m_cn.State <> ConnectionState.Closed Then
                m_cn.Close()
            End If
        End Try

        ' Close on an already closed SqlConnection has no effect, so this repeat changes nothing.
        If Not m_cn Is Nothing Then
            m_cn.Close()
        End If
    End Function
End Class
