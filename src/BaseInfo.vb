' Holds the library's base settings as one value type that GetBaseinfo in clsCommon fills from the
' database. It groups rental limits, rental periods and their staff/student flags, number ranges,
' tally periods and closed days. Because it is a Structure, a caller must pass it ByRef or keep
' the filled copy, or the loaded values are lost.
Imports System.Data.SqlClient
Public Structure BaseInfo
    Public gMaxRentalCount As MaxRental
    Public gIndiviRentalPeriod As IndiviRentalPeriod
    Public ClassRentalPeriod As Integer                 'クラス貸出期間
    Public gMaxRentalCountFlag As MaxRentlCountFlag
    Public gRentlPeriodFlag As RentalPeriodFlag
    Public ClassRentalPeriodFlag As Integer             'クラス貸出期間フラグ
    Public RentalPeriodElongation As Integer            '貸出期間延長
    Public RentalPeriodFlag As Boolean                  '貸出期間延長チェックフラグ
    Public NotToBeTakenOutFlag As Boolean               '帯出禁止フラグ
    Public Information_Protect As Boolean               '情報保護
    Public LabelPrint1 As Boolean                       'ラベル１段印刷
    Public LabelPrint3 As Boolean                       'ラベル３段印刷
    Public RentalResultsIndication As Integer           '貸出実績表示
    Public BookStartNo As Long                            '蔵書スタート番号
    ''' <summary>
    ''' Long rather than Integer because the query substitutes 9999999999 for a missing end number,
    ''' which is past the Integer maximum of 2147483647.
    ''' </summary>
    Public BookEndNo As Long                              '蔵書エンド番号
    Public StudentStartNo As Long                         '生徒スタート番号
    Public StudentEndNo As Long                           '生徒エンド番号
    Public UncertaintyBookProCnt As Integer             '不確図書処理回数
    Public BookNoAutoIndication As Boolean              '登録番号自動表示
    Public ReserveIndication As Integer                '予約表示
    Public ReserveIndicationFlag As Boolean             '予約表示フラグ
    Public ReturntoRental As Boolean                    '返却日貸出チェック
    Public AutoReturn As Boolean                        '自動返却貸出チェック
    Public gTotal1 As Total1
    Public gTotal2 As Total2
    Public gTotal3 As Total3
    Public gTotal4 As Total4
    Public SectionCount As Integer                      '区間冊数
    Public ClearTime As Integer
    Public Mediumcheck As Boolean
    Public gCloseDay As CloseDay
    Public ReserveIndication_Name As Boolean            '予約者名表示
    ''' <summary>
    ''' Resets only the rental limit, rental period and flag fields to 0 and RentalPeriodFlag to
    ''' False; every other field, such as RentalPeriodElongation or the number ranges, keeps its
    ''' value.
    ''' </summary>
    Public Sub Initialize()
        gMaxRentalCount.MaxRental_Sta = 0
        gMaxRentalCount.MaxRental_Stu = 0
        gIndiviRentalPeriod.IndRenPer_Sta = 0
        gIndiviRentalPeriod.IndRenPer_Stu = 0
        ClassRentalPeriod = 0
        gMaxRentalCountFlag.MaxRentalCountFlag_Sta = 0
        gMaxRentalCountFlag.MaxRentalCountFlag_Stu = 0
        gRentlPeriodFlag.RentalPeriodFlag_Sta = 0
        gRentlPeriodFlag.RentalPeriodFlag_Stu = 0
        ClassRentalPeriodFlag = 0
        RentalPeriodFlag = False
    End Sub
End Structure
