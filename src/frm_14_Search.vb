' Declares the controls and data-access state of a search form as fields of a partial class, so
' every part of the class can share them. The constructor runs the designer's InitializeComponent,
' and Dispose releases the designer's component container before handing off to the base form. SQL
' connections, commands, a reader, an adapter and a data set named 検索 are instance fields, so they
' live as long as the form rather than for a single call.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    Public Sub New()
        'この呼び出しは Windows フォーム デザイナーで必要です。
        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Contained components are released only when Dispose is called explicitly with disposing
        ' True; on the finalizer path they are left alone.
        If disposing Then
            ' components may still be Nothing here, so it is checked before Dispose is called on
            ' it.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs on both paths, so the form's own resources are released whatever
        ' the value of disposing.
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Grid_Search As System.Windows.Forms.DataGrid
    ''' <summary>
    ''' Unlike the control fields, tblSearch is created with New when the form is constructed, so it
    ''' exists even before InitializeComponent runs. WithEvents lets its events be handled through
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents tblSearch As New System.Data.DataTable
    Friend WithEvents lbl_item As System.Windows.Forms.Label
    Friend WithEvents lbl_start As System.Windows.Forms.Label
    Friend WithEvents grp_Search As System.Windows.Forms.GroupBox
    Friend WithEvents lbl_1 As System.Windows.Forms.Label
    Friend WithEvents cob_item1 As System.Windows.Forms.ComboBox
    Friend WithEvents txt_start1 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_3 As System.Windows.Forms.Label
    Friend WithEvents lbl_2 As System.Windows.Forms.Label
    Friend WithEvents cob_item2 As System.Windows.Forms.ComboBox
    Friend WithEvents txt_start2 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_4 As System.Windows.Forms.Label
    Friend WithEvents lbl_and As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_or As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_and2 As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_or2 As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_5 As System.Windows.Forms.Label
    Friend WithEvents cob_item3 As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_6 As System.Windows.Forms.Label
    Friend WithEvents but_first As System.Windows.Forms.Button
    Friend WithEvents but_proceed As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents but_Next As System.Windows.Forms.Button
    Friend WithEvents but_last As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents txt_start3 As System.Windows.Forms.TextBox
    Friend WithEvents cob_start1 As System.Windows.Forms.ComboBox
    Friend WithEvents cob_start2 As System.Windows.Forms.ComboBox
    Friend WithEvents cob_start3 As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txt_Date5 As MaskedBox.MaskedBox
    Friend WithEvents txt_Date3 As MaskedBox.MaskedBox
    Friend WithEvents txt_Date1 As MaskedBox.MaskedBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents but_search As M_Button.M_Button
    Friend WithEvents but_Close As M_Button.M_Button

    Private Connection As String
    ''' <summary>
    ''' Cn and Cn2 are separate connection objects created with the form, each paired with its own
    ''' command field below it.
    ''' </summary>
    Private Cn As New SqlConnection
    Private SQL As SqlCommand '検索カリキュラムテーブル
    Private Cn2 As New SqlConnection
    Private SQL2 As SqlCommand '検索請求書ファイルテーブル
    Private School_Mode As Integer
    Private Strubg As String
    Private Flg_Yoyaku As Integer
    ''' <summary>
    ''' The path is built once per instance from the startup folder. For example, a startup path of
    ''' C:\App gives C:\App\SpJrConfig.xml.
    ''' </summary>
    Private School As String = Application.StartupPath + "\SpJrConfig.xml"
    Private KensakuFILENAME As String
    Public OwnerFormName As String
    ''' <summary>
    ''' An upper bound of 3 gives four Rec_Search elements, indexed 0 to 3.
    ''' </summary>
    Friend SearchKey(3) As Rec_Search
    Private VerticalScrollBarWidth As Integer
    ''' <summary>
    ''' 予約台帳ファイルを開く接続
    ''' </summary>
    ''' <remarks></remarks>
    Private oConn As New SqlConnection
    ''' <summary>
    ''' コマンド
    ''' </summary>
    ''' <remarks></remarks>
    Private oCommand As New SqlCommand
    ''' <summary>
    ''' データリーダー
    ''' </summary>
    ''' <remarks></remarks>
    Private oDataReader As SqlDataReader
    ''' <summary>
    ''' SQL文
    ''' </summary>
    ''' <remarks></remarks>
    Private strSQL As String
    ''' <summary>
    ''' データアダプター
    ''' </summary>
    ''' <remarks></remarks>
    Private oDa As SqlDataAdapter
    ''' <summary>
    ''' データセット
    ''' </summary>
    ''' <remarks></remarks>
    Private dtSet As DataSet = New DataSet("検索")
    ''' <summary>
    ''' Starts at -1, an index that no DataGrid row can have.
    ''' </summary>
    Private lastRow As Integer = -1
    Private ImagePath As String
    Private ImagePath2 As String
    Private tblStyle As DataGridTableStyle
    ''' <summary>
    ''' ローカルメッセージバッファ
    ''' </summary>
    ''' <remarks></remarks>
    Private LOCAL_MSG(13) As String
    Public Id As Integer
    ''' <summary>
    ''' レコード数
    ''' </summary>
    ''' <remarks></remarks>
    Private Rec_Count As Integer
    ''' <summary>
    ''' Because this field is Shared, one reference is held for the whole class rather than one per
    ''' form instance.
    ''' </summary>
    Private Shared _frm_14_Search_Instance As frm_14_Search
End Class
