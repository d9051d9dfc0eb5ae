' Stand-in for the outside masked text box MaskedBox (not available here): a TextBox whose
' Mask ("#" = one digit, other characters literal) shows "_" for each empty digit place.
Namespace MaskedBox
    Public Class MaskedBox
        Inherits TextBox

        Private _mask As String = ""

        Public Property Mask As String
            Get
                Return _mask
            End Get
            Set(value As String)
                _mask = If(value, "")
                If Text = "" Then Text = _mask.Replace("#", "_")
            End Set
        End Property

        ' The entered text, or "" while a digit place is still empty.
        Public ReadOnly Property Value As String
            Get
                If Text.Contains("_") Then Return ""
                Return Text
            End Get
        End Property
    End Class
End Namespace
