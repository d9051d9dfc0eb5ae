''' <summary>Lending and return at the counter (menu button 1, frm_21_Rental).</summary>
Public Class RentalTests

    Private Shared Function OpenCounter(ByVal database As String, ByRef frame As Form, ParamArray settings() As String) As Form
        Program.Configure(database, {"Mode", "0"}.Concat(settings).ToArray())
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, "MenuButton1")
    End Function

    Private Shared Function OpenLoans(ByVal book As Integer) As Integer
        Return CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 貸出中フラグ = 1 AND 登録番号 = " & book))
    End Function

    <Fact>
    Public Sub Experiment()
        Dim frame As Form = Nothing
        Dim counter = OpenCounter("Exp", frame)
        Try
            Find(Of Button)(counter, "btu_Henkyaku").PerformClick()
            Program.Pump()
            Dim box = Find(Of TextBox)(counter, "txt_BooksCode")
            Console.WriteLine("focused=" & box.Focused & " active=" & counter.ActiveControl.Name)
            box.Text = "100001"
            Dim t = Program.Press(counter, Keys.Enter)
            Console.WriteLine("boxes=" & String.Join("|", t))
            Console.WriteLine("Mssage=" & Find(Of Control)(counter, "Mssage").Text & " action=" & Find(Of Control)(counter, "lbl_action").Text & " simei=" & Find(Of Control)(counter, "lbl_Simei").Text & " book=" & Find(Of Control)(counter, "lbl_siryoumei").Text)
            Console.WriteLine("open=" & OpenLoans(100001))
            Console.WriteLine("text=" & box.Text & " active=" & counter.ActiveControl.Name)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LendsABookToAUser()
        Dim frame As Form = Nothing
        Dim counter = OpenCounter("Lend", frame)
        Try
            Assert.Empty(Program.Type(counter, "txt_GuestCode", "1002"))
            Assert.Equal(Program.Scalar("SELECT 利用者氏名 FROM Ｔ＿利用者 WHERE 利用者番号 = 1002"), Find(Of Control)(counter, "txt_Simei").Text)
            Assert.Empty(Program.Type(counter, "txt_BooksCode", "100002"))
            Assert.Equal(1, OpenLoans(100002))
            Assert.Equal(Today.AddDays(14), CDate(Program.Scalar("SELECT 返却予定日 FROM Ｔ＿貸出 WHERE 貸出中フラグ = 1 AND 登録番号 = 100002")))
            Assert.Equal(Find(Of Control)(counter, "txt_Simei").Text, Find(Of Control)(counter, "lbl_Simei").Text)
            Assert.Equal("かりました。", Find(Of Control)(counter, "lbl_action").Text)
        Finally
            frame.Close()
        End Try
    End Sub

End Class
