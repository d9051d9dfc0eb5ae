''' <summary>
''' バージョン情報: the program's name and version (Help ▸ バージョン情報).
''' </summary>
Public Class frm_Z9_Version
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbl_Version As System.Windows.Forms.Label
    Friend WithEvents btn_OK As System.Windows.Forms.Button

    Public Sub New()
        Me.lbl_Version = New System.Windows.Forms.Label
        Me.btn_OK = New System.Windows.Forms.Button
        Me.lbl_Version.Location = New System.Drawing.Point(16, 16)
        Me.lbl_Version.Size = New System.Drawing.Size(280, 48)
        ' The vbCrLf puts the version on a second line, which the 48-pixel label height leaves
        ' room for.
        Me.lbl_Version.Text = Application.ProductName & vbCrLf & "Version " & Application.ProductVersion
        ' With this DialogResult, clicking OK closes a form shown by ShowDialog and returns OK,
        ' with no Click handler needed.
        Me.btn_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btn_OK.Location = New System.Drawing.Point(112, 72)
        Me.btn_OK.Text = "OK"
        ' Enter presses OK.
        Me.AcceptButton = Me.btn_OK
        ' The width is 16 + 280 + 16 = 312, which matches the label's margins on both sides.
        Me.ClientSize = New System.Drawing.Size(312, 108)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lbl_Version, Me.btn_OK})
        ' The border style and the disabled boxes below keep the form at this fixed size.
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' CenterParent takes effect when the form is shown with ShowDialog.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "バージョン情報"
    End Sub

End Class
