' Defines the fields and lifetime of a search form. It holds up to three criteria rows (item
' combo, start combo, text box) joined by and/or radio buttons, date mask boxes,
' first/next/last/proceed buttons and a DataGrid bound to tblSearch. It also keeps SQL Server
' connection, command, reader and adapter fields plus a DataSet, and paths to two XML files beside
' the executable. The constructor runs InitializeComponent, and Dispose releases the component
' container.
Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

#Region "□コントロール定義"
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents but_search As System.Windows.Forms.Button
    Friend WithEvents cob_item3 As System.Windows.Forms.ComboBox
    Friend WithEvents but_Clear As System.Windows.Forms.Button
    Friend WithEvents but_first As System.Windows.Forms.Button
    Friend WithEvents but_proceed As System.Windows.Forms.Button
    Friend WithEvents lbl_5 As System.Windows.Forms.Label
    Friend WithEvents but_Next As System.Windows.Forms.Button
    Friend WithEvents lbl_or2 As System.Windows.Forms.RadioButton
    Friend WithEvents but_last As System.Windows.Forms.Button
    Friend WithEvents txt_start3 As System.Windows.Forms.TextBox
    Friend WithEvents cob_start1 As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cob_start2 As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_and2 As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_or As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_and As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_4 As System.Windows.Forms.Label
    Friend WithEvents cob_start3 As System.Windows.Forms.ComboBox
    Friend WithEvents txt_start2 As System.Windows.Forms.TextBox
    Friend WithEvents cob_item2 As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_2 As System.Windows.Forms.Label
    Friend WithEvents lbl_3 As System.Windows.Forms.Label
    Friend WithEvents txt_start1 As System.Windows.Forms.TextBox
    Friend WithEvents cob_item1 As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_1 As System.Windows.Forms.Label
    Friend WithEvents grp_Search As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl_start As System.Windows.Forms.Label
    Friend WithEvents lbl_item As System.Windows.Forms.Label
    ''' <summary>
    ''' Created at declaration, so the table exists before the constructor runs. WithEvents lets
    ''' handlers attach to its events.
    ''' </summary>
    Friend WithEvents tblSearch As System.Data.DataTable = New System.Data.DataTable
    Friend WithEvents but_Close As System.Windows.Forms.Button
    Friend WithEvents Grid_Search As System.Windows.Forms.DataGrid
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbl_6 As System.Windows.Forms.Label
    Friend WithEvents txt_Date5 As MaskedBox.MaskedBox
    Friend WithEvents txt_Date3 As MaskedBox.MaskedBox
    Friend WithEvents txt_Date1 As MaskedBox.MaskedBox
#End Region

#Region "□フィールド定義"
    Dim School_Mode As Integer '2007.11.06

    Dim Strubg As String
    Dim Flg_Yoyaku As Integer
    ''' <summary>
    ''' Both paths are built from Application.StartupPath when the instance fields initialize,
    ''' before the constructor body runs. For both lines, &amp; and + give the same string
    ''' concatenation because every operand is a String.
    ''' </summary>
    Dim School As String = (System.Windows.Forms.Application.StartupPath & "\SpJrConfig.xml")
    Dim KensakuFILENAME As String = System.Windows.Forms.Application.StartupPath + "\Database\NarabikaeKensaku.xml"
    Public OwnerFormName As String '検索の呼び出し本体


    ''' <summary>
    ''' VB upper bound 3 gives four elements, indices 0 to 3.
    ''' </summary>
    Friend SearchKey(3) As Rec_Search '検索フィールド用配列

    Dim Connection As String '接続文字列
    Dim VerticalScrollBarWidth As Integer
    ''' <summary>
    ''' The connection and command are created with the form. The reader and adapter fields stay
    ''' Nothing until assigned.
    ''' </summary>
    Dim oConn As New System.Data.SqlClient.SqlConnection '接続オブジェクト
    Dim oCommand As New System.Data.SqlClient.SqlCommand 'コマンドオブジェクト
    Dim oDataReader As System.Data.SqlClient.SqlDataReader '読み込み専用オブジェクト
    Dim strSQL As String
    Dim oDa As System.Data.SqlClient.SqlDataAdapter 'データセットにデータを取ってきてくれる
    Dim dtSet As New System.Data.DataSet("検索")
    ''' <summary>
    ''' Starts at -1, which is below every valid row index (0 and up).
    ''' </summary>
    Dim lastRow As Integer = -1
    Dim ImagePath As String '追加 2008.6.4
    Dim ImagePath2 As String '追加 2008.8.8
    Dim tblStyle As DataGridTableStyle
    ''' <summary>
    ''' Upper bound 13 gives fourteen message slots, indices 0 to 13.
    ''' </summary>
    Dim LOCAL_MSG(13) As String
    Dim Rec_Count As Integer

    ''' <summary>
    ''' Shared, so a single reference is common to every instance of this form.
    ''' </summary>
    Private Shared _frm_13_Search_Instance As frm_13_Search
    Public Id As Integer

#End Region

#Region "Windows フォーム デザイナで生成されたコード "

    ''' <summary>
    ''' The base Form must be constructed before InitializeComponent creates the controls. Any setup
    ''' that touches controls belongs after that call.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()


        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only when disposing is True, meaning Dispose was called
        ' explicitly rather than from finalization.
        If disposing Then
            ' The container may never have been created, so it is checked for Nothing first.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base cleanup runs whether disposing is True or False.
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

#End Region


End Class
