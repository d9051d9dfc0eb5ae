' Stand-in for the outside button control M_Button (not available here): a plain Button
' with the members that the program's designers set. Shape and style are kept, not drawn.
Namespace M_Button
    Public Class M_Button
        Inherits Button

        Public Property BtnShape As emunType.BtnShape
        Public Property BtnStyle As emunType.XPStyle
        Public Property AdjustImageLocation As Point
    End Class

    Public Class emunType
        Public Enum BtnShape
            Rectangle
            Ellipse
            Style
            Style1
        End Enum

        Public Enum XPStyle
            Blue
            OliveGreen
            Silver
            System
            Flat
            FlatThin
            SunkenOuter
            ChangeControls
        End Enum
    End Class
End Namespace
