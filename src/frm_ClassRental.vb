' Lets the user pick a class to lend to, and passes that choice to the shared rental form instance
' before closing. On load it reads settings from an XML file next to the executable, sets the two
' connection strings and fills the class list from the distinct department, grade and class values
' in the student table. The find button parses the chosen text back into those three parts and
' stores them on the rental form with Cls set to 1. Key presses build up a barcode string, and on
' Enter a ten-character code switches the rental form between lending and returning.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports Insiders.Windows.Forms

Public Class frm_ClassRental
    '==========================================================================================
    '　処理概要：クラス貸出
    '==========================================================================================
    ''ローカル変数の宣言
    Private Cn As New SqlConnection
    Private SQL As SqlCommand
    Private Cn2 As New SqlConnection
    Private SQL2 As SqlCommand
    Private School_Mode As Integer
    Private Strubg As String
    ''' <summary>
    ''' Settings file read in the Load handler; if it is missing, the mode and flag fields keep
    ''' their default of zero.
    ''' </summary>
    Private School As String = Application.StartupPath & "\SpJrConfig.xml"
    Private LOCAL_MSG(33) As String
    Private Flg_Cancel As Integer
    Private Flg_YmdRep As Integer
    Public OwnerFormName As String
    Private Connection As String
    Private Connection_Kanendo As String

    Private Sub frm_ClassRental_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without this, the form-level KeyPress handler would not see keys typed while a child
        ' control has focus, and the barcode would never build up.
        Me.KeyPreview = True
        If File.Exists(School) Then
            Dim School_xml As XmlTextReader = New XmlTextReader(School)
            Dim Etype As String
            While School_xml.Read
                Etype = School_xml.LocalName
                ' ReadString returns the element's text, which is implicitly converted to Integer
                ' for the numeric fields.
                If Etype = "Mode" Then School_Mode = School_xml.ReadString
                If School_xml.LocalName = "UseMstDir" Then Strubg = School_xml.ReadString
                If School_xml.LocalName = "Flg_Cancel" Then Flg_Cancel = School_xml.ReadString
                If School_xml.LocalName = "Flg_YmdRep" Then Flg_YmdRep = School_xml.ReadString
            End While
            School_xml.Close()
        End If

        Cn.ConnectionString = MC.Str.GetServerConnection()
        Cn2.ConnectionString = MC.Str.GetKanendoConnection()
        ' Copies are kept so CreateComboBox can reassign the connection string before each use.
        Connection = Cn.ConnectionString
        Connection_Kanendo = Cn2.ConnectionString
        Call CreateComboBox()
    End Sub

    Private Sub CreateComboBox()

        Dim SQLstr As String = "SELECT ISNULL(学科,'') AS 学科グループ,"
        SQLstr = SQLstr & "ISNULL(学年,'') AS 学年グループ,"
        SQLstr = SQLstr & " ISNULL(クラス,'') AS クラスグループ "
        SQLstr = SQLstr & " FROM T＿生徒 "
        SQLstr = SQLstr & "GROUP BY ISNULL(学科,''), ISNULL(学年,''), ISNULL(クラス,'') "
        ' Groups whose class is empty or NULL are dropped, so every list entry has a class number.
        SQLstr = SQLstr & "HAVING (ISNULL(クラス,'')<>'')"

        Cn.ConnectionString = Connection
        SQL = Cn.CreateCommand
        SQL.CommandText = SQLstr
        ' The connection is opened only when closed and is closed again once the list is read.
        If Cn.State = ConnectionState.Closed Then
            Cn.ConnectionString = Connection
            SQL.Connection = Cn
            Cn.Open()
        End If

        Dim DR As SqlDataReader
        DR = SQL.ExecuteReader()

        Me.cmb_Class.Items.Clear()

        ' A blank first entry is selected by default, so the find button's empty check fires until
        ' the user picks a class.
        Me.cmb_Class.Items.Add("")
        Do While DR.Read()
            ' Rows with this department value show only grade and class. For example, department
            ' 普通科, grade 2, class 3 gives "普通科 - 2 年 3 組 ", while the no-department value gives "2
            ' 年 3 組 ".
            If CStr(DR("学科グループ")) = "学科指定なし" Then
                Me.cmb_Class.Items.AddRange(New Object() {"" & DR("学年グループ") & " 年 " & DR("クラスグループ") & " 組 "})
            Else
                Me.cmb_Class.Items.AddRange(New Object() {DR("学科グループ") & " - " & DR("学年グループ") & " 年 " & DR("クラスグループ") & " 組 "})
            End If
        Loop
        DR.Close()
        Cn.Close()
        Me.cmb_Class.SelectedIndex = 0

    End Sub

    Private Sub btn_Find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Find.Click
        Dim sClass As String = ""
        Dim sToriGakunen As String = "" '取り纏め学年
        Dim sToriGakka As String = "" '取り纏め学科
        Dim sToriClass As String = "" '取り纏めクラス
        sClass = Me.cmb_Class.Text

        If Len(sClass) = 0 Then         '選択無し
            MsgBox("貸出対象のクラスが選択されていません。", MsgBoxStyle.Critical, Me.Text)
            Me.cmb_Class.Focus()
        Else
            ' Parsing mirrors the text format built in CreateComboBox. For "普通科 - 2 年 3 組 ", the
            ' department is "普通科", leaving "2 年 3 組 ". The grade is then "2", leaving "3 組 ", and
            ' the class is "3". Text without " - " leaves the department empty.
            If InStr(sClass, " - ") > 0 Then
                sToriGakka = Mid(sClass, 1, InStr(sClass, " - ") - 1)
                sClass = Replace(sClass, sToriGakka & " - ", "") '学科をカットする
                If InStr(sClass, " 年 ") > 0 Then
                    sToriGakunen = Mid(sClass, 1, InStr(sClass, " 年 ") - 1)
                    sClass = Replace(sClass, sToriGakunen & " 年 ", "") '学年をカットする
                End If
                If InStr(sClass, " 組") > 0 Then
                    sToriClass = Mid(sClass, 1, InStr(sClass, " 組") - 1)
                    sClass = Replace(sClass, sToriClass & " 組", "") 'クラスをカットする
                End If
            Else
                If InStr(sClass, " 年 ") > 0 Then
                    sToriGakunen = Mid(sClass, 1, InStr(sClass, " 年 ") - 1)
                    sClass = Replace(sClass, sToriGakunen & " 年 ", "") '学年をカットする
                End If
                If InStr(sClass, " 組") > 0 Then
                    sToriClass = Mid(sClass, 1, InStr(sClass, " 組") - 1)
                    sClass = Replace(sClass, sToriClass & " 組", "") 'クラスをカットする
                End If
            End If

            frm_21_Rental.frm_21_RentalInstance.Uketorigakka = sToriGakka
            ' The grade text is converted to Integer here.
            frm_21_Rental.frm_21_RentalInstance.Uketorigakunen = CInt(sToriGakunen)
            frm_21_Rental.frm_21_RentalInstance.UketoriClass = sToriClass
            frm_21_Rental.frm_21_RentalInstance.Cls = 1 'クラス選択で呼んだと認識させる

            ' Focus goes to the guest code box when the group code control is hidden, and
            ' otherwise to the all-codes box.
            If Not frm_21_Rental.frm_21_RentalInstance.Group_Code.Visible Then
                frm_21_Rental.frm_21_RentalInstance.txt_GuestCode.Focus()
            Else
                frm_21_Rental.frm_21_RentalInstance.txt_AllCode.Focus()
            End If
            frm_21_Rental.frm_21_RentalInstance.UBackColor = System.Drawing.Color.Honeydew
            Me.Close()
        End If
    End Sub

    Private Sub btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Exit.Click
        frm_21_Rental.frm_21_RentalInstance.UBackColor = System.Drawing.Color.AliceBlue
        Me.Close()
    End Sub

    Private Sub frm_ClassRental_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        If e.KeyChar = ControlChars.Cr Then
            ' Only a ten-character buffer is matched against the two mode codes. An unmatched
            ' ten-character code just clears the buffer, and any other length moves focus to the
            ' next control.
            If Me.txt_BarCode.Text.Length = 10 Then
                Select Case Me.txt_BarCode.Text
                    Case "F000000001"
                        frm_21_Rental.frm_21_RentalInstance.Cls = 1 'クラス貸出
                        frm_21_Rental.frm_21_RentalInstance.lbl_Proc.Text = "貸出中"
                        Me.Close()
                    Case "F000000002"
                        frm_21_Rental.frm_21_RentalInstance.Cls = 0 'クラス返却
                        frm_21_Rental.frm_21_RentalInstance.lbl_Proc.Text = "返却中"
                        Me.Close()
                End Select
                e.Handled = True
            Else
                Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                e.Handled = True
            End If
            ' The buffer is cleared after every Enter, so each scan starts fresh.
            Me.txt_BarCode.Text = ""
        Else
            ' Every non-Enter character is appended, whichever control has focus.
            Me.txt_BarCode.Text = Me.txt_BarCode.Text & e.KeyChar
        End If

    End Sub
End Class
