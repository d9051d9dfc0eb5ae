Partial Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txt_Kigen As MaskedBox.MaskedBox
    Friend WithEvents lbl_Message As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
