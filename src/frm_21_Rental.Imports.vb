Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

#Region "コントロール"
    'internal variable
#End Region
End Class
