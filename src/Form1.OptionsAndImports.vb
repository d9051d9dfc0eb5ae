Option Strict Off
Option Explicit On
Imports System
Imports System.Net.Sockets
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports MaskedBox
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.ControlChars
Partial Public Class Form1
	Inherits System.Windows.Forms.Form
End Class
