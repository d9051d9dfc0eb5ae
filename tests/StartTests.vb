''' <summary>The start: the MDI frame opens the main menu with the school's data.</summary>
Public Class StartTests

    <Fact>
    Public Sub MenuShowsSchoolNameAndNoticeFromTheDatabase()
        Program.Configure("Start", "Mode", "0", "Flg_Jisseki", "0")
        Dim frame = Program.Start()
        Try
            ' Single throws unless the frame holds exactly one MDI child, so this also checks that
            ' only the menu opened.
            Dim menu As Form = frame.MdiChildren.Single()
            Assert.Equal(Program.Scalar("SELECT 学校名 FROM Ｔ＿基本情報"), Find(Of Control)(menu, "lbl_00").Text)
            ' Contains rather than Equal, because the label may hold more text around the notice
            ' with ID 2.
            Assert.Contains(CStr(Program.Scalar("SELECT メッセージ FROM Ｔ＿メッセージ WHERE ID=2")), Find(Of Control)(menu, "lbl_23").Text)
            Assert.Equal(CStr(Now.Day), Find(Of Control)(menu, "lbl_04").Text)
            Assert.True(Find(Of Button)(menu, "MenuButton1").Enabled)
            Assert.False(Find(Of Button)(menu, "MenuButton3").Enabled)
        Finally
            ' Closing in Finally runs even after a failed assertion.
            frame.Close()
        End Try
    End Sub

End Class
