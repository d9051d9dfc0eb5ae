''' <summary>Lending and return at the counter (menu button 1, frm_21_Rental, and its class picker frm_ClassRental).</summary>
Public Class RentalTests

    Private Shared Function OpenCounter(ByVal database As String, ByRef frame As Form, ByVal setup() As String, ParamArray settings() As String) As Form
        ' Mode 0 always comes first, so any settings the caller passes follow it as name/value
        ' pairs. Configure starts the server and points the connection at this test's database.
        ' The setup SQL therefore runs against that database before Start, and the program sees
        ' the changed rows from its first read.
        Program.Configure(database, {"Mode", "0"}.Concat(settings).ToArray())
        For Each sql As String In setup
            Program.Scalar(sql)
        Next
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, "MenuButton1")
    End Function

    ''' <summary>Closes the program, runs the SQL (the settings are read at start) and opens the counter again.</summary>
    Private Shared Function Reopen(ByRef frame As Form, ByVal sql As String) As Form
        ' Pumping after the close lets it finish before the SQL runs. The settings are read again
        ' by the new frame from Start.
        frame.Close()
        Program.Pump()
        Program.Scalar(sql)
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, "MenuButton1")
    End Function

    ''' <summary>
    ''' A scan as the barcode reader does it: the number is typed into the box that has the focus,
    ''' replacing what it holds, and ends with Enter. Returns the texts of the message boxes shown.
    ''' </summary>
    Private Shared Function Scan(ByVal counter As Form, ByVal box As String, ByVal number As String) As List(Of String)
        Dim control As TextBox = Find(Of TextBox)(counter, box)
        ' The keys go to whatever control has the focus, not to the named box. The assertion makes
        ' sure the scan really lands where the test expects it.
        Assert.True(control.Focused, box & " does not have the focus")
        ' Selecting the whole text lets the first typed character replace what the box held, as a
        ' reader's scan does.
        control.SelectAll()
        For Each c As Char In number
            ' For '0' to '9' and 'A' to 'Z', AscW equals Keys.D0 to Keys.D9 and Keys.A to Keys.Z,
            ' so each character becomes its key. SendKey then also sends the character for these
            ' keys. Card numbers such as F000000010 therefore work only in upper case.
            Program.Press(counter, CType(AscW(c), Keys))
        Next
        ' Only the texts of message boxes shown on the closing Enter are returned; boxes raised by
        ' the digit presses are answered but dropped.
        Return Program.Press(counter, Keys.Enter)
    End Function

    Private Shared Function Text(ByVal counter As Form, ByVal name As String) As String
        Return Find(Of Control)(counter, name).Text
    End Function

    Private Shared Function HistoryRows(ByVal counter As Form) As DataRow()
        ' This reads the DataTable behind the grid directly, so it returns all of the table's rows
        ' in table order.
        Return CType(Find(Of DataGrid)(counter, "dgHistory").DataSource, DataTable).Rows.Cast(Of DataRow).ToArray()
    End Function

    ''' <summary>The user's name as the screen shows it in Mode 0: the reading in hiragana.</summary>
    Private Shared Function Reading(ByVal user As Integer) As String
        Return CStr(Program.Scalar("SELECT ふりがな FROM Ｔ＿利用者 WHERE 利用者番号 = " & user))
    End Function

    Private Shared Function OpenLoans(ByVal book As Integer) As Integer
        ' Only rows with 貸出中フラグ 1 count, so a returned or cancelled loan leaves zero.
        Return CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 貸出中フラグ = 1 AND 登録番号 = " & book))
    End Function

    ''' <summary>A column of the open loan of the book (Nothing when it is not on loan).</summary>
    Private Shared Function Loan(ByVal book As Integer, Optional ByVal column As String = "生徒番号") As Object
        ' The column is read from the row with 貸出中フラグ 1, so a returned loan leaves Nothing. User
        ' numbers come back as Long, which is why the tests compare them with Long literals: a
        ' boxed Integer would not equal a boxed Long.
        Return Program.Scalar("SELECT " & column & " FROM Ｔ＿貸出 WHERE 貸出中フラグ = 1 AND 登録番号 = " & book)
    End Function

    <Fact>
    Public Sub LendsABookToAUser()
        Dim frame As Form = Nothing
        Dim counter = OpenCounter("Lend", frame, {})
        Try
            Assert.Empty(Scan(counter, "txt_GuestCode", "1001"))
            Assert.Equal(Reading(1001), Text(counter, "txt_Simei"))
            Assert.Equal({"100001"}, HistoryRows(counter).Select(Function(r) CStr(r("登録番号"))))
            ' The counters are loans, unreturned and overdue: 1001 has two loans in the sample
            ' data, one still out and none overdue.
            Assert.Equal({"2", "1", "0"}, {Text(counter, "txt_KojinKasidasi"), Text(counter, "txt_KojinMihenkyaku"), Text(counter, "txt_KojinEntai")})

            ' Once the user card is read, the focus is in the book box, so the next scan lends to
            ' 1001.
            Assert.Empty(Scan(counter, "txt_BooksCode", "100002"))
            Assert.Equal(1001L, Loan(100002))
            Assert.Equal(Today, CDate(Loan(100002, "貸出年月日")))
            ' With the sample settings the due date is fourteen days after lending.
            Assert.Equal(Today.AddDays(14), CDate(Loan(100002, "返却予定日")))
            Assert.Equal({Reading(1001), "銀河鉄道の夜", "かりました。"}, {Text(counter, "lbl_Simei"), Text(counter, "lbl_siryoumei"), Text(counter, "lbl_action")})
            ' The new loan is listed first in the history, ahead of the earlier one.
            Assert.Equal({"100002", "100001"}, HistoryRows(counter).Select(Function(r) CStr(r("登録番号"))))
            Assert.Equal("1", Text(counter, "txt_Rental"))
            ' one book a card: the next scan is a user card again
            Assert.Equal("", Text(counter, "txt_GuestCode"))
            ' After a lend the counter is ready for the next user card: the user box is empty and
            ' has the focus.
            Assert.True(Find(Of Control)(counter, "txt_GuestCode").Focused)

            ' With no terms set up a book is lent all the same; an empty message row is left out.
            Program.Scalar("INSERT INTO Ｔ＿メッセージ (ID, 生徒番号, メッセージ) VALUES (1, 1002, NULL), (1, 1002, N'X')")
            ' Both message rows for 1002 are inserted before the reopen, so the new counter reads
            ' them; all the term start and end columns are set to NULL.
            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET 集計スタート１ = NULL, 集計エンド１ = NULL, 集計スタート２ = NULL, 集計エンド２ = NULL, 集計スタート３ = NULL, 集計エンド３ = NULL, 集計スタート４ = NULL, 集計エンド４ = NULL")
            Scan(counter, "txt_GuestCode", "1002")
            ' Only the non-empty message is shown; the row with a NULL message is left out.
            Assert.Equal("X", Text(counter, "Mssage"))
            Scan(counter, "txt_BooksCode", "100003")
            Assert.Equal(1002L, Loan(100003))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReturnsBooksWithOverdueAndReservationNotices()
        Dim frame As Form = Nothing
        ' Setting the due date three days back makes the return three days late, so the notice
        ' reads +3日 (today minus due date).
        Dim due As Date = Today.AddDays(-3)
        Dim counter = OpenCounter("Return", frame, {"UPDATE Ｔ＿貸出 SET 返却予定日 = '" & due.ToString("yyyy/MM/dd") & "' WHERE 登録番号 = 100001 AND 貸出中フラグ = 1"})
        Try
            ' This button switches the counter to return mode; the pump lets its handlers finish
            ' before the label is read.
            Find(Of Button)(counter, "btu_Henkyaku").PerformClick()
            Program.Pump()
            Assert.Equal("本をかえす", Text(counter, "lbl_Proc"))

            ' In return mode the focus is already in the book box, which Scan asserts.
            Assert.Empty(Scan(counter, "txt_BooksCode", "100001"))
            Assert.Equal(0, OpenLoans(100001))
            ' A return keeps the loan row: the flag is cleared and the return date is set to
            ' today.
            Assert.Equal(Today, CDate(Program.Scalar("SELECT 返却年月日 FROM Ｔ＿貸出 WHERE 登録番号 = 100001 AND 生徒番号 = 1001")))
            Assert.Equal({Reading(1001), "銀河鉄道の夜", "かえしました。"}, {Text(counter, "lbl_Simei"), Text(counter, "lbl_siryoumei"), Text(counter, "lbl_action")})
            Assert.Equal("へんきゃく日オーバー " & due.ToString("yyyy/MM/dd") & " +3日", Text(counter, "Mssage"))
            ' The return counter now counts this one return.
            Assert.Equal("1", Text(counter, "txt_Return"))

            ' title 4 is reserved by 1002
            Assert.Empty(Scan(counter, "txt_BooksCode", "100006"))
            Assert.Equal(0, OpenLoans(100006))
            ' Returning the only copy of a reserved title shows the reservation date and the
            ' reserver's name instead of an overdue notice.
            Assert.Equal("予約資料が返却されました。 予約日 2026/12/05 予約者 鈴木陽葵", Text(counter, "Mssage"))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CancelsTheLastLendAndTheLastReturn()
        Dim frame As Form = Nothing
        ' Flg_Cancel 1 turns on cancelling with F4.
        Dim counter = OpenCounter("Cancel", frame, {}, "Flg_Cancel", "1")
        Try
            Scan(counter, "txt_GuestCode", "1001")
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(1, OpenLoans(100002))
            ' F4 right after a lend deletes the loan row outright, not just its flag, and takes
            ' the lend counter back to zero.
            Program.Press(counter, Keys.F4)
            Assert.Equal(0, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 登録番号 = 100002")))
            Assert.Equal(Reading(1001) & "さんのかしだしをとりけしました。", Text(counter, "Mssage"))
            Assert.Equal("0", Text(counter, "txt_Rental"))

            ' F2 switches to return mode, which puts the focus in the book box for the next scan.
            Program.Press(counter, Keys.F2)
            Scan(counter, "txt_BooksCode", "100001")
            Assert.Equal(0, OpenLoans(100001))
            ' F4 after a return undoes it: the loan is out to 1001 again and its return date is
            ' NULL.
            Program.Press(counter, Keys.F4)
            Assert.Equal(1001L, Loan(100001))
            Assert.True(IsDBNull(Program.Scalar("SELECT 返却年月日 FROM Ｔ＿貸出 WHERE 登録番号 = 100001 AND 生徒番号 = 1001")))
            Assert.Equal(Reading(1001) & "さんのかえすをとりけしました。", Text(counter, "Mssage"))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ChangesTheDueDateAndTheLendingDate()
        Dim frame As Form = Nothing
        ' Flg_YmdRep 1 lets F5 show the due-date picker.
        Dim counter = OpenCounter("Dates", frame, {}, "Flg_YmdRep", "1")
        Try
            Scan(counter, "txt_GuestCode", "1001")
            Program.Press(counter, Keys.F5)
            Dim dueDate = Find(Of DateTimePicker)(counter, "dtp_HenkouYotei")
            Assert.True(dueDate.Visible)
            ' The picker's value is set directly and then pumped; the next lend takes it as its
            ' due date instead of fourteen days.
            dueDate.Value = Today.AddDays(30)
            Program.Pump()
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(Today.AddDays(30), CDate(Loan(100002, "返却予定日")))

            ' Button1 is clicked with real mouse-down and mouse-up messages at a point inside it,
            ' so its mouse handlers run as well as Click.
            Program.Click(Find(Of Control)(counter, "Button1"), New Drawing.Point(5, 5))
            Dim lendingDate = Find(Of DateTimePicker)(counter, "dtp_Now")
            Assert.True(lendingDate.Visible)
            lendingDate.Value = Today.AddDays(-1)
            Program.Pump()
            Scan(counter, "txt_GuestCode", "1002")
            Scan(counter, "txt_BooksCode", "100003")
            ' With the lending date moved to yesterday, the due date is lending plus fourteen
            ' days, that is today plus thirteen. The due date picked earlier does not carry over
            ' to this loan.
            Assert.Equal(Today.AddDays(-1), CDate(Loan(100003, "貸出年月日")))
            Assert.Equal(Today.AddDays(13), CDate(Loan(100003, "返却予定日")))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ExtendsAndCancelsALoanFromTheHistory()
        Dim frame As Form = Nothing
        ' 貸出期間延長チェック 1 enables the extend column of the history grid; Flg_Cancel 1 enables the
        ' cancel column.
        Dim counter = OpenCounter("History", frame, {"UPDATE Ｔ＿基本情報 SET 貸出期間延長チェック = 1"}, "Flg_Cancel", "1")
        Try
            Scan(counter, "txt_GuestCode", "1001")
            Dim grid = Find(Of DataGrid)(counter, "dgHistory")
            ' shown columns: 登録番号 書名 請求番号 貸出日 返却予定日 状況 返却日 延長 取消
            Dim extend = grid.GetCellBounds(0, 7)
            ' The click lands five pixels inside the extend cell of the first row, in the grid's
            ' client coordinates.
            Program.Click(grid, New Drawing.Point(extend.X + 5, extend.Y + 5))
            ' An extension adds seven days to the loan's current due date, not to today. The
            ' database and the history row must both show the new date.
            Dim extended As Date = New Date(2026, 12, 24).AddDays(7)
            Assert.Equal(extended, CDate(Loan(100001, "返却予定日")))
            Assert.Equal(extended, CDate(HistoryRows(counter).Single()("返却予定日")))

            Dim cancel = grid.GetCellBounds(0, 8)
            ' Clicking the cancel cell deletes the loan row, so both the table and the history are
            ' left empty.
            Program.Click(grid, New Drawing.Point(cancel.X + 5, cancel.Y + 5))
            Assert.Equal(0, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 登録番号 = 100001 AND 生徒番号 = 1001")))
            Assert.Empty(HistoryRows(counter))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LendsToAClass()
        Dim frame As Form = Nothing
        ' クラス貸出期間 21 gives class loans a 21-day period instead of fourteen days.
        Dim counter = OpenCounter("Class", frame, {"UPDATE Ｔ＿基本情報 SET クラス貸出期間 = 21"})
        Try
            ' F6 is pressed on the fresh screen, with the focus in the user box
            Assert.True(Find(Of Control)(counter, "txt_GuestCode").Focused)
            ' F6 opens frm_ClassRental modally. The handler runs from inside the dialog's own
            ' message loop, picks the class whose text starts with "3 年 1 組" and presses btn_Find.
            ' If no item matches, FindIndex gives -1 and no class is selected.
            Program.WhenShown(Of main.frm_ClassRental)(
                Sub() Program.Press(counter, Keys.F6),
                Sub(dialog)
                    Dim classes = Find(Of ComboBox)(dialog, "cmb_Class")
                    classes.SelectedIndex = classes.Items.Cast(Of Object).ToList().FindIndex(Function(item) CStr(item).StartsWith("3 年 1 組"))
                    Find(Of Button)(dialog, "btn_Find").PerformClick()
                End Sub)
            ' After the dialog closes, the user box holds 0 and the name box holds the class-loan
            ' marker.
            Assert.Equal({"0", "*クラス貸出*"}, {Text(counter, "txt_GuestCode"), Text(counter, "txt_Simei")})

            ' the class's books are scanned next, into the book box
            Scan(counter, "txt_BooksCode", "100002")
            ' A class loan is stored under user 0 with the grade and class, here 3 and 1. Its due
            ' date uses the 21-day class period.
            Assert.Equal(0L, Loan(100002))
            Assert.Equal({"3", "1"}, {CStr(Loan(100002, "学年")), CStr(Loan(100002, "クラス"))})
            Assert.Equal(Today.AddDays(21), CDate(Loan(100002, "返却予定日")))
            Assert.Equal({"*クラス貸出*", "かりました。"}, {Text(counter, "lbl_Simei"), Text(counter, "lbl_action")})
            Scan(counter, "txt_BooksCode", "100003")
            Assert.Equal({"0", "3", "1"}, {CStr(Loan(100003)), CStr(Loan(100003, "学年")), CStr(Loan(100003, "クラス"))})
            ' The close card after a class loan takes the user back to the menu.
            Scan(counter, "txt_BooksCode", "F000000010")
            ' The close card after class loans closes the counter itself, so the form is disposed.
            Assert.True(counter.IsDisposed)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClearsClosesAndTakesFunctionCards()
        Dim frame As Form = Nothing
        Dim counter = OpenCounter("Cards", frame, {})
        Try
            Scan(counter, "txt_GuestCode", "1001")
            ' F7 clears the user box, the name and the history.
            Program.Press(counter, Keys.F7)
            Assert.Equal({"", ""}, {Text(counter, "txt_GuestCode"), Text(counter, "txt_Simei")})
            Assert.Empty(HistoryRows(counter))

            ' The F000000002 card switches to return mode and disables the user box.
            Scan(counter, "txt_GuestCode", "F000000002")
            Assert.Equal("本をかえす", Text(counter, "lbl_Proc"))
            Assert.False(Find(Of Control)(counter, "txt_GuestCode").Enabled)
            ' The F000000001 card switches back to lending and puts the focus in the user box.
            Scan(counter, "txt_BooksCode", "F000000001")
            Assert.Equal("本をかりる", Text(counter, "lbl_Proc"))
            Assert.True(Find(Of Control)(counter, "txt_GuestCode").Focused)

            ' F10 closes the counter; the pump lets the close finish before the assertion.
            Program.Press(counter, Keys.F10)
            Program.Pump()
            Assert.True(counter.IsDisposed)

            ' The close card does what F10 does, from the user box and from the book box.
            counter = Program.OpenFromMenu(frame, "MenuButton1")
            Scan(counter, "txt_GuestCode", "F000000010")
            Assert.True(counter.IsDisposed)
            counter = Program.OpenFromMenu(frame, "MenuButton1")
            Scan(counter, "txt_GuestCode", "1001")
            Scan(counter, "txt_BooksCode", "F000000010")
            Assert.True(counter.IsDisposed)
            ' After the counter closes, the main menu form is shown again.
            Assert.True(frame.MdiChildren.OfType(Of main.frm_01_Main)().Single().Visible)
            ' In return mode the user box is no tab stop, so the book box runs the card itself.
            counter = Program.OpenFromMenu(frame, "MenuButton1")
            ' F2 switches to return mode, so the close card is read from the book box.
            Program.Press(counter, Keys.F2)
            Scan(counter, "txt_BooksCode", "F000000010")
            Assert.True(counter.IsDisposed)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CombinedBoxTakesUsersBooksAndCards()
        Dim frame As Form = Nothing
        ' With the number ranges set, the counter shows one combined box. It routes each scan by
        ' range: 1001 falls in the user range 1001 to 1999, and 100002 falls in the book range
        ' 100001 to 199999.
        Dim counter = OpenCounter("Combined", frame, {"UPDATE Ｔ＿基本情報 SET 蔵書スタート番号 = 100001, 蔵書エンド番号 = 199999, 生徒スタート番号 = 1001, 生徒エンド番号 = 1999"})
        Try
            Assert.True(Find(Of Control)(counter, "Group_Code").Visible)
            Scan(counter, "txt_AllCode", "1001")
            Assert.Equal(Reading(1001), Text(counter, "txt_Simei"))
            Scan(counter, "txt_AllCode", "100002")
            Assert.Equal(1001L, Loan(100002))
            Assert.Equal("かりました。", Text(counter, "lbl_action"))

            ' Function cards go through the combined box too; after the return card, a book number
            ' is returned instead of lent.
            Scan(counter, "txt_AllCode", "F000000002")
            Assert.Equal("本をかえす", Text(counter, "lbl_Proc"))
            Scan(counter, "txt_AllCode", "100001")
            Assert.Equal(0, OpenLoans(100001))
            Assert.Equal("かえしました。", Text(counter, "lbl_action"))

            ' 5 lies in neither range, so it is refused with the no-such-number message.
            Scan(counter, "txt_AllCode", "5")
            Assert.Equal("せいとばんごう・ほんのばんごうがありません。", Text(counter, "Mssage"))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RefusesUnknownNumbersAndBooksThatCannotGoOut()
        Dim frame As Form = Nothing
        ' With 帯出禁止フラグ set to 1, the copy barred from take-out is refused, along with withdrawn
        ' and lost copies.
        Dim counter = OpenCounter("Refusals", frame, {"UPDATE Ｔ＿基本情報 SET 帯出禁止フラグ = 1"})
        Try
            Scan(counter, "txt_GuestCode", "9999")
            ' An unknown user shows the message and leaves the name empty.
            Assert.Equal({"ばんごうのせいとはいません。", ""}, {Text(counter, "Mssage"), Text(counter, "txt_Simei")})

            ' the program sends the focus back to the user box for the next card
            Scan(counter, "txt_GuestCode", "1002")
            Assert.Equal(Reading(1002), Text(counter, "txt_Simei"))
            ' an unknown book keeps the focus in the book box, and the next book goes to the same user
            Scan(counter, "txt_BooksCode", "999999")
            Assert.Equal("ばんごうの本はありません。", Text(counter, "Mssage"))
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(1002L, Loan(100002))

            ' 100007 barred from take-out, 100009 withdrawn, 100010 lost, 100001 on loan to 1001: the
            ' focus goes back to the user box
            Dim refusals As New Dictionary(Of Integer, String) From {
                {100007, "この本は、かしだすことができません。"},
                {100009, "この本は、かしだすことができません。"},
                {100010, "この本は、かしだすことができません。"},
                {100001, "へんきゃくしょりができていないため、かしだすことができません。"}}
            For Each refusal In refusals
                ' Each refusal sends the focus back to the user box, so the user card is scanned
                ' again before each book.
                Scan(counter, "txt_GuestCode", "1002")
                Scan(counter, "txt_BooksCode", CStr(refusal.Key))
                Assert.Equal(refusal.Value, Text(counter, "Mssage"))
            Next
            ' After all the refusals, 1002 holds only 100002, and 100001 stays with 1001.
            Assert.Equal(1, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 生徒番号 = 1002 AND 貸出中フラグ = 1")))
            Assert.Equal(1001L, Loan(100001))

            ' with 自動返却貸出 the copy on loan is returned first and lent
            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET 自動返却貸出 = 1")
            ' With 自動返却貸出 set, lending a copy that is still out first returns it from 1001 with
            ' today's date, then lends it to 1002.
            Scan(counter, "txt_GuestCode", "1002")
            Scan(counter, "txt_BooksCode", "100001")
            Assert.Equal(1002L, Loan(100001))
            Assert.Equal(Today, CDate(Program.Scalar("SELECT 返却年月日 FROM Ｔ＿貸出 WHERE 登録番号 = 100001 AND 生徒番号 = 1001")))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LoanLimitAllowsWarnsOrRefuses()
        Dim frame As Form = Nothing
        ' 1001 already has one book; the limit is one book
        Dim counter = OpenCounter("Limit", frame, {"UPDATE Ｔ＿基本情報 SET [最大貸出可能冊数(生徒）] = 1"})
        Try
            ' With only the limit set, the flag keeps its sample value and the lend still goes
            ' ahead.
            Scan(counter, "txt_GuestCode", "1001")
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(1001L, Loan(100002))

            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [最大貸出可能冊数フラグ(生徒）] = 1")
            Scan(counter, "txt_GuestCode", "1001")
            ' With flag 1 the counter warns but lends. 1001 now holds two books, so the next one
            ' is counted as the third.
            Assert.Equal("貸出冊数の制限をこえています。3冊目", Text(counter, "Mssage"))
            Scan(counter, "txt_BooksCode", "100003")
            Assert.Equal(1001L, Loan(100003))

            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [最大貸出可能冊数フラグ(生徒）] = 2")
            Scan(counter, "txt_GuestCode", "1001")
            ' With flag 2 the counter refuses outright. After three books the message counts the
            ' next one as the fourth, and the focus stays in the user box.
            Assert.Equal("貸出冊数の制限をこえています。貸し出せません。4冊目", Text(counter, "Mssage"))
            ' the focus stays in the user box for the next card
            Assert.True(Find(Of Control)(counter, "txt_GuestCode").Focused)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OverdueUserIsLentWarnedOrRefused()
        Dim frame As Form = Nothing
        ' 1003 has 100006 overdue
        Dim counter = OpenCounter("Overdue", frame, {})
        Try
            ' With the sample settings, a user with an overdue book is still lent to.
            Scan(counter, "txt_GuestCode", "1003")
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(1003L, Loan(100002))

            ' With flag 1 the counter shows the overdue warning and still lends.
            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [個人貸出期間フラグ(生徒）] = 1")
            Scan(counter, "txt_GuestCode", "1003")
            Assert.Equal("きげんをオーバーしている本があります。", Text(counter, "Mssage"))
            Scan(counter, "txt_BooksCode", "100003")
            Assert.Equal(1003L, Loan(100003))

            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [個人貸出期間フラグ(生徒）] = 3")
            Scan(counter, "txt_GuestCode", "1003")
            ' With flag 3 the user is refused, and the user box is emptied.
            Assert.Equal({"きげんをオーバーしている本があります。かしだせません。", ""}, {Text(counter, "Mssage"), Text(counter, "txt_GuestCode")})

            ' flag 2 refuses only a user who still has a book from before this school year
            Program.Scalar("INSERT INTO Ｔ＿貸出 (登録番号, 生徒番号, 貸出中フラグ, 貸出年月日, 返却予定日, 学科, 学年, クラス, 年, 月, 日, 学期, 期間範囲, 時間) VALUES (100011, 1003, 1, '2026/03/01', '2026/03/15', N'4年2組', 0, N'', 2026, 3, 1, N'3学期', N'3_3', N'10:00:000')")
            ' that book is counted once among the overdue ones
            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [個人貸出期間フラグ(生徒）] = 0")
            Scan(counter, "txt_GuestCode", "1003")
            ' The overdue count is two: the sample overdue book plus the inserted one from the
            ' previous school year, which is counted only once.
            Assert.Equal("2", Text(counter, "txt_KojinEntai"))
            counter = Reopen(frame, "UPDATE Ｔ＿基本情報 SET [個人貸出期間フラグ(生徒）] = 2")
            Scan(counter, "txt_GuestCode", "1003")
            ' With flag 2 only the book from the previous school year matters; the user is refused
            ' and the user box is emptied.
            Assert.Equal({"さくねんにかりたままの本があります。かしだせません。", ""}, {Text(counter, "Mssage"), Text(counter, "txt_GuestCode")})
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReservedTitleGoesToTheFirstReserver()
        Dim frame As Form = Nothing
        ' title 4 (only copy 100006, returned here) is reserved by 1002
        Dim counter = OpenCounter("Reserved", frame, {"UPDATE Ｔ＿基本情報 SET 予約順優先 = 1",
                                                      "UPDATE Ｔ＿貸出 SET 貸出中フラグ = 0, 返却年月日 = '2026/12/14' WHERE 登録番号 = 100006"})
        Try
            ' With 予約順優先 set, a user who is not the first reserver is refused and the copy stays
            ' in.
            Scan(counter, "txt_GuestCode", "1001")
            Scan(counter, "txt_BooksCode", "100006")
            Assert.Equal("先に予約している利用者がいるので、貸出できません。", Text(counter, "Mssage"))
            Assert.Equal(0, OpenLoans(100006))

            Scan(counter, "txt_GuestCode", "1002")
            Scan(counter, "txt_BooksCode", "100006")
            ' The first reserver gets the copy, and the title's reservation rows are removed.
            Assert.Equal(1002L, Loan(100006))
            Assert.Equal(0, CInt(Program.Scalar("SELECT COUNT(*) FROM Ｔ＿予約 WHERE ID = 4")))

            ' without 予約順優先 the copy goes out with a notice
            Program.Scalar("UPDATE Ｔ＿基本情報 SET 予約順優先 = 0")
            ' A reservation of title 1 by another user is added. The copy 100002 then goes out to
            ' 1001 with a notice instead of being refused.
            Program.Scalar("INSERT INTO Ｔ＿予約 (予約日, ID, 生徒番号) VALUES ('2026/12/10 09:00:00', 1, 1003)")
            Scan(counter, "txt_GuestCode", "1001")
            Scan(counter, "txt_BooksCode", "100002")
            Assert.Equal(1001L, Loan(100002))
            Assert.Equal("この本は、よやくされています。", Text(counter, "Mssage"))
        Finally
            frame.Close()
        End Try
    End Sub

End Class
