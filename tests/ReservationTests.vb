Imports System.Data

''' <summary>
''' The reservation window (frm_Etc_Yoyaku), opened modally from the 予約 cell of a hit on the book
''' search (menu button 2, frm_14_Search in Mode 1).
''' </summary>
Public Class ReservationTests

    ''' <summary>
    ''' Searches the title, opens the reservation window from the hit's 予約 cell and runs the handler on
    ''' the window while it shows.
    ''' </summary>
    Private Shared Sub Reserve(ByVal database As String, ByVal title As String, ByVal handler As Action(Of Form))
        ' Mode 1 opens the search as frm_14_Search, and ColumnOf below needs a 予約 column in its
        ' grid.
        Program.Configure(database, "Mode", "1", "Flg_Yoyaku", "1")
        Dim frame = Program.Start()
        Try
            Dim search = Program.OpenFromMenu(frame, "MenuButton2")
            Find(Of ComboBox)(search, "cob_item1").SelectedItem = "書名"
            Program.Type(search, "txt_start1", title)
            ' An empty list means the search raised no message box, so the title must be found.
            Assert.Empty(Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick()))
            Dim grid = Find(Of DataGrid)(search, "Grid_Search")
            ' FindIndex gives -1 when no column style maps to that name.
            Dim column As Integer = ColumnOf(grid, "予約")
            ' Moving the current cell onto row 0 of the 予約 column opens the window for the first
            ' hit, so the title must make the wanted book the first row; NotNull fails when the
            ' window never showed.
            Assert.NotNull(Program.WhenShown(Of main.frm_Etc_Yoyaku)(Sub() grid.CurrentCell = New DataGridCell(0, column), Sub(f) handler(f)))
        Finally
            ' Runs even when an assertion fails, so each test starts from a closed frame.
            frame.Close()
        End Try
    End Sub

    Private Shared Function ColumnOf(ByVal grid As DataGrid, ByVal mapping As String) As Integer
        ' Only the first table style is read; the index is the column's position among its styles,
        ' which is what DataGridCell takes as its column.
        Return grid.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle)().ToList().FindIndex(Function(s) s.MappingName = mapping)
    End Function

    ''' <summary>Types into the box and presses Enter there.</summary>
    Private Shared Function Enter(ByVal window As Form, ByVal box As String, ByVal text As String) As List(Of String)
        Dim control = Find(Of TextBox)(window, box)
        ' The box takes the focus before Enter is pressed on the window, so the key lands in this
        ' box; the returned texts are those of any message boxes shown.
        control.Focus()
        control.Text = text
        Return Program.Press(window, Keys.Enter)
    End Function

    ''' <summary>The reservations listed, as "date user name".</summary>
    Private Shared Function Listed(ByVal window As Form) As List(Of String)
        Dim grid = Find(Of DataGrid)(window, "Grid_Yoyaku")
        ' Rows come through the window's CurrencyManager, so they are in the order the grid shows
        ' them; a null name formats as empty, which leaves "1002 " with its trailing space.
        Return CType(window.BindingContext(grid.DataSource, grid.DataMember), CurrencyManager).List.Cast(Of DataRowView)().
            Select(Function(r) String.Format("{0:yyyy/MM/dd} {1} {2}", r("予約日"), r("利用者番号"), r("利用者氏名"))).ToList()
    End Function

    Private Shared Function Count(ByVal table As String, ByVal book As Integer, ByVal user As Integer) As Integer
        ' The table name and both numbers go straight into the SQL text.
        Return CInt(Program.Scalar(String.Format("SELECT COUNT(*) FROM {0} WHERE ID = {1} AND 生徒番号 = {2}", table, book, user)))
    End Function

    <Fact>
    Public Sub WindowListsTheBooksReservationsAndTheHoldDeadlineThenBackCloses()
        Reserve("Yoyaku", "手袋を買いに",
            Sub(window)
                Assert.Equal("手袋を買いに", Find(Of Control)(window, "txt_BookName").Text)
                Assert.Equal("新美南吉", Find(Of Control)(window, "txt_Author").Text)
                ' The book starts with one reservation, by 1002.
                Assert.Equal({"2026/12/05 1002 鈴木陽葵"}, Listed(window))
                ' 予約保管期限 7 days, today being the first.
                Assert.Equal(Today.AddDays(6).ToString("yyyy/MM/dd"), Find(Of Control)(window, "txt_Kigen").Text)

                Find(Of Button)(window, "but_Close").PerformClick()
                ' Lets the click's close run before visibility is checked.
                Program.Pump()
                Assert.False(window.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub UserNumberAddsTheReservationUpToTheLimitAndListsIt()
        Reserve("YoyakuAdd", "ごんぎつね",
            Sub(window)
                ' 1001 holds two of the three reservations allowed (予約可能冊数 3).
                Program.Scalar("INSERT INTO Ｔ＿予約 (予約日, ID, 生徒番号) VALUES ('2026/12/01', 1, 1001), ('2026/12/02', 2, 1001)")
                ' With two held and three allowed, 1001 may make a third, here on book ID 3.
                Assert.Empty(Enter(window, "txt_Code", "1001"))
                Assert.Equal(1, Count("Ｔ＿予約", 3, 1001))
                ' The window writes a rank row alongside the reservation.
                Assert.Equal(1, Count("Ｔ＿予約ランク", 3, 1001))
                Assert.Equal({Today.ToString("yyyy/MM/dd") & " 1001 佐藤陽翔"}, Listed(window))
                ' Both boxes are emptied once the reservation is made.
                Assert.Equal("", Find(Of TextBox)(window, "txt_Code").Text)
                Assert.Equal("", Find(Of TextBox)(window, "txt_Name").Text)
                ' the next number lists that user's reservations, also with no name or sex recorded
                Program.Scalar("UPDATE Ｔ＿利用者 SET 利用者氏名 = NULL, 性別 = NULL WHERE 利用者番号 = 1002")
                Assert.Empty(Enter(window, "txt_Code", "1002"))
                ' 2026/12/05 1002 is shown with nothing after the number, since the name is now
                ' null.
                Assert.Equal({"2026/12/05 1002 "}, Listed(window))
            End Sub)
    End Sub

    <Fact>
    Public Sub UnknownUserLettersTheLimitAndASecondReservationOfTheBookAreRefused()
        Reserve("YoyakuRefused", "手袋を買いに",
            Sub(window)
                Assert.Equal({"該当する利用者が存在しません。"}, Enter(window, "txt_Code", "9999"))
                ' Enter and plain typing, on the next line, both reject letters in the number.
                Assert.Equal({"入力形式が違います"}, Enter(window, "txt_Code", "12A"))
                Assert.Equal({"入力形式が違います"}, Program.Type(window, "txt_Code", "12A"))
                Program.Scalar("INSERT INTO Ｔ＿予約 (予約日, ID, 生徒番号) VALUES ('2026/12/01', 1, 1001), ('2026/12/02', 2, 1001), ('2026/12/03', 3, 1001)")
                ' The three rows just inserted meet the limit of 3, so a fourth is refused.
                Assert.Equal({"予約されている可能冊数を超過しています"}, Enter(window, "txt_Code", "1001"))
                ' 1002 already holds this book (ID 4) from the fixture.
                Assert.Equal({"この本はすでに予約されています。"}, Enter(window, "txt_Code", "1002"))
                Assert.Equal(0, Count("Ｔ＿予約", 4, 1001))
                Assert.Equal(1, Count("Ｔ＿予約", 4, 1002))
                ' The table keeps its single row, so none of the refusals wrote a rank row.
                Assert.Equal(1, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿予約ランク")))
            End Sub)
    End Sub

    <Fact>
    Public Sub NameSearchListsTheMatchingUsersAndReservesForTheChosenOne()
        Reserve("YoyakuName", "ごんぎつね",
            Sub(window)
                Assert.Equal({"該当する利用者が存在しません。"}, Enter(window, "txt_Name", "いない"))
                ' た is in the readings of 高橋蒼太 (1003) and 田中結衣 (1004).
                Assert.Empty(Enter(window, "txt_Name", "た"))
                ' A partial name that matches shows a panel of users to choose from.
                Assert.True(Find(Of Panel)(window, "Panel_User").Visible)
                Dim users = Find(Of ListView)(window, "LV_User")
                ' The fourth column of each item holds the user number.
                Assert.Equal({"1003", "1004"}, users.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text))
                ' The first item may come selected, so it is cleared before the second is chosen.
                users.Items(0).Selected = False
                users.Items(1).Selected = True
                ' Enter reserves for the selected user, here 1004.
                Assert.Empty(Program.Press(window, Keys.Enter))
                Assert.Equal(1, Count("Ｔ＿予約", 3, 1004))
                Assert.Equal({Today.ToString("yyyy/MM/dd") & " 1004 田中結衣"}, Listed(window))
                Assert.False(Find(Of Panel)(window, "Panel_User").Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub CancelColumnDeletesTheReservationOnceConfirmed()
        Reserve("YoyakuCancel", "ごんぎつね",
            Sub(window)
                ' Makes the row that the cancel column acts on; its messages are not checked.
                Enter(window, "txt_Code", "1001")
                Dim grid = Find(Of DataGrid)(window, "Grid_Yoyaku")
                Dim cancel As Integer = ColumnOf(grid, "取消")
                ' Answering No leaves the reservation in place.
                Assert.Equal({"取り消してよろしいですか？"}, Program.Answering(Sub() grid.CurrentCell = New DataGridCell(0, cancel), DialogResult.No))
                Assert.Equal(1, Count("Ｔ＿予約", 3, 1001))

                ' Moving off the cancel cell makes the next assignment a change of cell again.
                grid.CurrentCell = New DataGridCell(0, 0)
                ' Answering Yes deletes the reservation and empties the list.
                Assert.Equal({"取り消してよろしいですか？"}, Program.Answering(Sub() grid.CurrentCell = New DataGridCell(0, cancel), DialogResult.Yes))
                Assert.Empty(Listed(window))
                Assert.Equal(0, Count("Ｔ＿予約", 3, 1001))
                ' The rank row the window wrote with the reservation goes with it.
                Assert.Equal(0, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿予約ランク WHERE ID = 3")))
            End Sub)
    End Sub

End Class
