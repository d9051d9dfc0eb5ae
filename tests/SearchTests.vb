Imports System.Data

''' <summary>
''' The two book-search screens of menu button 2: Form1 with the on-screen keyboard (Mode 0, elementary
''' school) and frm_14_Search (Mode 1, junior/senior high), with the book detail and the reservation window.
''' </summary>
Public Class SearchTests

    Private Shared ReadOnly Fields As String() = {"txt_KeyWord", "txt_Syomei", "txt_Tyosyameir", "txt_Naiyou"}

    Private Shared Function Open(ByVal database As String, ByVal mode As String, ByRef frame As Form, ParamArray settings() As String) As Form
        Program.Configure(database, {"Mode", mode}.Concat(settings).ToArray())
        frame = Program.Start()
        Return Program.OpenFromMenu(frame, "MenuButton2")
    End Function

    ''' <summary>Presses on-screen keys as a touch does: the key takes the focus, then clicks.</summary>
    Private Shared Sub Press(ByVal form As Form, ParamArray keys() As String)
        For Each key As String In keys
            Dim button As Button = Find(Of Button)(form, key)
            button.Focus()
            button.PerformClick()
        Next
    End Sub

    ''' <summary>Presses the on-screen keys that carry these characters.</summary>
    Private Shared Sub Spell(ByVal form As Form, ByVal text As String)
        For Each c As Char In text
            Press(form, TypingKeys(form).Single(Function(k) k.Text = c).Name)
        Next
    End Sub

    ''' <summary>The keys of Form1's keyboard that type their own character.</summary>
    Private Shared Function TypingKeys(ByVal form As Form) As List(Of Button)
        Dim all As New List(Of Button)
        Dim walk As Action(Of Control) = Nothing
        walk = Sub(c)
                   For Each child As Control In c.Controls
                       If TypeOf child Is Button AndAlso Text.RegularExpressions.Regex.IsMatch(child.Name, "^M_B(?!utton)[0-9a-z]+$") _
                           AndAlso Not {"M_B011", "M_B012", "M_Bdel", "M_Bsp", "M_Bre"}.Contains(child.Name) Then all.Add(CType(child, Button))
                       walk(child)
                   Next
               End Sub
        walk(form)
        Return all
    End Function

    ''' <summary>The rows the grid shows, in order.</summary>
    Private Shared Function Rows(ByVal form As Form) As List(Of DataRowView)
        Dim grid = Find(Of DataGrid)(form, "Grid_Search")
        Dim list = CType(form.BindingContext(grid.DataSource, grid.DataMember), CurrencyManager).List
        Return list.Cast(Of DataRowView)().ToList()
    End Function

    ''' <summary>"title icon" for each row, the icon being the file of the 詳細 (availability) picture; sorted.</summary>
    Private Shared Function Icons(ByVal form As Form) As List(Of String)
        Return Rows(form).Select(Function(r) CStr(r("書名")) & " " & IO.Path.GetFileName(CStr(r("詳細")))).OrderBy(Function(t) t, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>
    ''' Clicks the mouse on the cell of the book in the column shown with that data, on the row's
    ''' header when column is Nothing, or on the column's header when title is Nothing; returns the
    ''' texts of the message boxes shown.
    ''' </summary>
    Private Shared Function ClickCell(ByVal form As Form, ByVal title As String, ByVal column As String) As List(Of String)
        Dim grid = Find(Of DataGrid)(form, "Grid_Search")
        Dim styles = grid.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle)().ToList()
        Dim row As Integer = Math.Max(0, Rows(form).FindIndex(Function(r) CStr(r("書名")) = title))
        Dim cell = grid.GetCellBounds(row, Math.Max(0, styles.FindIndex(Function(s) s.MappingName = column)))
        Return Program.Click(grid, New Drawing.Point(If(column Is Nothing, 5, cell.X + cell.Width \ 2), If(title Is Nothing, cell.Y - 5, cell.Y + cell.Height \ 2)))
    End Function

    Private Shared Function Titles(ByVal form As Form) As List(Of String)
        Return Rows(form).Select(Function(r) CStr(r("書名"))).ToList()
    End Function

    ''' <summary>
    ''' Runs an action that opens a modal form of type T; the form is closed by its button of that name
    ''' (or by Close) as soon as it shows, and returned. Message boxes are answered OK.
    ''' </summary>
    Private Shared Function Opening(Of T As Form)(ByVal action As Action, Optional ByVal exitButton As String = Nothing) As T
        Dim shown As T = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                If f Is Nothing OrElse shown IsNot Nothing Then Return
                shown = f
                If exitButton Is Nothing Then f.Close() Else Find(Of Button)(f, exitButton).PerformClick()
            End Sub
        timer.Start()
        Try
            Program.Answering(action)
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return shown
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' Form1 (Mode 0)
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub KeyboardTypesIntoTheTouchedFieldAndEmptiesTheOthers()
        Dim frame As Form = Nothing
        Dim search = Open("SearchKeys", "0", frame)
        Try
            For Each field As String In Fields
                Find(Of TextBox)(search, field).Focus()
                Press(search, "M_B22", "M_B43", "M_B54")
                Assert.Equal("きつね", Find(Of TextBox)(search, field).Text)
                For Each other In Fields.Where(Function(f) f <> field)
                    Assert.Equal("", Find(Of TextBox)(search, other).Text)
                Next
            Next
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KeysMarksAndEditKeysFollowTheirRulesInEveryField()
        Dim frame As Form = Nothing
        Dim search = Open("SearchKana", "0", frame)
        Try
            Dim voiced As New Dictionary(Of String, String) From {
                {"か", "が"}, {"き", "ぎ"}, {"く", "ぐ"}, {"け", "げ"}, {"こ", "ご"}, {"さ", "ざ"}, {"し", "じ"}, {"す", "ず"}, {"せ", "ぜ"}, {"そ", "ぞ"},
                {"た", "だ"}, {"ち", "ぢ"}, {"つ", "づ"}, {"て", "で"}, {"と", "ど"}, {"は", "ば"}, {"ひ", "び"}, {"ふ", "ぶ"}, {"へ", "べ"}, {"ほ", "ぼ"},
                {"あ", "あ"}}
            Dim semivoiced As New Dictionary(Of String, String) From {{"は", "ぱ"}, {"ひ", "ぴ"}, {"ふ", "ぷ"}, {"へ", "ぺ"}, {"ほ", "ぽ"}, {"か", "か"}}
            Dim all As String = String.Concat(TypingKeys(search).Select(Function(k) k.Text))
            For Each field As String In Fields
                Dim box = Find(Of TextBox)(search, field)
                box.Focus()
                ' Every kana, small kana, letter and digit key types its own character.
                Press(search, TypingKeys(search).Select(Function(k) k.Name).ToArray())
                Assert.Equal(all, box.Text)
                For Each pair In voiced
                    Press(search, "M_Bre")
                    Spell(search, pair.Key)
                    Press(search, "M_B011")
                    Assert.Equal(pair.Value, box.Text)
                Next
                For Each pair In semivoiced
                    Press(search, "M_Bre")
                    Spell(search, pair.Key)
                    Press(search, "M_B012")
                    Assert.Equal(pair.Value, box.Text)
                Next
                ' やりなおし empties; 1もじあける adds a space only after some text; 1もじけす takes the last one.
                Press(search, "M_Bre", "M_Bsp")
                Assert.Equal("", box.Text)
                Press(search, "M_Bdel")
                Assert.Equal("", box.Text)
                Spell(search, "あい")
                Press(search, "M_Bdel", "M_Bsp")
                Assert.Equal("あ　", box.Text)
                Press(search, "M_Bre")
            Next
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SearchListsTheMatchingBooksWithTheirIconsThenBackCloses()
        Dim frame As Form = Nothing
        Dim search = Open("SearchList", "0", frame)
        Try
            Find(Of TextBox)(search, "txt_Tyosyameir").Focus()
            Spell(search, "にいみ")
            Assert.Empty(Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick()))
            ' ごんぎつね has both copies on the shelf; the only copy of 手袋を買いに is lent.
            Assert.Equal({"ごんぎつね Zoom.bmp", "手袋を買いに Zoom_4.bmp"}, Icons(search))
            Assert.True(Find(Of Panel)(search, "Panel5").Visible)
            Assert.False(Find(Of Panel)(search, "Panel3").Visible)
            Assert.Equal("本のかず　-　[ 1 / 2 ]", Find(Of DataGrid)(search, "Grid_Search").CaptionText)

            Find(Of Button)(search, "M_Button51").PerformClick()
            Program.Pump()
            Assert.True(search.IsDisposed)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NoMatchGetsTheMessageAndTheKeyboardBack()
        Dim frame As Form = Nothing
        Dim search = Open("SearchNone", "0", frame)
        Try
            Find(Of TextBox)(search, "txt_Syomei").Focus()
            Spell(search, "ぬぬぬ")
            Assert.Equal({"じょうけんにあう本は、ありません"}, Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick()))
            Assert.False(Find(Of Panel)(search, "Panel5").Visible)
            Assert.True(Find(Of Panel)(search, "Panel3").Visible)
            Assert.Equal("", Find(Of TextBox)(search, "txt_Syomei").Text)
            Assert.Same(Find(Of TextBox)(search, "txt_Syomei"), search.ActiveControl)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DecideStoresTheSortOrderAndReordersTheList()
        Dim frame As Form = Nothing
        Dim search = Open("SearchSort", "0", frame)
        Dim file As String = IO.Path.Combine(Program.Folder, "Database", "NarabikaeKensaku.xml")
        Dim shipped As String = IO.File.ReadAllText(file)
        Try
            Assert.Empty(Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick()))
            Assert.Equal("本のなまえ", Find(Of ComboBox)(search, "cob_Narabi1").Text)
            Dim byTitle = Rows(search).Select(Function(r) CStr(r("書名"))).ToList()
            Assert.Equal(7, byTitle.Count)
            Assert.Equal(byTitle.OrderBy(Function(t) t, StringComparer.Ordinal), byTitle)

            Find(Of ComboBox)(search, "cob_Narabi1").SelectedItem = "かいたひと"
            Assert.Empty(Program.Answering(Sub() Find(Of Button)(search, "but_Decision").PerformClick()))
            Dim doc As New Xml.XmlDocument
            doc.Load(file)
            Assert.Equal({"著者名", "請求番号"}, doc.SelectNodes("//Personal1").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText))
            Dim authors = Rows(search).Select(Function(r) CStr(r("著者名"))).ToList()
            Assert.Equal(7, authors.Count)
            Assert.Equal(authors.OrderBy(Function(a) a, StringComparer.Ordinal), authors)
            Assert.Equal("かいたひと", Find(Of ComboBox)(search, "cob_Narabi1").Text)
            ' After the sort a click on a row still opens that row's book.
            Dim detail = Opening(Of main.frm_Etc_BookID_Detail)(Sub() ClickCell(search, "走れメロス", "詳細"), "Btn_Exit")
            Assert.NotNull(detail)
            Assert.Contains("走れメロス", detail.Controls.OfType(Of TextBox)().Single().Text)
        Finally
            frame.Close()
            IO.File.WriteAllText(file, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub DetailColumnShowsTheBookAndItsCopies()
        Dim frame As Form = Nothing
        Dim search = Open("SearchDetail", "0", frame)
        Try
            ' a book with no price recorded shows its whole page
            Program.Scalar("UPDATE Ｔ＿図書詳細 SET 本体価格 = NULL WHERE 書名 = N'手袋を買いに'")
            ' A second search refills the table the grid shows. With a row near the end selected by its
            ' header and fewer rows found, a click must still open the clicked row's book.
            Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick())
            ClickCell(search, CStr(Rows(search).Last()("書名")), Nothing)
            ' A click on a column header leaves the order, so that a row's cells open that row's book.
            Dim order = Titles(search)
            ClickCell(search, Nothing, "著者名")
            Assert.Equal(order, Titles(search))
            Find(Of TextBox)(search, "txt_Tyosyameir").Text = "にいみ"   ' the on-screen keyboard is hidden now
            Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick())
            Dim detail = Opening(Of main.frm_Etc_BookID_Detail)(Sub() ClickCell(search, "手袋を買いに", "詳細"), "Btn_Exit")
            Assert.NotNull(detail)
            Assert.False(detail.Visible)
            ' Once the detail is closed, the same cell opens it again.
            Assert.NotNull(Opening(Of main.frm_Etc_BookID_Detail)(Sub() ClickCell(search, "手袋を買いに", "詳細"), "Btn_Exit"))
            Dim page As String = detail.Controls.OfType(Of TextBox)().Single().Text   ' the browser shows the page as text
            For Each shown In {"手袋を買いに", "新美南吉", "みどり書房", "978-4-900002-02-9", "0000100006", "貸出中", main.MC.Str.GetWareki(#12/4/2026#)}
                Assert.Contains(shown, page)
            Next
            Assert.Contains("手袋を買いに", IO.File.ReadAllText(IO.Path.Combine(Program.Folder, "Database", "BookID_Detail.html"), Text.Encoding.GetEncoding(932)))
        Finally
            frame.Close()
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' frm_14_Search (Mode 1)
    ' ---------------------------------------------------------------------------------------------

    ''' <summary>Chooses the field of a condition row (1 to 3) and types its value.</summary>
    Private Shared Function Condition(ByVal search As Form, ByVal row As Integer, ByVal field As String, ByVal value As String) As List(Of String)
        Find(Of ComboBox)(search, "cob_item" & row).SelectedItem = field
        Return Program.Type(search, "txt_start" & row, value)
    End Function

    Private Shared Function SearchNow(ByVal search As Form) As List(Of String)
        Return Program.Answering(Sub() Find(Of Button)(search, "but_search").PerformClick())
    End Function

    <Fact>
    Public Sub TitleSearchListsTheBooksWithTheirIconsThenBackCloses()
        Dim frame As Form = Nothing
        Dim search = Open("Search14", "1", frame)
        Try
            Assert.Empty(Condition(search, 1, "書名", "の"))
            Assert.Empty(SearchNow(search))
            ' 蜘蛛の糸 matches too, but its only copy is withdrawn.
            Assert.Equal({"注文の多い料理店 Zoom.bmp", "銀河鉄道の夜 Zoom.bmp"}, Icons(search))
            Assert.Equal("蔵書検索　-　[ 1 / 2 ]", Find(Of DataGrid)(search, "Grid_Search").CaptionText)

            ' A long title is cut to 255 bytes without splitting a full-width character.
            For row As Integer = 1 To 3
                Condition(search, row, "書名", New String("あ"c, 128))
                Assert.Equal(New String("あ"c, 127), Find(Of TextBox)(search, "txt_start" & row).Text)
            Next

            Find(Of Button)(search, "but_Close").PerformClick()
            Program.Pump()
            Assert.True(search.IsDisposed)
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ConditionsJoinWithAndOrButNeverListWithdrawnBooks()
        Dim frame As Form = Nothing
        Dim search = Open("Search14Join", "1", frame)
        Try
            Condition(search, 1, "著者名", "新美")
            Condition(search, 2, "内容", "手袋")
            Assert.Empty(SearchNow(search))
            Assert.Equal({"手袋を買いに Zoom_4.bmp"}, Icons(search))

            Condition(search, 1, "書名", "蜘蛛")
            Find(Of RadioButton)(search, "lbl_or").Checked = True
            Condition(search, 2, "著者名", "太宰")
            Assert.Empty(SearchNow(search))
            Assert.Equal({"走れメロス Zoom_3.bmp"}, Icons(search))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub IsbnFindsTheBookAndLettersOrNoMatchGetTheMessages()
        Dim frame As Form = Nothing
        Dim search = Open("Search14Isbn", "1", frame)
        Try
            ' A ten-digit ISBN is searched as its thirteen-digit form 978-4-900002-01-2.
            Assert.Empty(Condition(search, 1, "ISBN", "4900002014"))
            Assert.Empty(SearchNow(search))
            Assert.Equal({"ごんぎつね Zoom.bmp"}, Icons(search))

            Condition(search, 1, "ISBN", "49000O201")
            Assert.Equal({"入力形式が違います", "条件に該当する本は、ありません"}, SearchNow(search))
            Assert.Empty(Rows(search))
            Dim grid = Find(Of DataGrid)(search, "Grid_Search")
            Assert.Equal("蔵書検索　-　[未登録]", grid.CaptionText)
            ' A click into the empty grid does nothing; the next search lists its book.
            Assert.Empty(Program.Click(grid, New Drawing.Point(grid.Width \ 2, grid.Height \ 2)))
            Condition(search, 1, "ISBN", "4900002014")
            Assert.Empty(SearchNow(search))
            Assert.Equal({"ごんぎつね Zoom.bmp"}, Icons(search))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DetailColumnOpensTheBookWithoutTheReservationColumn()
        Dim frame As Form = Nothing
        Dim search = Open("Search14Detail", "1", frame, "Flg_Yoyaku", "0")
        Try
            ' A second search refills the table the grid shows. With a row near the end selected by a
            ' click and fewer rows found, a click must still open the clicked row's book.
            Condition(search, 1, "分類記号", "913")
            SearchNow(search)
            ClickCell(search, CStr(Rows(search).Last()("書名")), "書名")
            ' A click on a column header leaves the order, so that a row's cells open that row's book.
            Dim order = Titles(search)
            ClickCell(search, Nothing, "書名")
            Assert.Equal(order, Titles(search))
            Condition(search, 1, "著者名", "新美")
            SearchNow(search)
            Dim detail = Opening(Of main.frm_Etc_BookID_Detail)(Sub() ClickCell(search, "手袋を買いに", "詳細"), "Btn_Exit")
            Assert.NotNull(detail)
            Dim page As String = detail.Controls.OfType(Of TextBox)().Single().Text   ' the browser shows the page as text
            For Each shown In {"手袋を買いに", "新美南吉", "0000100006", "貸出中"}
                Assert.Contains(shown, page)
            Next
            ' Once the detail is closed, the same cell opens it again.
            Assert.NotNull(Opening(Of main.frm_Etc_BookID_Detail)(Sub() ClickCell(search, "手袋を買いに", "詳細"), "Btn_Exit"))
        Finally
            frame.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReservationColumnOpensTheReservationOfTheBookOrRefuses()
        Dim frame As Form = Nothing
        Dim search = Open("Search14Reserve", "1", frame, "Flg_Yoyaku", "1")
        Try
            SearchNow(search)
            Dim reserve = Opening(Of main.frm_Etc_Yoyaku)(Sub() ClickCell(search, "ごんぎつね", "予約"))
            Assert.NotNull(reserve)
            Assert.Equal("3", Find(Of Label)(reserve, "lbl_BookCode1").Text)
            Assert.Equal("ごんぎつね", Find(Of Label)(reserve, "txt_BookName").Text)
            ' Every copy of 走れメロス is barred from lending.
            Assert.Equal({"予約できません。"}, ClickCell(search, "走れメロス", "予約"))
        Finally
            frame.Close()
        End Try
    End Sub

End Class
