Imports System.Data.SqlClient

''' <summary>
''' 利用者検索. A name (氏名 or ふりがな, part of it is enough) typed in txt_Name and Enter list the
''' matching users; clicking one, or Enter on it, hands its number to the form that opened this one
''' (OwnerFormName) through that form's txt_UserCodeText, and closes.
''' </summary>
Public Class frm_Etc_UserSearch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The opener sets this to "frm_Etc_Yoyaku" or "frm_21_Rental" before a choice is made; any
    ''' other value, Nothing included, means UserChoice hands the number to no form.
    ''' </summary>
    Public OwnerFormName As String

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    Private Sub txt_Name_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txt_Name.KeyDown
        ' Only Enter with non-blank text runs a search; SuppressKeyPress then keeps the Enter from
        ' reaching the text box.
        If e.KeyCode <> Keys.Enter Or txt_Name.Text.Trim = "" Then Exit Sub
        e.SuppressKeyPress = True

        Dim oConn As New SqlConnection()
        Dim oCommand As New SqlCommand()
        Dim oDataReader As SqlDataReader = Nothing
        ' ISNULL turns a missing name into '' so the CStr calls below never see DBNull for those
        ' two columns.
        Dim oSQL As String = "SELECT 利用者番号, ISNULL(利用者氏名,'') AS 利用者氏名, ISNULL(利用者,'') AS 利用者 "
        oSQL &= "FROM Ｔ＿利用者 "
        oSQL &= "WHERE 利用者氏名 LIKE @NAME OR ふりがな LIKE @NAME "
        oSQL &= "ORDER BY 利用者番号"

        ' Clearing first means a failed or empty search leaves no earlier results behind.
        LV_User.Items.Clear()
        Try
            oConn.ConnectionString = MC.Str.GetServerConnection()
            oCommand.Connection = oConn
            oCommand.CommandText = oSQL
            ' The typed text is wrapped in wildcards, so "山田" becomes "%山田%" and matches anywhere
            ' in either 利用者氏名 or ふりがな.
            oCommand.Parameters.AddWithValue("@NAME", "%" & txt_Name.Text.Trim & "%")
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            Do While oDataReader.Read()
                Dim Item As New ListViewItem(CStr(oDataReader("利用者番号")))
                Item.SubItems.Add(CStr(oDataReader("利用者氏名")))
                Item.SubItems.Add(CStr(oDataReader("利用者")))
                LV_User.Items.Add(Item)
            Loop
        Catch ex As Exception
            ' After this message the list may be empty, in which case the not-found message below
            ' follows it.
            MsgBox(ex.Message)
        Finally
            ' The reader is closed before its connection, and it stays Nothing when opening or
            ' executing fails.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            oConn.Close()
        End Try

        If LV_User.Items.Count = 0 Then
            MessageBox.Show("該当する利用者が存在しません。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Selecting the first row and focusing the list lets a second Enter pick it at once.
        LV_User.Items(0).Selected = True
        LV_User.Focus()
    End Sub

    Private Sub LV_User_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV_User.Click
        Call UserChoice()
    End Sub

    Private Sub LV_User_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LV_User.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Call UserChoice()
        End If
    End Sub

    '選んだ利用者の番号を呼び出し元の利用者番号へ渡して閉じる
    Private Sub UserChoice()
        If LV_User.SelectedItems.Count = 0 Then Exit Sub
        ' Text is the first column, the 利用者番号, and it is read before the form closes.
        Dim UserNo As String = LV_User.SelectedItems(0).Text
        Me.Close()
        Select Case OwnerFormName
            Case "frm_Etc_Yoyaku"
                frm_Etc_Yoyaku.frm_Etc_Yoyaku_Instance.txt_UserCodeText = UserNo
            Case "frm_21_Rental"
                frm_21_Rental.frm_21_RentalInstance.txt_UserCodeText = UserNo
        End Select
    End Sub

    Private Sub but_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Close.Click
        Me.Close()
    End Sub

End Class
