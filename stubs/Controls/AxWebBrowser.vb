' Stand-in for the ActiveX web browser AxSHDocVw.AxWebBrowser (ActiveX does not exist here):
' a read-only text box that shows the text of the page it is asked to navigate to.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions

Namespace AxSHDocVw
    Public Class AxWebBrowser
        Inherits TextBox
        Implements ISupportInitialize

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = ScrollBars.Both
        End Sub

        Public Property OcxState As AxHost.State

        Public Sub Navigate(ByVal URL As String)
            Dim html As String = File.ReadAllText(URL, System.Text.Encoding.GetEncoding(932))
            html = Regex.Replace(html, "<(br|/tr|/p|/h\d)[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
            html = Regex.Replace(Regex.Replace(html, "<(style|script)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase), "<[^>]*>", " ")
            Text = Net.WebUtility.HtmlDecode(html)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
