Partial Public Class frm_Etc_UserSearch
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lbl_Name As System.Windows.Forms.Label
    Friend WithEvents txt_Name As System.Windows.Forms.TextBox
    Friend WithEvents LV_User As System.Windows.Forms.ListView
    Friend WithEvents column_R_No As System.Windows.Forms.ColumnHeader
    Friend WithEvents columnName As System.Windows.Forms.ColumnHeader
    Friend WithEvents columnGakka As System.Windows.Forms.ColumnHeader
    Friend WithEvents but_Close As System.Windows.Forms.Button

    'メモ : 以下のプロシージャは、Windows フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lbl_Name = New System.Windows.Forms.Label
        Me.txt_Name = New System.Windows.Forms.TextBox
        Me.LV_User = New System.Windows.Forms.ListView
        Me.column_R_No = New System.Windows.Forms.ColumnHeader
        Me.columnName = New System.Windows.Forms.ColumnHeader
        Me.columnGakka = New System.Windows.Forms.ColumnHeader
        Me.but_Close = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lbl_Name
        '
        Me.lbl_Name.BackColor = System.Drawing.Color.Blue
        Me.lbl_Name.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl_Name.ForeColor = System.Drawing.Color.White
        Me.lbl_Name.Location = New System.Drawing.Point(8, 12)
        Me.lbl_Name.Name = "lbl_Name"
        Me.lbl_Name.Size = New System.Drawing.Size(96, 23)
        Me.lbl_Name.Text = "利用者氏名"
        Me.lbl_Name.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txt_Name
        '
        Me.txt_Name.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt_Name.Location = New System.Drawing.Point(112, 12)
        Me.txt_Name.Name = "txt_Name"
        Me.txt_Name.Size = New System.Drawing.Size(280, 23)
        Me.txt_Name.TabIndex = 0
        '
        'LV_User
        '
        Me.LV_User.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.column_R_No, Me.columnName, Me.columnGakka})
        Me.LV_User.FullRowSelect = True
        Me.LV_User.GridLines = True
        Me.LV_User.HideSelection = False
        Me.LV_User.Location = New System.Drawing.Point(8, 44)
        Me.LV_User.MultiSelect = False
        Me.LV_User.Name = "LV_User"
        Me.LV_User.Size = New System.Drawing.Size(560, 256)
        Me.LV_User.TabIndex = 1
        Me.LV_User.View = System.Windows.Forms.View.Details
        '
        'column_R_No
        '
        Me.column_R_No.Text = "利用者番号"
        Me.column_R_No.Width = 130
        '
        'columnName
        '
        Me.columnName.Text = "名前"
        Me.columnName.Width = 220
        '
        'columnGakka
        '
        Me.columnGakka.Text = "利用者"
        Me.columnGakka.Width = 180
        '
        'but_Close
        '
        Me.but_Close.Location = New System.Drawing.Point(480, 308)
        Me.but_Close.Name = "but_Close"
        Me.but_Close.Size = New System.Drawing.Size(88, 40)
        Me.but_Close.TabIndex = 2
        Me.but_Close.Text = "戻る"
        '
        'frm_Etc_UserSearch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 12)
        Me.ClientSize = New System.Drawing.Size(576, 356)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbl_Name)
        Me.Controls.Add(Me.txt_Name)
        Me.Controls.Add(Me.LV_User)
        Me.Controls.Add(Me.but_Close)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frm_Etc_UserSearch"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "利用者検索"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
