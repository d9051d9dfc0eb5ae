Partial Class frm_01_Main
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    Friend WithEvents Pic2 As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_23 As System.Windows.Forms.Label
    Friend WithEvents lbl_01 As System.Windows.Forms.Label
    Friend WithEvents lbl_03 As System.Windows.Forms.Label
    Friend WithEvents lbl_04 As System.Windows.Forms.Label
    Friend WithEvents lbl_02 As System.Windows.Forms.Label
    Friend WithEvents lbl_00 As System.Windows.Forms.Label
    Friend WithEvents Pic1 As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_15 As System.Windows.Forms.Label
    Friend WithEvents lbl_05 As System.Windows.Forms.Label
    Friend WithEvents lbl_24 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lbl_07 As System.Windows.Forms.Label
    Friend WithEvents lbl_22 As System.Windows.Forms.Label
    Friend WithEvents MenuButton1 As M_Button.M_Button
    Friend WithEvents MenuButton2 As M_Button.M_Button
    Friend WithEvents MenuButton3 As M_Button.M_Button
    Friend WithEvents MenuButton4 As M_Button.M_Button
    Friend WithEvents MenuButton5 As M_Button.M_Button
    Friend WithEvents MenuButton6 As M_Button.M_Button
    Friend WithEvents txt_no As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_SPJr_Version As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frm_01_Main))
        Me.Pic2 = New System.Windows.Forms.PictureBox
        Me.lbl_23 = New System.Windows.Forms.Label
        Me.lbl_01 = New System.Windows.Forms.Label
        Me.lbl_03 = New System.Windows.Forms.Label
        Me.lbl_04 = New System.Windows.Forms.Label
        Me.lbl_02 = New System.Windows.Forms.Label
        Me.lbl_00 = New System.Windows.Forms.Label
        Me.Pic1 = New System.Windows.Forms.PictureBox
        Me.lbl_07 = New System.Windows.Forms.Label
        Me.lbl_15 = New System.Windows.Forms.Label
        Me.lbl_05 = New System.Windows.Forms.Label
        Me.lbl_22 = New System.Windows.Forms.Label
        Me.lbl_24 = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuButton1 = New M_Button.M_Button
        Me.MenuButton2 = New M_Button.M_Button
        Me.MenuButton3 = New M_Button.M_Button
        Me.MenuButton4 = New M_Button.M_Button
        Me.MenuButton5 = New M_Button.M_Button
        Me.MenuButton6 = New M_Button.M_Button
        Me.txt_no = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txt_SPJr_Version = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Pic2
        '
        Me.Pic2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Pic2.Image = CType(resources.GetObject("Pic2.Image"), System.Drawing.Image)
        Me.Pic2.Location = New System.Drawing.Point(752, 480)
        Me.Pic2.Name = "Pic2"
        Me.Pic2.Size = New System.Drawing.Size(184, 128)
        Me.Pic2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.Pic2.TabIndex = 65
        Me.Pic2.TabStop = False
        '
        'lbl_23
        '
        Me.lbl_23.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_23.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lbl_23.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lbl_23.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_23.Location = New System.Drawing.Point(504, 312)
        Me.lbl_23.Name = "lbl_23"
        Me.lbl_23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbl_23.Size = New System.Drawing.Size(448, 160)
        Me.lbl_23.TabIndex = 66
        Me.lbl_23.Text = "本をたいせつにしましょう"
        '
        'lbl_01
        '
        Me.lbl_01.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_01.BackColor = System.Drawing.Color.Transparent
        Me.lbl_01.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_01.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_01.ForeColor = System.Drawing.Color.Black
        Me.lbl_01.Location = New System.Drawing.Point(512, 168)
        Me.lbl_01.Name = "lbl_01"
        Me.lbl_01.Size = New System.Drawing.Size(120, 32)
        Me.lbl_01.TabIndex = 67
        Me.lbl_01.Text = "きょうは"
        Me.lbl_01.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_03
        '
        Me.lbl_03.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_03.BackColor = System.Drawing.Color.Transparent
        Me.lbl_03.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_03.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_03.ForeColor = System.Drawing.Color.Black
        Me.lbl_03.Location = New System.Drawing.Point(560, 208)
        Me.lbl_03.Name = "lbl_03"
        Me.lbl_03.Size = New System.Drawing.Size(72, 32)
        Me.lbl_03.TabIndex = 59
        Me.lbl_03.Text = "がつ"
        Me.lbl_03.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_04
        '
        Me.lbl_04.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_04.BackColor = System.Drawing.Color.Transparent
        Me.lbl_04.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_04.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_04.ForeColor = System.Drawing.Color.Black
        Me.lbl_04.Location = New System.Drawing.Point(640, 208)
        Me.lbl_04.Name = "lbl_04"
        Me.lbl_04.Size = New System.Drawing.Size(56, 32)
        Me.lbl_04.TabIndex = 61
        Me.lbl_04.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_02
        '
        Me.lbl_02.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_02.BackColor = System.Drawing.Color.Transparent
        Me.lbl_02.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_02.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_02.ForeColor = System.Drawing.Color.Black
        Me.lbl_02.Location = New System.Drawing.Point(512, 208)
        Me.lbl_02.Name = "lbl_02"
        Me.lbl_02.Size = New System.Drawing.Size(48, 32)
        Me.lbl_02.TabIndex = 60
        Me.lbl_02.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_00
        '
        Me.lbl_00.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_00.BackColor = System.Drawing.Color.Transparent
        Me.lbl_00.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl_00.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_00.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_00.ForeColor = System.Drawing.Color.Black
        Me.lbl_00.Location = New System.Drawing.Point(504, 104)
        Me.lbl_00.Name = "lbl_00"
        Me.lbl_00.Size = New System.Drawing.Size(472, 40)
        Me.lbl_00.TabIndex = 64
        Me.lbl_00.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Pic1
        '
        Me.Pic1.BackColor = System.Drawing.Color.Blue
        Me.Pic1.ForeColor = System.Drawing.Color.White
        Me.Pic1.Image = CType(resources.GetObject("Pic1.Image"), System.Drawing.Image)
        Me.Pic1.Location = New System.Drawing.Point(168, 8)
        Me.Pic1.Name = "Pic1"
        Me.Pic1.Size = New System.Drawing.Size(608, 78)
        Me.Pic1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.Pic1.TabIndex = 56
        Me.Pic1.TabStop = False
        Me.Pic1.Visible = False
        '
        'lbl_07
        '
        Me.lbl_07.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_07.BackColor = System.Drawing.Color.Transparent
        Me.lbl_07.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_07.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_07.ForeColor = System.Drawing.Color.Black
        Me.lbl_07.Location = New System.Drawing.Point(768, 208)
        Me.lbl_07.Name = "lbl_07"
        Me.lbl_07.Size = New System.Drawing.Size(48, 32)
        Me.lbl_07.TabIndex = 74
        Me.lbl_07.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_15
        '
        Me.lbl_15.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_15.BackColor = System.Drawing.Color.Transparent
        Me.lbl_15.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_15.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_15.ForeColor = System.Drawing.Color.Black
        Me.lbl_15.Location = New System.Drawing.Point(816, 208)
        Me.lbl_15.Name = "lbl_15"
        Me.lbl_15.Size = New System.Drawing.Size(88, 32)
        Me.lbl_15.TabIndex = 46
        Me.lbl_15.Text = "ようび"
        Me.lbl_15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_05
        '
        Me.lbl_05.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_05.BackColor = System.Drawing.Color.Transparent
        Me.lbl_05.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_05.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_05.ForeColor = System.Drawing.Color.Black
        Me.lbl_05.Location = New System.Drawing.Point(696, 208)
        Me.lbl_05.Name = "lbl_05"
        Me.lbl_05.Size = New System.Drawing.Size(64, 32)
        Me.lbl_05.TabIndex = 45
        Me.lbl_05.Text = "にち"
        Me.lbl_05.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_22
        '
        Me.lbl_22.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_22.BackColor = System.Drawing.Color.LightYellow
        Me.lbl_22.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lbl_22.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_22.Location = New System.Drawing.Point(504, 256)
        Me.lbl_22.Name = "lbl_22"
        Me.lbl_22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbl_22.Size = New System.Drawing.Size(448, 32)
        Me.lbl_22.TabIndex = 74
        Me.lbl_22.Text = "としょかんからのおしらせ"
        Me.lbl_22.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_24
        '
        Me.lbl_24.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_24.BackColor = System.Drawing.Color.Transparent
        Me.lbl_24.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_24.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_24.Location = New System.Drawing.Point(512, 480)
        Me.lbl_24.Name = "lbl_24"
        Me.lbl_24.Size = New System.Drawing.Size(240, 128)
        Me.lbl_24.TabIndex = 75
        '
        'MenuButton1
        '
        Me.MenuButton1.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton1.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton1.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton1.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton1.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton1.Location = New System.Drawing.Point(16, 120)
        Me.MenuButton1.Name = "MenuButton1"
        Me.MenuButton1.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton1.TabIndex = 76
        Me.MenuButton1.Text = "本をかりる、かえす"
        '
        'MenuButton2
        '
        Me.MenuButton2.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton2.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton2.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton2.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton2.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton2.Location = New System.Drawing.Point(16, 200)
        Me.MenuButton2.Name = "MenuButton2"
        Me.MenuButton2.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton2.TabIndex = 77
        Me.MenuButton2.Text = "本をさがす"
        '
        'MenuButton3
        '
        Me.MenuButton3.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton3.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton3.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton3.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton3.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton3.Location = New System.Drawing.Point(16, 280)
        Me.MenuButton3.Name = "MenuButton3"
        Me.MenuButton3.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton3.TabIndex = 78
        Me.MenuButton3.Text = "よんだ本をしらべる"
        '
        'MenuButton4
        '
        Me.MenuButton4.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton4.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton4.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton4.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton4.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton4.Location = New System.Drawing.Point(16, 360)
        Me.MenuButton4.Name = "MenuButton4"
        Me.MenuButton4.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton4.TabIndex = 79
        Me.MenuButton4.Text = "本のじょうきょうをしらべる"
        '
        'MenuButton5
        '
        Me.MenuButton5.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton5.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton5.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton5.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton5.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton5.Location = New System.Drawing.Point(16, 440)
        Me.MenuButton5.Name = "MenuButton5"
        Me.MenuButton5.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton5.TabIndex = 80
        Me.MenuButton5.Text = "せかいりょこう"
        '
        'MenuButton6
        '
        Me.MenuButton6.AdjustImageLocation = New System.Drawing.Point(0, 0)
        Me.MenuButton6.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MenuButton6.BtnShape = M_Button.emunType.BtnShape.Rectangle
        Me.MenuButton6.BtnStyle = M_Button.emunType.XPStyle.ChangeControls
        Me.MenuButton6.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MenuButton6.Location = New System.Drawing.Point(16, 520)
        Me.MenuButton6.Name = "MenuButton6"
        Me.MenuButton6.Size = New System.Drawing.Size(468, 72)
        Me.MenuButton6.TabIndex = 81
        Me.MenuButton6.Text = "おわり"
        '
        'txt_no
        '
        Me.txt_no.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_no.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txt_no.Location = New System.Drawing.Point(800, 624)
        Me.txt_no.Multiline = True
        Me.txt_no.Name = "txt_no"
        Me.txt_no.Size = New System.Drawing.Size(176, 8)
        Me.txt_no.TabIndex = 82
        Me.txt_no.Text = ""
        Me.txt_no.Visible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(856, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 16)
        Me.Label1.TabIndex = 83
        Me.Label1.Text = "バージョン："
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txt_SPJr_Version
        '
        Me.txt_SPJr_Version.BackColor = System.Drawing.Color.Transparent
        Me.txt_SPJr_Version.Location = New System.Drawing.Point(920, 8)
        Me.txt_SPJr_Version.Name = "txt_SPJr_Version"
        Me.txt_SPJr_Version.Size = New System.Drawing.Size(56, 16)
        Me.txt_SPJr_Version.TabIndex = 84
        Me.txt_SPJr_Version.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frm_01_Main
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(984, 639)
        Me.ControlBox = False
        Me.Controls.Add(Me.txt_SPJr_Version)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt_no)
        Me.Controls.Add(Me.MenuButton6)
        Me.Controls.Add(Me.MenuButton5)
        Me.Controls.Add(Me.MenuButton4)
        Me.Controls.Add(Me.MenuButton3)
        Me.Controls.Add(Me.MenuButton2)
        Me.Controls.Add(Me.MenuButton1)
        Me.Controls.Add(Me.lbl_00)
        Me.Controls.Add(Me.Pic1)
        Me.Controls.Add(Me.lbl_24)
        Me.Controls.Add(Me.lbl_22)
        Me.Controls.Add(Me.Pic2)
        Me.Controls.Add(Me.lbl_23)
        Me.Controls.Add(Me.lbl_01)
        Me.Controls.Add(Me.lbl_03)
        Me.Controls.Add(Me.lbl_04)
        Me.Controls.Add(Me.lbl_02)
        Me.Controls.Add(Me.lbl_15)
        Me.Controls.Add(Me.lbl_05)
        Me.Controls.Add(Me.lbl_07)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_01_Main"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ToolTip1.SetToolTip(Me, "しょりをえらんでください。")
        Me.ResumeLayout(False)

    End Sub

End Class
