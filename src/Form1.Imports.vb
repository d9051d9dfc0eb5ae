Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports System.Drawing.Printing
Imports Insiders.Windows.Forms
Imports System.Environment


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

End Class
