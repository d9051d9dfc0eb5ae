Imports System.Data

''' <summary>
''' The reading records: a user's loans (menu button 3, frm_25_Kojinn) and a book's borrowers (menu
''' button 4, frm_22_Rireki).
''' </summary>
Public Class RecordTests

    ''' <summary>
    ''' Each test gets its own database, so Configure writes the connection and the given Mode
    ''' before Start, because the program reads SpJrConfig.xml only when it starts. The frame is
    ''' handed back ByRef so the test's Finally can close the whole program, not just the record
    ''' form.
    ''' </summary>
    Private Shared Function Open(ByVal database As String, ByVal mode As String, ByRef frame As Form, ByVal button As String) As Form
        Program.Configure(database, "Mode", mode)
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, button)
    End Function

    ''' <summary>Types into the box and presses Enter there.</summary>
    Private Shared Function Enter(ByVal form As Form, ByVal box As String, ByVal text As String) As List(Of String)
        ' The text is set in one step, not typed key by key, so only the Enter press goes through
        ' the form's key handling; the message box texts it returns come from that press alone.
        Dim control = Find(Of TextBox)(form, box)
        control.Focus()
        control.Text = text
        Return Program.Press(form, Keys.Enter)
    End Function

    ''' <summary>Adds a loan (returned = Nothing: still out).</summary>
    Private Shared Sub Lend(ByVal book As Integer, ByVal user As Integer, ByVal lent As String, ByVal due As String, ByVal returned As String)
        ' A loan still out gets 貸出中フラグ 1 and an SQL NULL return date; a returned one gets flag 0
        ' and the quoted date. The dates are spliced in as quoted text, so they must be in a form
        ' the server parses, such as yyyy/MM/dd.
        Program.Scalar(String.Format("INSERT INTO Ｔ＿貸出 (登録番号, 生徒番号, 貸出中フラグ, 貸出年月日, 返却予定日, 返却年月日) VALUES ({0}, {1}, {2}, '{3}', '{4}', {5})",
            book, user, If(returned Is Nothing, 1, 0), lent, due, If(returned Is Nothing, "NULL", "'" & returned & "'")))
    End Sub

    Private Shared Function Day(ByVal value As Object) As String
        ' DBNull or an empty value becomes "-", which is how a loan not yet returned shows in the
        ' expected rows. Other values are formatted as yyyy/MM/dd, so the assertions do not depend
        ' on the culture's date format.
        Return If(IsDBNull(value) OrElse CStr(value) = "", "-", CDate(value).ToString("yyyy/MM/dd"))
    End Function

    ''' <summary>The rows of the form's grid, each as the given columns joined by spaces (dates as yyyy/MM/dd).</summary>
    Private Shared Function Listed(ByVal form As Form, ByVal grid As String, ParamArray columns() As String) As List(Of String)
        Dim g = Find(Of DataGrid)(form, grid)
        ' The rows are read through the form's CurrencyManager for the grid's DataSource and
        ' DataMember, so they come in the order the grid binds them. Any column whose name ends in
        ' 日 goes through Day; every other column goes through CStr.
        Return CType(form.BindingContext(g.DataSource, g.DataMember), CurrencyManager).List.Cast(Of DataRowView)().
            Select(Function(r) String.Join(" ", columns.Select(Function(c) If(c.EndsWith("日"), Day(r(c)), CStr(r(c)))))).ToList()
    End Function

    Private Shared Function Loans(ByVal form As Form) As List(Of String)
        ' Loan rows come out as state mark, lending date, due date, return date, book number and
        ' title.
        Return Listed(form, "DG_KojinnRireki", "状況", "貸出年月日", "返却予定日", "返却年月日", "登録番号", "書名")
    End Function

    Private Shared Function Borrowers(ByVal form As Form) As List(Of String)
        ' Borrower rows come out as state mark, lending date, due date, return date, user number
        ' and user name.
        Return Listed(form, "DG_Rireki", "状況", "貸出年月日", "返却予定日", "返却年月日", "利用者番号", "利用者氏名")
    End Function

    Private Shared Sub Back(ByVal form As Form)
        ' Button7 leaves both record forms. The assertion requires the form to be closed and
        ' disposed, not merely hidden.
        Find(Of Button)(form, "Button7").PerformClick()
        Program.Pump()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub UserNumberListsEveryLoanWithItsStateThenClearAndBack()
        Dim frame As Form = Nothing
        ' In Mode 0 the user record speaks in hiragana, as the expected reading and the "3さつ"
        ' count label show.
        Dim record = Open("Kojinn", "0", frame, "MenuButton3")
        Try
            ' 1001 has 100001 out (due 12/24) and 100003 returned; one overdue is added.
            Lend(100004, 1001, "2026/11/01", "2026/11/15", Nothing)
            Assert.Empty(Enter(record, "txt_SeitoNo", "1001"))
            Assert.Equal("さとうはると", Find(Of Control)(record, "lbl_Furigana").Text)
            ' × marks the overdue loan, △ a loan still out and not yet due, and ○ a returned one.
            ' The added overdue loan comes first. The returned loan counts too, so the label reads
            ' three books.
            Assert.Equal({"× 2026/11/01 2026/11/15 - 100004 ごんぎつね",
                          "△ 2026/12/10 2026/12/24 - 100001 銀河鉄道の夜",
                          "○ 2026/06/01 2026/06/15 2026/06/12 100003 注文の多い料理店"}, Loans(record))
            Assert.Equal("あなたがかりた本は、3さつです。", Find(Of Control)(record, "LBL").Text)

            ' On this form btu_Printing empties the grid, the reading and the count label.
            Find(Of Button)(record, "btu_Printing").PerformClick()
            Assert.Empty(Loans(record))
            Assert.Equal("", Find(Of Control)(record, "lbl_Furigana").Text)
            Assert.False(Find(Of Control)(record, "LBL").Visible)
            Back(record)
        Finally
            ' The frame is closed inside Answering, so any message box raised while closing is
            ' answered rather than left blocking the test.
            Program.Answering(Sub() frame.Close())
        End Try
    End Sub

    <Fact>
    Public Sub BookNumberListsTitleCallNumberAndEveryBorrowerThenClearAndBack()
        Dim frame As Form = Nothing
        ' In Mode 1 the book record shows kanji names and text.
        Dim record = Open("Rireki", "1", frame, "MenuButton4")
        Try
            ' 100006 is out with 1003 (overdue since 12/04); 1002 had it before.
            Lend(100006, 1002, "2026/10/01", "2026/10/15", "2026/10/10")
            ' With the returned loan added by another user, the list holds one overdue and one
            ' returned borrower, so the count label reads two people.
            Assert.Empty(Enter(record, "txt_TourokuNo", "100006"))
            Assert.Equal("手袋を買いに", Find(Of Control)(record, "txt_Syomei").Text)
            Assert.Equal("E ニ", Find(Of Control)(record, "txt_Seikyu").Text)
            Assert.Equal({"× 2026/11/20 2026/12/04 - 1003 高橋蒼太",
                          "○ 2026/10/01 2026/10/15 2026/10/10 1002 鈴木陽葵"}, Borrowers(record))
            Assert.Equal("この資料を借りた人数は、2人です。", Find(Of Control)(record, "LBL").Text)

            ' Button6 is the clearing button on the book record.
            Find(Of Button)(record, "Button6").PerformClick()
            Assert.Empty(Borrowers(record))
            Assert.Equal("", Find(Of Control)(record, "txt_Syomei").Text)
            Assert.False(Find(Of Control)(record, "LBL").Visible)
            Back(record)
        Finally
            Program.Answering(Sub() frame.Close())
        End Try
    End Sub

    <Fact>
    Public Sub NarrowingThePeriodRerunsTheListsAndABadDateGetsTheMessage()
        Program.Configure("RecordPeriod", "Mode", "1")
        Dim frame = Program.Start()
        Try
            ' Today is the upper end of the period. Setting txt_Date1 directly runs no handler;
            ' only leaving txt_Date2 through Type reruns the list with both dates.
            Dim today As String = Format(Now, "yyyy/MM/dd")
            Dim user = Program.OpenFromMenu(frame, "MenuButton3")
            Enter(user, "txt_SeitoNo", "1001")
            Assert.Equal(2, Loans(user).Count)
            Find(Of Control)(user, "txt_Date1").Text = "2026/10/01"
            Assert.Empty(Program.Type(user, "txt_Date2", today))
            ' With the lower bound moved later, the returned loan lent earlier drops out and only
            ' the loan still out remains, so the count becomes one.
            Assert.Equal({"△ 2026/12/10 2026/12/24 - 100001 銀河鉄道の夜"}, Loans(user))
            Assert.Equal("あなたが借りた本は、1冊です。", Find(Of Control)(user, "LBL").Text)
            ' Month 13 makes the period invalid, so leaving txt_Date2 shows the period message.
            Find(Of Control)(user, "txt_Date1").Text = "2026/13/01"
            Assert.Equal({"期間の設定が、間違っています。"}, Program.Type(user, "txt_Date2", today))
            Find(Of Control)(user, "txt_Date1").Text = "2026/04/01"
            Back(user)

            Dim book = Program.OpenFromMenu(frame, "MenuButton4")
            Enter(book, "txt_TourokuNo", "100001")
            Assert.Equal(2, Borrowers(book).Count)
            Find(Of Control)(book, "txt_Date1").Text = "2026/10/01"
            Assert.Empty(Program.Type(book, "txt_Date2", today))
            Assert.Equal({"△ 2026/12/10 2026/12/24 - 1001 佐藤陽翔"}, Borrowers(book))
            Assert.Equal("この資料を借りた人数は、1人です。", Find(Of Control)(book, "LBL").Text)
            Find(Of Control)(book, "txt_Date1").Text = "2026/13/01"
            Assert.Equal({"期間の設定が、間違っています。"}, Program.Type(book, "txt_Date2", today))
        Finally
            Program.Answering(Sub() frame.Close())
        End Try
    End Sub

    <Fact>
    Public Sub UnknownOrWrongNumbersGetTheMessage()
        Dim frame As Form = Nothing
        Dim user = Open("RecordUnknown", "1", frame, "MenuButton3")
        Try
            ' An unknown user number shows the message and leaves both the reading and the grid
            ' empty.
            Assert.Equal({"入力された利用者番号が、間違っています。"}, Enter(user, "txt_SeitoNo", "9999"))
            Assert.Equal("", Find(Of Control)(user, "lbl_Furigana").Text)
            Assert.Empty(Loans(user))
            ' A number with a letter is refused on the user box with the input-format message.
            Assert.Equal({"入力方式が違います"}, Enter(user, "txt_SeitoNo", "12A"))
            Find(Of TextBox)(user, "txt_SeitoNo").Text = ""
            Back(user)

            Dim book = Program.OpenFromMenu(frame, "MenuButton4")
            Assert.Equal({"入力した登録番号が、間違っています。"}, Enter(book, "txt_TourokuNo", "999999"))
            Assert.Equal("", Find(Of Control)(book, "txt_Syomei").Text)
            Assert.Empty(Borrowers(book))
            ' Letters pass the key filter; leaving the box or Enter finds no book.
            Assert.Empty(Program.Type(book, "txt_TourokuNo", "12A"))
            Assert.Equal("資料が存在しません", Find(Of Control)(book, "txt_Syomei").Text)
            ' Pressing Enter with the same letters also shows no box, and the grid stays empty.
            Assert.Empty(Enter(book, "txt_TourokuNo", "12A"))
            Assert.Empty(Borrowers(book))
            Back(book)

            ' With the check digit cut (CD有無 2) a one-character number leaves nothing to look up.
            Program.Scalar("UPDATE Ｔ＿基本情報 SET CD有無 = 2")
            ' A fresh user record form is opened after the basic-info update.
            user = Program.OpenFromMenu(frame, "MenuButton3")
            Assert.Empty(Enter(user, "txt_SeitoNo", "5"))
            Assert.Empty(Loans(user))
        Finally
            Program.Answering(Sub() frame.Close())
        End Try
    End Sub

End Class
