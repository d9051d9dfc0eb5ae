''' <summary>A pupil's world-trip map (menu button 5, frm_05_Map).</summary>
Public Class MapTests

    ''' <summary>Adds this school year's returned loans of the pupil.</summary>
    Private Shared Sub Lend(ByVal pupil As Integer, ByVal count As Integer)
        ' Each tuple is one loan of book 100002 to the pupil, with flag 0 and today's date as
        ' loan, due and return date in the year-first form the date parser accepts.
        Dim rows = Enumerable.Range(1, count).Select(Function(i) String.Format("(100002, {0}, 0, '{1:yyyy/MM/dd}', '{1:yyyy/MM/dd}', '{1:yyyy/MM/dd}')", pupil, Today))
        ' All tuples go into a single INSERT, so count must be at least 1; with 0 the statement
        ' would end at VALUES.
        Program.Scalar("INSERT INTO Ｔ＿貸出 (登録番号, 生徒番号, 貸出中フラグ, 貸出年月日, 返却予定日, 返却年月日) VALUES " & String.Join(", ", rows))
    End Sub

    Private Shared Function OpenMap(ByVal database As String, ByRef frame As Form) As Form
        Program.Configure(database, "Mode", "0", "Flg_Print", "1")
        ' The frame comes back through ByRef so the caller's Finally can close it, while the map
        ' form is the return value.
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, "MenuButton5")
    End Function

    ''' <summary>A card scan: the number goes into the number box, which must have the focus, and ends with Enter.</summary>
    Private Shared Function Enter(ByVal map As Form, ByVal number As String) As List(Of String)
        Dim box As TextBox = Find(Of TextBox)(map, "txt_No")
        Assert.True(box.Focused, "txt_No does not have the focus")
        box.Text = number
        ' Press returns the texts of the messages shown; an empty list means none appeared.
        Return Program.Press(map, Keys.Enter)
    End Function

    <Fact>
    Public Sub PupilNumberShowsNameCountAndRouteThenPrints()
        Dim frame As Form = Nothing
        Dim map = OpenMap("Map", frame)
        Try
            ' The 11 new loans appear on the map as 12, so the Map database must already hold one
            ' loan for pupil 1002.
            Lend(1002, 11)
            Assert.Empty(Enter(map, "1002"))
            Assert.Equal(Program.Scalar("SELECT 利用者氏名 FROM Ｔ＿利用者 WHERE 利用者番号 = 1002"), Find(Of Control)(map, "lbl_Name").Text)
            Assert.Equal("12", Find(Of Control)(map, "txt_Count").Text)
            Assert.Equal("2", Find(Of Control)(map, "txt_WorkPoint").Text)
            Assert.Equal("1", Find(Of Control)(map, "txt_WorldCount").Text)
            Assert.False(Find(Of PictureBox)(map, "PB_1").Visible)

            Dim report As String = IO.Path.Combine(Program.Folder, "Report", "Jｒ.xls.txt")
            ' The old report is deleted first so the read below sees only what this click writes;
            ' if nothing is written, ReadAllText throws.
            IO.File.Delete(report)
            Find(Of Button)(map, "Button5").PerformClick()
            Dim text As String = IO.File.ReadAllText(report)
            Assert.Contains("[世界旅行2]", text)
            Assert.Contains("**生徒氏名1=" & Find(Of Control)(map, "lbl_NameKana").Text, text)
            Assert.Contains("**冊数=12", text)
            Assert.Contains("**日付=" & main.MC.Str.GetWareki(Today), text)
            ' the box keeps the focus, so the next pupil's card can follow
            Enter(map, "1005")
            Assert.Equal(Program.Scalar("SELECT 利用者氏名 FROM Ｔ＿利用者 WHERE 利用者番号 = 1005"), Find(Of Control)(map, "lbl_Name").Text)

            Find(Of Button)(map, "Btn_Exit").PerformClick()
            ' Pump lets the exit click's close run before the disposal check.
            Program.Pump()
            Assert.True(map.IsDisposed)
        Finally
            ' The frame is closed even when an assertion fails, so the next test starts on a clear
            ' screen.
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FullLapShowsTheLapPictures()
        Dim frame As Form = Nothing
        Dim map = OpenMap("MapLap", frame)
        Try
            ' With the existing loan, 104 new loans make 105 on the map.
            Lend(1005, 104)
            Enter(map, "1005")
            Assert.Equal("105", Find(Of Control)(map, "txt_Count").Text)
            Assert.Equal("2", Find(Of Control)(map, "txt_WorldCount").Text)
            Assert.Equal("1", Find(Of Control)(map, "txt_WorkPoint").Text)
            Assert.True(Find(Of PictureBox)(map, "PB_1").Visible)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UnknownOrWrongNumberGetsTheMessage()
        Dim frame As Form = Nothing
        Dim map = OpenMap("MapUnknown", frame)
        Try
            Assert.Equal({"このりようカードは、りようできません。"}, Enter(map, "999999"))
            Assert.Equal("", Find(Of Control)(map, "lbl_Name").Text)
            ' after a message the user clicks back into the box
            Program.Click(Find(Of Control)(map, "txt_No"), New Drawing.Point(3, 3))
            Assert.Equal({"にゅうりょくされたばんごうが、まちがっています。"}, Enter(map, "12A"))
        Finally
            frame.Close()
        End Try
    End Sub

End Class
