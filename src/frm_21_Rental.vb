' Declares the fields, controls and constructor of a Windows Forms form that talks to SQL Server
' through several SqlClient connections and commands. The constructor builds a ClsSerchCute
' helper, runs ReadXml, points the helper at m_Connection, and sets two flags from the helper's
' record counts. It then runs clsInitialization, points the helper at m_Connection again, builds
' the designer controls, keeps the passed BaseInfo and fills the medium arrays through
' m_clsResql.Bai. The order matters because m_Connection is read straight after ReadXml and Bai
' needs m_clsResql to be set by then. Dispose releases the component container before the base
' form cleans up.
Option Explicit On

Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Threading

Imports M_Button.M_Button

Partial Public Class frm_21_Rental
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Each pair of connection and command is declared separately, so each pair can be opened and
	''' used without touching the other.
	''' </summary>
	Dim Cn As New SqlClient.SqlConnection
	Dim SQL As SqlClient.SqlCommand

	Dim Cn2 As New SqlClient.SqlConnection
	Dim SQL2 As SqlClient.SqlCommand

	''' <summary>
	''' This container is the only resource the Dispose override below releases.
	''' </summary>
	Private components As System.ComponentModel.IContainer

	Private m_oCommand As New SqlCommand 'W
	Private CD_FLG As Boolean 'W
	Private CD_FLG2 As Boolean
	Private Cute_Len As Integer
	Private Riyousya_Ck As Integer
	Private m_gBaseInfo As BaseInfo
	Private m_School_Mode As Integer

	Private m_Strubg As String 'V(i)
	''' <summary>
	''' Built from Application.StartupPath when the form is created, so the config file is looked up
	''' in the program's own folder rather than the working directory.
	''' </summary>
	Private School As String = Application.StartupPath & "\SpJrConfig.xml"

	''' <summary>
	''' A VB array bound of 33 gives 34 slots, indexes 0 through 33.
	''' </summary>
	Private m_LOCAL_MSG(33) As String
	Private Flg_Cancel As Integer
	Private Flg_YmdRep As Integer '0:なし 1:日が改行　2:ファイル内の改行  3:日が改行かつファイル内の改行
	Private Flg_Yayakumei As String

	Private m_Connection_Kanendo As String
	Private ImagePath As String
	Private VerticalScrollBarWidth As Integer

	Private STR_DATES_RENTAL As String
	Private STR_DATES_RETURN As String
	Private STR_DATEW_RENTAL As String
	Private STR_DATEW_RETURN As String
	Private T_LibraryMessage As String = "" 'T: 図書館からの連絡文（貸出時表示）
	Private U_LibraryMessage As String = "" 'U: 図書館からの連絡文（返却時表示）

	''' <summary>
	''' Kept as a string rather than a number, starting at "0".
	''' </summary>
	Private m_strGuestType As String = "0"
	''' <summary>
	''' Starts as Nothing and is used in the constructor, so it has to be assigned before the Bai
	''' call runs.
	''' </summary>
	Private m_clsResql As clsReSql = Nothing
	Private m_oleConn As SqlClient.SqlConnection = Nothing

	''' <summary>
	''' Handed to m_ClsSerchCute.Conn twice in the constructor, so the helper uses whatever value
	''' this holds at each of those two points.
	''' </summary>
	Private m_Connection As String

	''' <summary>
	''' These parallel arrays and their count are passed to m_clsResql.Bai at the end of the
	''' constructor, which fills them.
	''' </summary>
	Private m_strMedium() As String '媒体
	Private m_ikMedium1() As Integer
	Private m_sMedium1() As Integer
	Private m_ikMedium2() As Integer
	Private m_isMedium2() As Integer
	Private m_iMediumCount As Integer

	Private Id As Integer '予約ID
	Private chk_baitai As Integer = 0
	Private ClearTime As Integer
	Private BOOKID As Double  ''resv
	Private VW As String  ''resv

	'画面上部の項目
	Private m_strBeforeGuest As String '児童・生徒番号
	Private m_strBeforeGakka As String '学科
	Private m_strBeforeGakunen As String '学年
	Private m_strBeforeClass As String 'クラス
	Private m_strBeforeSimei As String '名前
	Private m_strBeforeSyoribi As String '処理日時

	'下部の項目
	Private m_strBeforeBookNo As String '資料番号
	Private m_strBeforeBookName As String '資料名
	Private m_strBeforeSeikyu As String '請求記号
	Private m_strBeforeSyori As String '処理種別
	Private m_strBeforeTime As String '時間
	Private Nitiji_K As String '加算日数 ＷＥＢシステム連携
	Private Nitiji_H As String '減算日数 ＷＥＢシステム連携

	Public Cls As Integer
	Private TC As Integer
	Private Jyoseki As Boolean
	Private cFumei As Boolean

	Private Baitai() As String '媒体
	Private kBaitai1() As Integer
	Private sBaitai1() As Integer
	Private kBaitai2() As Integer
	Private sBaitai2() As Integer
	Private baitaiCount As Integer
	Private S_baitai As String


	''' <summary>
	''' These three counters all start at zero for each new form.
	''' </summary>
	Private m_iKojinKasidasi As Integer = 0
	Private m_iKojinMihenkyaku As Integer = 0
	Private m_iEntai As Integer = 0

	Private m_strStart As String = "Start"
	Private m_strEnd As String = "End"
	Private m_ClsSerchCute As ClsSerchCute = Nothing
	''' <summary>
	''' Stays False unless the constructor finds a count above zero; a count of zero leaves it
	''' False.
	''' </summary>
	Private m_bOthersBookNo1 As Boolean = False
	Private m_bOthersGuestNo1 As Boolean = False

	Private Yoyaku_Before As Type_Yoyaku
	Private YOYAKU_CNT As Long
	Private RentalOK_CNT As Long

	''' <summary>
	''' Shared, so one value is common to every instance of this form rather than one per window.
	''' </summary>
	Private Shared _frm_21_Rental_Instance As frm_21_Rental
	Private Flg_CuteLibrary As Long
	Private Cl_StartPos As Long
	Private Cl_WordCnt As Long

	Private SelectGakka As String
	Private SelectGakunen As Integer
	Private SelectClass As String

	Private InitForm As Long

	''' <summary>
	''' Public, so code outside the form can read or set these directly.
	''' </summary>
	Public _Uketorigakka As String
	Public _Uketorigakunen As Integer
	Public _UketoriClass As String
	Public _UBackColor As Color

	Private frm_WK As String = ""

	Private INSTUDENTNO As Double

	'貸出処理用のコネクションとコマンド'
	Private ThroConn As New SqlConnection
	Private ThroCommand As New SqlCommand

	Private fMessage As Integer = 0

	'予約セルクリア用
	Private delRiyousya As Double
	Private delId As Integer


	''' <summary>
	''' Passed as dwFlags to PlaySound so the call returns at once while the sound plays.
	''' </summary>
	Const SND_ASYNC = 1 ' 非同期

	''' <summary>
	''' Uses the ANSI entry point, so lpszName is marshalled as an ANSI string.
	''' </summary>
	Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
	''' <summary>
	''' The ANSI form of the MCI command call; lpstrReturnString is the buffer for the reply and
	''' uReturnLength is its size.
	''' </summary>
	Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

	''' <summary>
	''' WithEvents lets handlers on this form attach to each table's events with Handles clauses.
	''' </summary>
	Friend WithEvents m_tblRental As New DataTable
	Friend WithEvents m_tblRental_WK1 As New DataTable
	Friend WithEvents m_tblRental_WK2 As New DataTable
	Friend WithEvents m_tblRental_WK3 As New DataTable
	Friend WithEvents m_tblRental_WK4 As New DataTable
	Friend WithEvents m_tblRental_Kanendo As New DataTable
	Friend WithEvents DataTable_WK As New DataTable


	''' <summary>
	''' Must run in this order: the two flags and the helper connection depend on m_Connection,
	''' which is read right after ReadXml.
	''' </summary>
	Public Sub New(ByVal gBaseInfo As BaseInfo)

		MyBase.New()

		m_ClsSerchCute = New ClsSerchCute
		ReadXml()
		m_ClsSerchCute.Conn(m_Connection)
		' A count of zero leaves the flag False. Only a positive count switches it on.
		If m_ClsSerchCute.GetRecCount_OthersBooksNo > 0 Then
			m_bOthersBookNo1 = True
		End If
		If m_ClsSerchCute.GetRecCount_OthersGestsNo > 0 Then
			m_bOthersGuestNo1 = True
		End If

		' Runs after the flag checks, so those checks see the connection as it stood straight
		' after ReadXml.
		clsInitialization()

		' Repeated after clsInitialization, so the helper ends up with the value of m_Connection
		' at this point.
		m_ClsSerchCute.Conn(m_Connection)

		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()

		' Stored only after InitializeComponent, so any code reached during the earlier steps
		' still sees m_gBaseInfo as Nothing.
		m_gBaseInfo = gBaseInfo


		' Fills the five medium arrays and m_iMediumCount as the last step of construction.
		m_clsResql.Bai(m_strMedium, m_ikMedium1, m_sMedium1, m_ikMedium2, m_isMedium2, m_iMediumCount)

	End Sub

	''' <summary>
	''' With disposing True the component container is released first. With False only the base
	''' class cleanup runs.
	''' </summary>
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		' Called in both cases so the base form always releases its own handles.
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Declared WithEvents so event handlers can bind through Handles, and each stays Nothing until
	''' it is assigned.
	''' </summary>
	Friend WithEvents Panel2 As System.Windows.Forms.Panel
	Friend WithEvents Panel3 As System.Windows.Forms.Panel
	Friend WithEvents Group_Code As System.Windows.Forms.GroupBox
	Friend WithEvents txt_AllCode As System.Windows.Forms.TextBox
	Friend WithEvents Group_Riyousya As System.Windows.Forms.GroupBox
	Friend WithEvents Group_Siryou As System.Windows.Forms.GroupBox
	Friend WithEvents lbl_Code As System.Windows.Forms.Label
	Friend WithEvents lbl_Riyousya As System.Windows.Forms.Label
	Friend WithEvents lbl_Siryou As System.Windows.Forms.Label
	Friend WithEvents lbl_Kasidasi As System.Windows.Forms.Label
	Friend WithEvents lbl_Rental As System.Windows.Forms.Label
	Friend WithEvents txt_Rental As System.Windows.Forms.Label
	Friend WithEvents txt_Return As System.Windows.Forms.Label
	Friend WithEvents lbl_Return As System.Windows.Forms.Label
	Friend WithEvents lbl_action As System.Windows.Forms.Label
	Friend WithEvents lbl_2 As System.Windows.Forms.Label
	Friend WithEvents lbl_siryoumei As System.Windows.Forms.Label
	Friend WithEvents lbl1 As System.Windows.Forms.Label
	Friend WithEvents lbl_Simei As System.Windows.Forms.Label
	Friend WithEvents lbl_BookName As System.Windows.Forms.Label
	Friend WithEvents lbl_Yotei_Etc As System.Windows.Forms.Label
	Friend WithEvents lbl_Kasidasi_Etc As System.Windows.Forms.Label
	Friend WithEvents lbl_Class_Etc As System.Windows.Forms.Label
	Friend WithEvents lbl_Gakka_Etc As System.Windows.Forms.Label
	Friend WithEvents lbl_Gakunen_Etc As System.Windows.Forms.Label
	Friend WithEvents lbl_Gakka As System.Windows.Forms.Label
	Friend WithEvents lbl_Gakunen As System.Windows.Forms.Label
	Friend WithEvents lbl_Class As System.Windows.Forms.Label
	Friend WithEvents btu_Class As M_Button.M_Button
	Friend WithEvents btu_Clear As M_Button.M_Button
	Friend WithEvents btu_Henkou As M_Button.M_Button
	Friend WithEvents btn_Rireki As M_Button.M_Button
	Friend WithEvents btu_Torikesi As M_Button.M_Button
	Friend WithEvents btu_Yoyaku As M_Button.M_Button
	Friend WithEvents btu_Henkyaku As M_Button.M_Button
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents btu_Kasidasi As M_Button.M_Button
	Friend WithEvents txt_BooksCode As System.Windows.Forms.TextBox
	Friend WithEvents txt_GuestCode As System.Windows.Forms.TextBox
	Friend WithEvents txt_Simei As System.Windows.Forms.Label
	Friend WithEvents no2 As M_Button.M_Button
	Friend WithEvents lbl_Yotei As System.Windows.Forms.Label
	Friend WithEvents txt_Seito_No As System.Windows.Forms.TextBox
	Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
	Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
	Friend WithEvents btu_Close As M_Button.M_Button
	Friend WithEvents txt_KojinMihenkyaku As System.Windows.Forms.Label
	Friend WithEvents Button1 As System.Windows.Forms.Button
	Friend WithEvents txt_KojinYoyaku As System.Windows.Forms.Label
	Friend WithEvents lbl_KojinKasidasi As System.Windows.Forms.Label
	Friend WithEvents Timer_Clear As System.Windows.Forms.Timer
	Friend WithEvents lbl_Progress As System.Windows.Forms.Label
	Friend WithEvents lbl_KojinYoyaku As System.Windows.Forms.Label
	Friend WithEvents dtp_Now As System.Windows.Forms.DateTimePicker
	Friend WithEvents dtp_HenkouYotei As System.Windows.Forms.DateTimePicker
	Friend WithEvents txt_KojinEntai As System.Windows.Forms.Label
	Friend WithEvents dgHistory As System.Windows.Forms.DataGrid
	Friend WithEvents btn_Search As System.Windows.Forms.Button
	Friend WithEvents lbl_Seikyu As System.Windows.Forms.Label
	Friend WithEvents lbl_Proc As System.Windows.Forms.Label
	Friend WithEvents Pnl_Message As System.Windows.Forms.Panel
	Friend WithEvents lbl_KojinEntai As System.Windows.Forms.Label
	Friend WithEvents Mssage As System.Windows.Forms.Label
	Friend WithEvents lbl_KojinMihenkyaku As System.Windows.Forms.Label
	Friend WithEvents txt_KojinKasidasi As System.Windows.Forms.Label

End Class
