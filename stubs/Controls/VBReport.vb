' Stand-in for the outside report renderer VBReport (an Excel-template report engine, not
' available here). It keeps each page's sheet name and cell values and, at the end of every
' page, writes the report so far to a plain text file beside the template (<FileName>.txt)
' instead of printing or previewing it.
Imports System.IO

Namespace VBReport
    Public Class XlsReport
        Inherits XlsReportCtrl.XlsReportCtrl
    End Class
End Namespace

Namespace VBReport.XlsReportCtrl
    Public Enum xlCtrlMode
        ppRunMode
    End Enum

    Public Enum xlError
        errNone = 0
    End Enum

    Public Enum xlPageCenter
        CenterBoth
    End Enum

    Public Enum xlViewZoom
        ZmFitPage = -1
    End Enum

    <Flags()> Public Enum xlLineStyle
        LineContinuous = 1
        LineTHIN = 16
        LineColorBlack = 256
    End Enum

    Public Class XlsReportEventArgs
        Inherits EventArgs
    End Class

    Public Class XlsReportCtrl
        Inherits Control

        Public Event [Error](ByVal sender As Object, ByVal e As XlsReportEventArgs)

        Public Property CtrlMode As xlCtrlMode
        Public Property TempPath As String
        Public Property FileName As String
        Public Property ErrorMessage As String = ""
        Public Property ErrorNo As Integer
        Public ReadOnly Property Start As New StartObject(Me)
        Public ReadOnly Property Page As New PageObject(Me)
        Public ReadOnly Property [Option] As New OptionObject
        Public ReadOnly Property Out As New OutObject

        Private ReadOnly _pages As New List(Of String)
        Private _sheet As String
        Private _cells As Dictionary(Of String, CellObject)

        Public Function Cell(ByVal name As String, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0) As CellObject
            Dim key As String = If(x = 0 AndAlso y = 0, name, name & "(" & x & "," & y & ")")
            If Not _cells.ContainsKey(key) Then _cells(key) = New CellObject
            Return _cells(key)
        End Function

        Public Class StartObject
            Private ReadOnly _owner As XlsReportCtrl
            Friend Sub New(owner As XlsReportCtrl)
                _owner = owner
            End Sub
            Public Sub File()
                _owner._pages.Clear()
            End Sub
        End Class

        Public Class PageObject
            Private ReadOnly _owner As XlsReportCtrl
            Public ReadOnly Property Attr As New PageAttr
            Friend Sub New(owner As XlsReportCtrl)
                _owner = owner
            End Sub
            Public Sub Begin(ByVal sheetName As String, ByVal pageName As String)
                _owner._sheet = sheetName
                _owner._cells = New Dictionary(Of String, CellObject)
            End Sub
            Public Sub [End]()
                Dim page As New System.Text.StringBuilder("[" & _owner._sheet & "]" & vbLf)
                For Each kv In _owner._cells
                    If kv.Value.Value IsNot Nothing Then page.Append(kv.Key & "=" & CStr(kv.Value.Value) & vbLf)
                    If kv.Value.Canvas.Drawn Then page.Append(kv.Key & "=(image)" & vbLf)
                Next
                _owner._pages.Add(page.ToString())
                IO.File.WriteAllText(_owner.FileName & ".txt", String.Join(vbLf, _owner._pages))
            End Sub
        End Class

        Public Class PageAttr
            Public Property Center As xlPageCenter
        End Class

        Public Class OptionObject
            Public Property ViewCaption As String
            Public Property ViewZoom As Integer
        End Class

        Public Class OutObject
            Public Sub PreView(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
            End Sub
        End Class

        Public Class CellObject
            Public Property Value As Object
            Public ReadOnly Property Attr As New CellAttr
            Public ReadOnly Property Canvas As New CanvasObject
        End Class

        ''' <summary>
        ''' Border settings are only stored and never appear in the text file, whereas the real
        ''' renderer draws them as cell borders.
        ''' </summary>
        Public Class CellAttr
            Public Property LineTop As Integer
            Public Property LineBottom As Integer
        End Class

        Public Class CanvasObject
            Public Property Drawn As Boolean
            ''' <summary>
            ''' Only records whether an image was passed and ignores x and y, so the text output
            ''' shows "(image)" in place of a picture, whereas the real renderer draws the image
            ''' into the cell.
            ''' </summary>
            Public Sub Draw(ByVal image As Image, ByVal x As Integer, ByVal y As Integer)
                Drawn = image IsNot Nothing
            End Sub
        End Class
    End Class
End Namespace
