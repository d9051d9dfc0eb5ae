' Declares the state of a Windows Forms window built around a search grid. That state is a
' DataTable of results, a DataGrid with a table style, text boxes, three combo boxes and many
' M_Button controls, plus private fields for paths, a connection string, counters and message
' text. Construction runs the base Form constructor and then InitializeComponent, which assigns
' the control fields. Because the controls are WithEvents fields, any Handles clause bound to one
' is attached only when an instance is assigned to that field. Dispose releases the components
' container before handing off to the base form.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports VBReport
Imports System.DirectoryServices
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.math
Imports System.Net.Mime.MediaTypeNames
Imports System.Windows.Forms
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '========================================================================
    '   検索
    '========================================================================
    Friend WithEvents tblSearch As New DataTable


    ''' <summary>
    ''' Control fields from here on are declared without New, so each stays Nothing until
    ''' InitializeComponent assigns it; touching one earlier throws a NullReferenceException.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    '関数ボタン
    Friend WithEvents M_Button1 As M_Button.M_Button
    ''' <summary>
    ''' M_Button1 through M_Button10 form one numbered set under the existing comment; keep the
    ''' numbering contiguous if buttons are added so code that addresses them by number stays in
    ''' step.
    ''' </summary>
    Friend WithEvents M_Button2 As M_Button.M_Button
    Friend WithEvents M_Button3 As M_Button.M_Button
    Friend WithEvents M_Button4 As M_Button.M_Button
    Friend WithEvents M_Button5 As M_Button.M_Button
    Friend WithEvents M_Button6 As M_Button.M_Button
    Friend WithEvents M_Button7 As M_Button.M_Button
    Friend WithEvents M_Button8 As M_Button.M_Button
    Friend WithEvents M_Button9 As M_Button.M_Button
    Friend WithEvents M_Button10 As M_Button.M_Button

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    ''' <summary>
    ''' The grid that presents search results; its column layout is meant to come from tblStyle,
    ''' which must be built and added to the grid's TableStyles before it takes effect.
    ''' </summary>
    Friend WithEvents Grid_Search As System.Windows.Forms.DataGrid
    Friend WithEvents M_B8 As M_Button.M_Button
    Friend WithEvents M_B2 As M_Button.M_Button
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents M_B7 As M_Button.M_Button
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents M_B1 As M_Button.M_Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents grp_Search As System.Windows.Forms.GroupBox
    Friend WithEvents M_B6 As M_Button.M_Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents M_B0 As M_Button.M_Button
    Friend WithEvents M_B52 As M_Button.M_Button
    Friend WithEvents M_B5 As M_Button.M_Button
    Friend WithEvents M_B4 As M_Button.M_Button
    Friend WithEvents M_B9 As M_Button.M_Button
    Friend WithEvents M_B3 As M_Button.M_Button
    Friend WithEvents M_B012 As M_Button.M_Button
    Friend WithEvents M_B011 As M_Button.M_Button
    Friend WithEvents txt_Naiyou As System.Windows.Forms.TextBox
    Friend WithEvents M_B010 As M_Button.M_Button
    Friend WithEvents M_B009 As M_Button.M_Button
    Friend WithEvents txt_Syomei As System.Windows.Forms.TextBox
    Friend WithEvents M_B51 As M_Button.M_Button
    Friend WithEvents M_B11 As M_Button.M_Button
    Friend WithEvents M_B013 As M_Button.M_Button
    Friend WithEvents M_B45 As M_Button.M_Button
    Friend WithEvents M_B44 As M_Button.M_Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents M_B43 As M_Button.M_Button
    Friend WithEvents txt_KeyWord As System.Windows.Forms.TextBox
    Friend WithEvents pl_Keyword As System.Windows.Forms.Panel
    Friend WithEvents M_B42 As M_Button.M_Button
    Friend WithEvents M_B008 As M_Button.M_Button
    Friend WithEvents but_Decision As M_Button.M_Button
    Friend WithEvents cob_Narabi3 As System.Windows.Forms.ComboBox
    Friend WithEvents M_B41 As M_Button.M_Button
    Friend WithEvents cob_Narabi2 As System.Windows.Forms.ComboBox
    Friend WithEvents cob_Narabi1 As System.Windows.Forms.ComboBox
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents M_Button51 As M_Button.M_Button
    Friend WithEvents pl_Content As System.Windows.Forms.Panel
    Friend WithEvents pl_Author As System.Windows.Forms.Panel
    Friend WithEvents M_B35 As M_Button.M_Button
    Friend WithEvents M_B007 As M_Button.M_Button
    Friend WithEvents M_B34 As M_Button.M_Button
    Friend WithEvents pl_name As System.Windows.Forms.Panel
    Friend WithEvents txt_Tyosyameir As System.Windows.Forms.TextBox
    Friend WithEvents M_Bm As M_Button.M_Button
    Friend WithEvents M_B33 As M_Button.M_Button
    Friend WithEvents M_Bz As M_Button.M_Button
    Friend WithEvents M_B006 As M_Button.M_Button
    Friend WithEvents M_B32 As M_Button.M_Button
    Friend WithEvents M_B31 As M_Button.M_Button
    Friend WithEvents M_Bl As M_Button.M_Button
    Friend WithEvents M_By As M_Button.M_Button
    Friend WithEvents M_Bk As M_Button.M_Button
    Friend WithEvents M_Bx As M_Button.M_Button
    Friend WithEvents M_B25 As M_Button.M_Button
    Friend WithEvents M_Bj As M_Button.M_Button
    Friend WithEvents M_Bw As M_Button.M_Button
    Friend WithEvents M_Bi As M_Button.M_Button
    Friend WithEvents M_Bv As M_Button.M_Button
    Friend WithEvents M_Bh As M_Button.M_Button
    Friend WithEvents but_search As M_Button.M_Button
    Friend WithEvents M_B24 As M_Button.M_Button
    Friend WithEvents M_B23 As M_Button.M_Button
    Friend WithEvents M_B22 As M_Button.M_Button
    Friend WithEvents M_Bu As M_Button.M_Button
    Friend WithEvents M_B21 As M_Button.M_Button
    Friend WithEvents M_B15 As M_Button.M_Button
    Friend WithEvents M_Bg As M_Button.M_Button
    Friend WithEvents M_Bt As M_Button.M_Button
    Friend WithEvents M_Bf As M_Button.M_Button
    Friend WithEvents M_Bs As M_Button.M_Button
    Friend WithEvents M_B14 As M_Button.M_Button
    Friend WithEvents M_Be As M_Button.M_Button
    Friend WithEvents M_Br As M_Button.M_Button
    Friend WithEvents M_Bd As M_Button.M_Button
    Friend WithEvents M_Bq As M_Button.M_Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents M_Bc As M_Button.M_Button
    Friend WithEvents M_Bp As M_Button.M_Button
    Friend WithEvents M_B13 As M_Button.M_Button
    Friend WithEvents M_Bb As M_Button.M_Button
    Friend WithEvents M_Bo As M_Button.M_Button
    Friend WithEvents M_Ba As M_Button.M_Button
    Friend WithEvents M_Bn As M_Button.M_Button
    Friend WithEvents M_Bsp As M_Button.M_Button
    Friend WithEvents M_Bdel As M_Button.M_Button
    Friend WithEvents M_Bre As M_Button.M_Button
    Friend WithEvents M_B001 As M_Button.M_Button
    Friend WithEvents M_B002 As M_Button.M_Button
    Friend WithEvents M_B003 As M_Button.M_Button
    Friend WithEvents M_B004 As M_Button.M_Button
    Friend WithEvents M_B12 As M_Button.M_Button
    Friend WithEvents M_B005 As M_Button.M_Button

    ''' <summary>
    ''' Container for designer-created components; it is the only member Dispose releases
    ''' explicitly, so components added to it are cleaned up with the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Private School_Mode As Integer
    Private Strubg As String
    Private Flg_Yoyaku As Integer
    ''' <summary>
    ''' Built from Application.StartupPath, so the XML file is looked for in the folder of the
    ''' running executable, not the current working directory; the path is fixed when the form is
    ''' constructed.
    ''' </summary>
    Private School As String = System.Windows.Forms.Application.StartupPath & "\SpJrConfig.xml"
    Private KensakuFILENAME As String
    Public OwnerFormName As String
    Private forcurs As Integer
    Private nMouseForcus As Integer
    ''' <summary>
    ''' Upper bound 8 gives nine elements, indexed 0 through 8.
    ''' </summary>
    Friend SearchKey(8) As frm_13_Search.Rec_Search
    Private Connection As String
    Private VerticalScrollBarWidth As Integer
    ''' <summary>
    ''' Created with the form, so the DataSet is never Nothing while the form lives.
    ''' </summary>
    Private dtSet As New DataSet
    ''' <summary>
    ''' Starts at -1 rather than 0, a value no DataGrid row index takes, so the first row, index 0,
    ''' is never mistaken for the stored value.
    ''' </summary>
    Private lastRow As Integer = -1
    Private ImagePath As String
    Private ImagePath2 As String
    ''' <summary>
    ''' Not created here; it stays Nothing until code assigns a DataGridTableStyle.
    ''' </summary>
    Private tblStyle As System.Windows.Forms.DataGridTableStyle
    ''' <summary>
    ''' Upper bound 13 gives fourteen strings, indexed 0 through 13, each Nothing until assigned.
    ''' </summary>
    Private LOCAL_MSG(13) As String
    Private Rec_Count As Integer

    ''' <summary>
    ''' Order matters: the base Form must be constructed before InitializeComponent creates child
    ''' controls and adds them to it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' disposing is True for an explicit Dispose call and False from the finalizer; managed members
    ''' are released only in the first case, because during finalization they may already have been
    ''' collected.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' components can still be Nothing if no designer component was created, so the check
            ' avoids a NullReferenceException.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs in both cases and after the components are released, so the form's own window
        ' resources are freed whatever happened above.
        MyBase.Dispose(disposing)
    End Sub
End Class
