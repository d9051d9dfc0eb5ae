' Builds printable spreadsheet reports from the reservation rows in tblYoyaku, using the
' XlsReportCtrl1 report control and the Yoyaku.xls template in the program's Report folder.
' Ichiran lays out a paged list of every row, 33 lines per sheet, and calls keisen_Ichiran to rule
' each line. Insatu_3 prints a notice for each row whose column 0 is True, three notices per
' sheet. Both reports share the same control and table, and both shorten over-long titles in
' column 3 of the table itself, so a title cut by one report stays cut for the other. The code box
' handlers limit typing to half-width letters, digits and Backspace, narrow full-width input when
' focus leaves, and reject non-numeric text; IsHalf and IsFull test strings by their Shift_JIS
' byte width.
Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes every row of tblYoyaku into copies of the "予約一覧" sheet, filling each named marker
    ''' cell at line offset j and starting a new sheet once 33 lines are used. With 70 rows, rows
    ''' 0–32 go on page 1, rows 33–65 on page 2 and rows 66–69 on page 3, whose header reads "3頁".
    ''' An empty table still yields one page that carries only the print date and "1頁".
    ''' </summary>
    Private Sub Ichiran()
        Dim i As Integer
        Dim j As Integer
        Dim pageNo As Integer
        ' Shift_JIS stores full-width Japanese characters in two bytes and ASCII in one, so byte
        ' counts here measure printed width for the title limit below.
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        Dim strShomei As String
        ' pageNo is printed in each page header; j, the line offset on the current page, starts at
        ' 0 as an unset Integer.
        pageNo = 1

        With XlsReportCtrl1
            ' The template path is taken relative to the executable's folder, and FileName has to
            ' be set before Start.File and before any page is begun.
            .FileName = Application.StartupPath & "\Report\Yoyaku.xls"
            .Start.File()

            ' Each Page.Begin opens a fresh copy of the "予約一覧" sheet, so the header cells are
            ' filled here and again after every page break.
            .Page.Begin("予約一覧", "1")

            .Cell("**日付").Value = Format(Now, "yyyy/MM/dd")        ' ダイアログに印刷日付
            .Cell("**page").Value = pageNo & "頁"        ' ダイアログにページ数

            For i = 0 To tblYoyaku.Rows.Count - 1

                ' When the page already holds 33 lines (offsets 0–32), the page is closed, a new
                ' copy is opened, the header is redrawn with the next page number and the offset
                ' restarts at 0. The check comes before the row is written, so a new page opens
                ' only when another row actually follows; exactly 33 rows fill one page with no
                ' trailing blank page.
                If j = 33 Then
                    pageNo = pageNo + 1
                    .Page.End()                                     ' 改ページ
                    .Page.Begin("予約一覧", "1")                     ' 新ページ
                    .Cell("**日付").Value = Format(Now, "yyyy/MM/dd")        ' ダイアログに印刷日付
                    .Cell("**page").Value = pageNo & "頁"        ' ダイアログにページ数
                    j = 0
                End If
                ' The offset is passed as j + 1 because keisen_Ichiran numbers lines from 1:
                ' offset 0 gets its rule under sheet row 5 and offset 32 under row 37.
                keisen_Ichiran(j + 1)

                ' Columns read from each row: 1 reservation date, 5 student number, 6 name, 7 to
                ' 10 department, grade, class and attendance number, 3 title, and 14 sex code.
                ' Each value goes into its named cell addressed with offset (0, j), and the CType
                ' conversions expect non-null values.
                .Cell("**予約日", 0, j).Value = Format(tblYoyaku.Rows(i).Item(1), "yyyy/MM/dd")     ' 予約日
                .Cell("**生徒番号", 0, j).Value = CType(tblYoyaku.Rows(i).Item(5), Integer)         ' 生徒番号
                .Cell("**学科", 0, j).Value = CType(tblYoyaku.Rows(i).Item(7), String)              ' 学科
                .Cell("**学年", 0, j).Value = CType(tblYoyaku.Rows(i).Item(8), String)              ' 学年
                .Cell("**クラス", 0, j).Value = CType(tblYoyaku.Rows(i).Item(9), String)            ' クラス
                .Cell("**出席番号", 0, j).Value = CType(tblYoyaku.Rows(i).Item(10), String)           ' 出席番号

                ' Code "1" prints 男, "2" prints 女, and any other value, including a blank, leaves
                ' the cell empty; the leading apostrophe is the spreadsheet's text prefix.
                If CType(tblYoyaku.Rows(i).Item(14), String) = "1" Then                             ' 性別=男
                    .Cell("**性別", 0, j).Value = "'男"
                ElseIf CType(tblYoyaku.Rows(i).Item(14), String) = "2" Then                         ' 性別=女
                    .Cell("**性別", 0, j).Value = "'女"
                Else
                    .Cell("**性別", 0, j).Value = ""
                End If
                .Cell("**生徒氏名", 0, j).Value = CType(tblYoyaku.Rows(i).Item(6), String)           ' 生徒名

                ' A null title skips the shortening step entirely.
                If Not tblYoyaku.Rows(i).Item(3) Is DBNull.Value Then
                    strShomei = ""
                    strShomei = tblYoyaku.Rows(i).Item(3)
                    ' Titles of 64 bytes or more in Shift_JIS are cut to the first 63 bytes and
                    ' decoded back. A 70-character ASCII title (70 bytes) becomes its first 63
                    ' characters, while a 30-character full-width title (60 bytes) is left alone.
                    If sjis.GetByteCount(strShomei) >= 64 Then   '64バイト以上なら
                        strShomei = New String(sjis.GetChars(sjis.GetBytes(strShomei), 0, 63))
                        ' The shortened title replaces the value in tblYoyaku, so later readers of
                        ' the table see it as well. At 63 bytes it is under Insatu_3's 66-byte
                        ' limit, so Insatu_3 will not cut it again.
                        tblYoyaku.Rows(i).Item(3) = strShomei
                    End If
                End If
                .Cell("**書名", 0, j).Value = CType(tblYoyaku.Rows(i).Item(3), String)           ' 書名

                ' This is the only place j grows; the page-break check above is the only place it
                ' is reset.
                j = j + 1

            Next

            ' The centring attribute is set on the open page before Page.End closes it.
            .Page.Attr.Center = VBReport.XlsReportCtrl.xlPageCenter.CenterBoth      ' コピー用紙の中央にくるように調節
            .Page.End()                                     ' 改ページ

            ' The preview window takes the form's own caption and opens zoomed so that a whole
            ' page fits.
            .Option.ViewCaption = Me.Text           ' キャプションをセット
            .Option.ViewZoom = VBReport.XlsReportCtrl.xlViewZoom.ZmFitPage          ' 1ページモードにする

        End With

    End Sub

    ''' <summary>
    ''' Draws a thin, continuous black bottom border across columns B to U of sheet row CNT + 4, for
    ''' CNT from 1 to 33; Ichiran passes offset + 1, so every filled line gets its rule. Any other
    ''' CNT matches no case and draws nothing. The three style flags are added together into one
    ''' value.
    ''' </summary>
    Private Sub keisen_Ichiran(ByVal CNT As Long)

        With XlsReportCtrl1
            Select Case CNT
                Case 1
                    ' Case 1 rules row 5, the first detail row; each later case moves one row
                    ' down, ending at row 37 for case 33.
                    .Cell("B5:U5").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 2
                    .Cell("B6:U6").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 3
                    .Cell("B7:U7").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 4
                    .Cell("B8:U8").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 5
                    .Cell("B9:U9").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 6
                    .Cell("B10:U10").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 7
                    .Cell("B11:U11").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 8
                    .Cell("B12:U12").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 9
                    .Cell("B13:U13").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 10
                    .Cell("B14:U14").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 11
                    .Cell("B15:U15").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 12
                    .Cell("B16:U16").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 13
                    .Cell("B17:U17").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 14
                    .Cell("B18:U18").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 15
                    .Cell("B19:U19").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 16
                    .Cell("B20:U20").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 17
                    .Cell("B21:U21").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 18
                    .Cell("B22:U22").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 19
                    .Cell("B23:U23").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 20
                    .Cell("B24:U24").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 21
                    .Cell("B25:U25").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 22
                    .Cell("B26:U26").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 23
                    .Cell("B27:U27").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 24
                    .Cell("B28:U28").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 25
                    .Cell("B29:U29").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 26
                    .Cell("B30:U30").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 27
                    .Cell("B31:U31").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 28
                    .Cell("B32:U32").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 29
                    .Cell("B33:U33").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 30
                    .Cell("B34:U34").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 31
                    .Cell("B35:U35").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 32
                    .Cell("B36:U36").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 33
                    .Cell("B37:U37").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Follows the same scheme as keisen_Ichiran, but over the narrower columns B to F and for up
    ''' to 49 lines: CNT 1 rules row 5 and CNT 49 rules row 53, while other values draw nothing.
    ''' </summary>
    Private Sub keisen_Rank(ByVal CNT As Long)

        With XlsReportCtrl1
            Select Case CNT
                Case 1
                    .Cell("B5:F5").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 2
                    .Cell("B6:F6").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 3
                    .Cell("B7:F7").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 4
                    .Cell("B8:F8").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 5
                    .Cell("B9:F9").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 6
                    .Cell("B10:F10").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 7
                    .Cell("B11:F11").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 8
                    .Cell("B12:F12").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 9
                    .Cell("B13:F13").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 10
                    .Cell("B14:F14").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 11
                    .Cell("B15:F15").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 12
                    .Cell("B16:F16").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 13
                    .Cell("B17:F17").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 14
                    .Cell("B18:F18").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 15
                    .Cell("B19:F19").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 16
                    .Cell("B20:F20").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 17
                    .Cell("B21:F21").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 18
                    .Cell("B22:F22").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 19
                    .Cell("B23:F23").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 20
                    .Cell("B24:F24").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 21
                    .Cell("B25:F25").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 22
                    .Cell("B26:F26").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 23
                    .Cell("B27:F27").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 24
                    .Cell("B28:F28").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 25
                    .Cell("B29:F29").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 26
                    .Cell("B30:F30").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 27
                    .Cell("B31:F31").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 28
                    .Cell("B32:F32").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 29
                    .Cell("B33:F33").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 30
                    .Cell("B34:F34").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 31
                    .Cell("B35:F35").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 32
                    .Cell("B36:F36").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 33
                    .Cell("B37:F37").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 34
                    .Cell("B38:F38").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 35
                    .Cell("B39:F39").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 36
                    .Cell("B40:F40").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 37
                    .Cell("B41:F41").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 38
                    .Cell("B42:F42").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 39
                    .Cell("B43:F43").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 40
                    .Cell("B44:F44").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 41
                    .Cell("B45:F45").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 42
                    .Cell("B46:F46").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 43
                    .Cell("B47:F47").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 44
                    .Cell("B48:F48").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 45
                    .Cell("B49:F49").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 46
                    .Cell("B50:F50").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 47
                    .Cell("B51:F51").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 48
                    .Cell("B52:F52").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
                Case 49
                    .Cell("B53:F53").Attr.LineBottom = VBReport.XlsReportCtrl.xlLineStyle.LineTHIN + VBReport.XlsReportCtrl.xlLineStyle.LineContinuous + VBReport.XlsReportCtrl.xlLineStyle.LineColorBlack
            End Select
        End With
    End Sub


    Private Sub txt_Code_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_Code.KeyPress
        ' 半角英数字と，BackSpaceのみ入力を許可

        If ((e.KeyChar < "0"c) Or ("9"c < e.KeyChar)) And (e.KeyChar <> vbBack) And (("A"c > Char.ToUpper(e.KeyChar)) Or ("Z"c < Char.ToUpper(e.KeyChar))) Then
            ' Setting Handled drops the key, so only 0–9, A–Z and Backspace reach the box;
            ' Char.ToUpper also lets lower-case letters through. Full-width digits fall outside
            ' the "0" to "9" range and are dropped here, but pasted text does not raise KeyPress,
            ' which is why Validated narrows and checks the value again.
            e.Handled = True
        End If

        If Len(txt_Code.Text) > 0 Then
            Dim st As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        End If
    End Sub

    ''' <summary>
    ''' Runs after the box loses focus: full-width text is narrowed first, and then any non-empty
    ''' value that IsNumeric rejects brings up an error message.
    ''' </summary>
    Private Sub txt_Code_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Code.Validated


        ' IsHalf returns False for an empty string, so an empty box also passes through StrConv,
        ' which leaves it empty.
        If Not IsHalf(txt_Code.Text) Then
            ' VbStrConv.Narrow turns full-width characters into half-width ones, so "１２３" becomes
            ' "123" and then passes the numeric test below.
            txt_Code.Text = StrConv(txt_Code.Text, VbStrConv.Narrow)
        End If

        ' An empty box is accepted without any message.
        If Len(txt_Code.Text) > 0 Then
            If Not IsNumeric(txt_Code.Text) Then
                MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                ' Focus goes back to the box, but the rejected text stays as typed. It is posted so
                ' that it follows the move that set off this validation, which under Mono would
                ' otherwise take the focus again and validate the box once more, without end.
                txt_Code.BeginInvoke(New MethodInvoker(Sub() txt_Code.Focus()))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when every character of a non-empty string takes one byte in Shift_JIS. An
    ''' empty string leaves through Exit Function with the Boolean default, False.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean

        Dim i As Long
        Dim st As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then Exit Function
        ' Mid is 1-based, so i runs from 1 to the length and takes one character at a time.
        For i = 1 To Len(Value)
            ' The first two-byte character ends the scan: for "A１" the second character counts 2
            ' bytes and the result is False.
            If st.GetByteCount(Mid(Value, i, 1)) = 2 Then Return False
        Next
        IsHalf = True
    End Function

    ''' <summary>
    ''' Mirrors IsHalf: returns True only when no character of a non-empty string encodes to a
    ''' single Shift_JIS byte, and an empty string gives False.
    ''' </summary>
    Private Function IsFull(ByVal Value As String) As Boolean
        Dim i As Long
        Dim st As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then Exit Function
        For i = 1 To Len(Value)
            ' One single-byte character is enough to return False, so "１A" fails on its second
            ' character.
            If st.GetByteCount(Mid(Value, i, 1)) = 1 Then Return False
        Next
        IsFull = True
    End Function


    Private Sub but_Print_Click(sender As Object, e As EventArgs) Handles but_Print.Click


    End Sub

    ''' <summary>
    ''' Prints a return notice for each row whose column 0 is True, three per copy of the "予約表"
    ''' sheet, with each slot's cells named by suffix 1, 2 or 3. Seven checked rows give pages
    ''' holding 3, 3 and 1 notices. With no checked rows, a single page is still begun and ended
    ''' with nothing filled in.
    ''' </summary>
    Private Sub Insatu_3()
        Dim i As Integer
        Dim j As Integer
        Dim pos As Integer
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        Dim strShomei As String

        ' pos is the slot on the current page, from 1 to 3. Only checked rows use a slot, so
        ' unchecked rows leave no gap between notices.
        pos = 1

        With XlsReportCtrl1
            .FileName = Application.StartupPath & "\Report\Yoyaku.xls"
            .Start.File()

            .Page.Begin("予約表", "1")

            For i = 0 To tblYoyaku.Rows.Count - 1

                If tblYoyaku.Rows(i).Item(0) = True Then
                    ' Slot 4 is never filled: once three notices are on the page, it is closed and
                    ' the row goes into slot 1 of a new copy.
                    If pos = 4 Then

                        .Page.End()                                     ' 改ページ
                        .Page.Begin("予約表", "1")                       ' 新ページ
                        pos = 1
                    End If
                    keisen(pos)

                    ' Each cell name is a base name plus the slot number, for example "**学科2" for
                    ' the second notice on a page; the lbl cells receive fixed wording rather than
                    ' table data.
                    .Cell("**日付" & pos).Value = Format(Now, "yyyy/MM/dd")       ' ダイアログに印刷日付
                    .Cell("**lbl1_" & pos).Value = "お待たせ致しました。予約されていた本が返却されました。" ' ダイアログに印刷文
                    .Cell("**学科" & pos).Value = CType(tblYoyaku.Rows(i).Item(7), String)            ' 学科
                    .Cell("**学年" & pos).Value = CType(tblYoyaku.Rows(i).Item(8), String)            ' 学年
                    .Cell("**lbl年" & pos).Value = "年"
                    .Cell("**クラス" & pos).Value = CType(tblYoyaku.Rows(i).Item(9), String)            ' クラス
                    .Cell("**lbl組" & pos).Value = "組"
                    .Cell("**出席番号" & pos).Value = CType(tblYoyaku.Rows(i).Item(10), String)          ' 出席番号
                    .Cell("**lbl番" & pos).Value = "番"
                    .Cell("**lbl氏名" & pos).Value = "氏　名"

                    ' The name is printed twice, once with the "さんへ" suffix as the addressee line
                    ' and once plain.
                    .Cell("**生徒氏名1_" & pos).Value = CType(tblYoyaku.Rows(i).Item(6), String) & "　さんへ"         ' 生徒名
                    .Cell("**生徒氏名2_" & pos).Value = CType(tblYoyaku.Rows(i).Item(6), String)        ' 生徒名
                    .Cell("**lbl予約日" & pos).Value = "予 約 日"
                    .Cell("**予約日" & pos).Value = MC.Str.GetWareki(tblYoyaku.Rows(i).Item(1))
                    .Cell("**lbl請求記号" & pos).Value = "書誌番号"
                    ' Column 2 goes to the cell labelled "書誌番号".
                    .Cell("**請求番号" & pos).Value = CType(tblYoyaku.Rows(i).Item(2), String)
                    .Cell("**lbl書名" & pos).Value = "資 料 名"
                    If Not tblYoyaku.Rows(i).Item(3) Is DBNull.Value Then
                        strShomei = ""
                        strShomei = tblYoyaku.Rows(i).Item(3) '書名
                        ' Uses the same shortening as Ichiran but with a 66-byte limit and a
                        ' 65-byte cut, so an 80-byte title keeps only its first 65 bytes and the
                        ' shorter value is written back to the table. A title Ichiran already cut
                        ' to 63 bytes is under 66 and is left as it is.
                        If sjis.GetByteCount(strShomei) >= 66 Then   '66バイト以上なら
                            strShomei = New String(sjis.GetChars(sjis.GetBytes(strShomei), 0, 65))
                            tblYoyaku.Rows(i).Item(3) = strShomei
                        End If
                    End If
                    ' The same title is printed in two cells of the slot.
                    .Cell("**書名1_" & pos).Value = CType(tblYoyaku.Rows(i).Item(3), String)          ' 書名
                    .Cell("**書名2_" & pos).Value = CType(tblYoyaku.Rows(i).Item(3), String)          ' 書名
                    .Cell("**lbl保管期限" & pos).Value = "保管期限"
                    ' The keeping date comes from txt_Kigen and is printed only if IsDate accepts
                    ' the text; otherwise that cell is not written.
                    If IsDate(txt_Kigen.Text) Then
                        .Cell("**保管期限" & pos).Value = MC.Str.GetWareki(DateValue(txt_Kigen.Text))
                    End If

                    .Cell("**学校名" & pos).Value = Gakkou.Text           ' 学校
                    .Cell("**lbl予約本" & pos).Value = "【予 約 本】"
                    .Cell("**lbl2_" & pos).Value = "あなたが予約した本が返ってきました。図書館で保管していますので、この用紙を持って至急図書館に来てください。"
                    .Cell("**lbl3_" & pos).Value = "なお、保管期限までに来ない場合は、予約を取り消します。"
                    ' pos moves to the next slot only after a notice is written, so the page-break
                    ' check sees 4 only once all three slots are full.
                    pos = pos + 1
                End If
            Next

            ' Closes the final page, whether it is full, partly filled or empty.
            .Page.End()                                     ' 改ページ

            ' Unlike Ichiran, the preview gets a fixed caption instead of the form's title.
            .Option.ViewCaption = "予約本返却通知"           ' キャプションをセット
            .Option.ViewZoom = VBReport.XlsReportCtrl.xlViewZoom.ZmFitPage          ' 1ページモードにする
        End With

    End Sub

End Class
