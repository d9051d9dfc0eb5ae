' Declares the controls, data tables, SQL connection objects and state fields of a Windows Forms
' form, and prepares it when it is constructed. The constructor sets up a ClsSerchCute helper with
' the server connection string. It then records, in two Boolean fields, whether each of two record
' counts is positive, and only after that builds the designer controls. Dispose releases the
' designer component container only during explicit disposal, and always hands the call on to the
' base form.
Imports System.Data.SqlClient

Imports VBReport

Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data
Imports System.Xml
Imports Microsoft.Win32
Imports Insiders.Windows.Forms.Docking
Imports Insiders.Windows.Forms.Docking.Design
Imports Insiders.Windows.Forms.Docking.Enums
Imports AdvBarCodeCtrl
Imports Axis.AdvBarCode
Imports MaskedBox
Imports Microsoft.VisualC
Imports AxSHDocVw


Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txt_Bangou As System.Windows.Forms.Label
    Friend WithEvents lbl_Bangou As System.Windows.Forms.Label
    Friend WithEvents txt_Class As System.Windows.Forms.Label
    Friend WithEvents lbl_Class As System.Windows.Forms.Label
    Friend WithEvents txt_Gakunen As System.Windows.Forms.Label
    Friend WithEvents lbl_Gakunen As System.Windows.Forms.Label
    Friend WithEvents txt_Gakka As System.Windows.Forms.Label
    Friend WithEvents lbl_Gakka As System.Windows.Forms.Label
    Friend WithEvents but_Search As System.Windows.Forms.Button
    Friend WithEvents lbl_Name As System.Windows.Forms.Label
    Friend WithEvents txt_Code As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Code As System.Windows.Forms.Label
    Friend WithEvents txt_Author As System.Windows.Forms.Label
    Friend WithEvents lbl_Author As System.Windows.Forms.Label
    Friend WithEvents txt_Series As System.Windows.Forms.Label
    Friend WithEvents lbl_Series As System.Windows.Forms.Label
    Friend WithEvents txt_Copy As System.Windows.Forms.Label
    Friend WithEvents lbl_Copy As System.Windows.Forms.Label
    Friend WithEvents txt_BookName As System.Windows.Forms.Label
    Friend WithEvents lbl_BookName As System.Windows.Forms.Label
    Friend WithEvents but_BookSearch As System.Windows.Forms.Button
    Friend WithEvents lbl_BookCode As System.Windows.Forms.Label
    Friend WithEvents but_Choice As System.Windows.Forms.Button
    Friend WithEvents lbl_Kigen As System.Windows.Forms.Label
    Friend WithEvents but_Print As System.Windows.Forms.Button
    Friend WithEvents but_Release As System.Windows.Forms.Button
    Friend WithEvents but_Ichiran As System.Windows.Forms.Button
    Friend WithEvents but_Close As System.Windows.Forms.Button
    Friend WithEvents Grid_Yoyaku As System.Windows.Forms.DataGrid
    Friend WithEvents DG_Ranking As System.Windows.Forms.DataGrid
    Friend WithEvents XlsReportCtrl1 As VBReport.XlsReportCtrl.XlsReportCtrl
    Friend WithEvents XlsReport1 As VBReport.XlsReport
    Friend WithEvents Gakkou As System.Windows.Forms.Label
    Friend WithEvents lbl_BookCode1 As System.Windows.Forms.Label
    Friend WithEvents txt_Name_OLD As System.Windows.Forms.Label
    Friend WithEvents txt_Name As System.Windows.Forms.TextBox
    Friend WithEvents Panel_User As System.Windows.Forms.Panel
    Friend WithEvents GB_User As System.Windows.Forms.GroupBox
    Friend WithEvents LV_User As System.Windows.Forms.ListView

    ''' <summary>
    ''' Two connection and command pairs: each connection object exists as soon as the form does,
    ''' while SQL and SQL2 stay Nothing until a command is assigned to them.
    ''' </summary>
    Private Cn As New SqlConnection
    Private SQL As SqlCommand
    Private Cn2 As New SqlConnection
    Private SQL2 As SqlCommand

    ''' <summary>
    ''' The three tables start empty with the form. Declaring them WithEvents lets Handles clauses
    ''' attach to their events.
    ''' </summary>
    Friend WithEvents tblYoyaku As New System.Data.DataTable
    Friend WithEvents tblRank As New System.Data.DataTable
    Friend WithEvents tblRank_Print As New System.Data.DataTable

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Private YoyakuK As Integer
    Private School_Mode As Integer
    Private Strubg As String
    Private Flg_SeitoName As Integer
    Private Flg_Yayakumei As String
    ''' <summary>
    ''' Built once per instance from the startup folder, with a backslash before the file name, so
    ''' the path follows wherever the application is launched from.
    ''' </summary>
    Private School As String = Application.StartupPath & "\SpJrConfig.xml"
    Public OwnerFormName As String
    Private Connection As String
    Private oConn As New SqlConnection
    Private oCommand As New SqlCommand
    Private oDataReader As SqlDataReader
    Private Id As Integer
    Private ImagePath As String
    Private Ukeire_Syousai As Integer = 0
    Private columnGakka As System.Windows.Forms.ColumnHeader
    Private columnGakunen As System.Windows.Forms.ColumnHeader
    Private columnClass As System.Windows.Forms.ColumnHeader
    Private columnNo As System.Windows.Forms.ColumnHeader
    Private columnSex As System.Windows.Forms.ColumnHeader
    Private columnName As System.Windows.Forms.ColumnHeader
    Private column_R_No As System.Windows.Forms.ColumnHeader
    Private Ranking_Print As Boolean = False
    Private VerticalScrollBarWidth As Integer
    ''' <summary>
    ''' Visual Basic array bounds give the highest index, so this holds 14 strings, indexes 0
    ''' through 13.
    ''' </summary>
    Private LOCAL_MSG(13) As String
    Private m_ClsSerchCute As ClsSerchCute = Nothing
    ''' <summary>
    ''' Both flags default to False and are changed only in the constructor, so they describe the
    ''' data as it was when the form was created.
    ''' </summary>
    Private m_bOthersBookNo1 As Boolean = False
    Private m_bOthersGuestNo1 As Boolean = False
    Private CD_FLG As Boolean
    Private CD_FLG2 As Boolean
    Private Cute_Len As Integer
    ''' <summary>
    ''' Shared fields belong to the type rather than to any one form, so every instance sees the
    ''' same two references; both start as Nothing.
    ''' </summary>
    Private Shared _frm_Etc_Yoyaku_Instance As frm_Etc_Yoyaku
    Private Shared _frm_Etc_Yoyaku_Instance2 As frm_Etc_Yoyaku
    Public _UketoriTouroku As String

    Public Sub New()
        MyBase.New()

        ' The helper receives the server connection string before either count is requested, so
        ' both counts are asked of an already connected helper.
        m_ClsSerchCute = New ClsSerchCute
        m_ClsSerchCute.Conn(main.MC.Str.GetServerConnection())
        ' A count of zero or less leaves the flag False; any positive count, for example 3, sets
        ' it True.
        If m_ClsSerchCute.GetRecCount_OthersBooksNo() > 0 Then m_bOthersBookNo1 = True
        ' These queries run before InitializeComponent, so no designer control exists yet while
        ' they execute.
        If m_ClsSerchCute.GetRecCount_OthersGestsNo() > 0 Then m_bOthersGuestNo1 = True

        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Child components are released only on explicit disposal and only if the container was
        ' created. Finalizer-driven calls skip this step, but every call still reaches
        ' MyBase.Dispose.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
