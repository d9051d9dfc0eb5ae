' Prints "reserved book has returned" notices for the checked rows of tblYoyaku into the
' Yoyaku.xls template through XlsReportCtrl1, in one layout with three notices per page and two
' layouts with one notice per page. but_Choice_Click sets column 0 of the rows whose reservation
' matches a loan returned today, and the print methods then print only rows with column 0 True.
' Henkyaku, Seigen and Sassu query the database through the form-level oConn, oCommand and
' oDataReader. Each one sets the connection string, opens, reads and closes in its Finally block,
' so one query must finish before the next starts. Create_LV_User sets up the columns of the
' LV_User list.
Option Explicit On 
Imports System.Data.SqlClient
Imports VBReport
Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

#End Region

    ''' <summary>
    ''' Fills up to three notice slots per sheet page on "予約表 (2)". The slot number yoyakuKensu is
    ''' appended to every cell name, so slot 2 writes "**日付2", "**学科2" and so on.
    ''' </summary>
    Private Sub Insatu_3_T()
        Dim i, j, yoyakuKensu As Integer
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        ' yoyakuKensu is the slot the next checked row goes into. It counts only rows that are
        ' printed, not every row of the table.
        yoyakuKensu = 1
        XlsReportCtrl1.FileName = Application.StartupPath & "\Report\Yoyaku.xls"
        XlsReportCtrl1.Start.File()
        XlsReportCtrl1.Page.Begin("予約表 (2)", "1")

        For i = 0 To tblYoyaku.Rows.Count - 1
            If tblYoyaku.Rows(i)(0) = True Then
                ' After the third notice the counter reaches 4, so the page is ended and a new
                ' copy of the same sheet is begun. For example, five checked rows give a page with
                ' slots 1 to 3 and a second page with slots 1 and 2.
                If yoyakuKensu = 4 Then
                    XlsReportCtrl1.Page.End()
                    XlsReportCtrl1.Page.Begin("予約表 (2)", "1")
                    yoyakuKensu = 1
                End If
                ' Draws the border lines of the current slot before its cells are filled. Only
                ' slots 1 to 3 have lines.
                keisen(yoyakuKensu)
                XlsReportCtrl1.Cell("**日付" & yoyakuKensu).Value = Format(Now, "yyyy/MM/dd")
                XlsReportCtrl1.Cell("**lbl1_" & yoyakuKensu).Value = "あなたがよやくした本が、かえってきました。"
                XlsReportCtrl1.Cell("**学科" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(7))
                XlsReportCtrl1.Cell("**学年" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(8))
                XlsReportCtrl1.Cell("**lbl年" & yoyakuKensu).Value = "ねん"
                XlsReportCtrl1.Cell("**lbl0年" & yoyakuKensu).Value = "年"
                XlsReportCtrl1.Cell("**クラス" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(9))
                XlsReportCtrl1.Cell("**lbl組" & yoyakuKensu).Value = "くみ"
                XlsReportCtrl1.Cell("**lbl0組" & yoyakuKensu).Value = "組"
                XlsReportCtrl1.Cell("**出席番号" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(10))
                XlsReportCtrl1.Cell("**lbl番" & yoyakuKensu).Value = "ばん"
                XlsReportCtrl1.Cell("**lbl0番" & yoyakuKensu).Value = "番"
                XlsReportCtrl1.Cell("**lbl氏名" & yoyakuKensu).Value = "な ま え"
                XlsReportCtrl1.Cell("**lbl0氏名" & yoyakuKensu).Value = "氏    名"
                ' Column 13 holds the reading of the name. When it is empty, the name from column
                ' 6 is used in the greeting line instead.
                If tblYoyaku.Rows(i)(13) = "" Then
                    XlsReportCtrl1.Cell("**生徒氏名1_" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(6)) & "　さんへ"
                Else
                    Dim furi As String
                    furi = CStr(tblYoyaku.Rows(i)(13))
                    furi = StrConv(furi, VbStrConv.Wide, 0)          '半角を全角にする
                    furi = StrConv(furi, VbStrConv.Hiragana, 0)      'カタカナをひらがなにする
                    XlsReportCtrl1.Cell("**生徒氏名1_" & yoyakuKensu).Value = furi & "　さんへ"
                End If
                XlsReportCtrl1.Cell("**生徒氏名0_" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(6))
                XlsReportCtrl1.Cell("**lbl予約日" & yoyakuKensu).Value = "よやくした日"
                XlsReportCtrl1.Cell("**lbl0予約日" & yoyakuKensu).Value = "予 約 日"
                ' Column 1 is the reservation date. CDate throws if it is DBNull or not a date.
                XlsReportCtrl1.Cell("**予約日" & yoyakuKensu).Value = MC.Str.GetWareki(CDate(tblYoyaku.Rows(i)(1)))
                XlsReportCtrl1.Cell("**lbl請求記号" & yoyakuKensu).Value = "本のばんごう"
                XlsReportCtrl1.Cell("**lbl0請求記号" & yoyakuKensu).Value = "書誌番号"
                XlsReportCtrl1.Cell("**請求番号" & yoyakuKensu).Value = CStr(tblYoyaku.Rows(i)(2))
                XlsReportCtrl1.Cell("**lbl書名" & yoyakuKensu).Value = "本のなまえ"
                XlsReportCtrl1.Cell("**lbl0書名" & yoyakuKensu).Value = "資 料 名"

                ' A DBNull title skips the shortening. ToString then writes an empty string into
                ' both title cells.
                If Not tblYoyaku.Rows(i)(3) Is DBNull.Value Then
                    Dim sjis As String
                    Dim sjisBytelen As Integer    'バイト数
                    sjis = ""
                    sjis = CStr(tblYoyaku.Rows(i)(3))
                    sjisBytelen = sjisEnc.GetByteCount(sjis)    'バイト数を返す
                    ' Titles of 66 or more Shift_JIS bytes are cut to at most 65 bytes. For
                    ' example, a title of 40 full-width characters is 80 bytes and is cut to 64;
                    ' a two-byte character that would cross the limit is dropped whole. The shortened title is written
                    ' back into tblYoyaku, so any later print of the same row shows the shortened
                    ' form.
                    If sjisBytelen >= 66 Then
                        Do While sjisEnc.GetByteCount(sjis) > 65
                            sjis = sjis.Substring(0, sjis.Length - 1)
                        Loop
                        tblYoyaku.Rows(i)(3) = sjis
                    End If
                End If
                XlsReportCtrl1.Cell("**書名1_" & yoyakuKensu).Value = tblYoyaku.Rows(i)(3).ToString()
                XlsReportCtrl1.Cell("**書名2_" & yoyakuKensu).Value = tblYoyaku.Rows(i)(3).ToString()

                XlsReportCtrl1.Cell("**lbl保管期限" & yoyakuKensu).Value = "保管期限"
                ' When txt_Kigen is not a date, the deadline cell and the pickup line at lbl3 are
                ' not written, so they keep whatever the template holds.
                If IsDate(txt_Kigen.Text) = True Then
                    XlsReportCtrl1.Cell("**保管期限" & yoyakuKensu).Value = MC.Str.GetWareki(DateValue(txt_Kigen.Text))
                End If
                XlsReportCtrl1.Cell("**学校名" & yoyakuKensu).Value = Gakkou.Text
                XlsReportCtrl1.Cell("**lbl予約本" & yoyakuKensu).Value = "【本のなまえ】"
                XlsReportCtrl1.Cell("**lbl2_" & yoyakuKensu).Value = "あなたがよやくした本が、かえってきました。"
                If IsDate(txt_Kigen.Text) = True Then
                    XlsReportCtrl1.Cell("**lbl3_" & yoyakuKensu).Value = MC.Str.GetWareki(DateValue(txt_Kigen.Text)) & "までに、とりにきてください。"
                End If
                yoyakuKensu += 1
            End If
        Next
        ' Closes the last page after the loop. If no row is checked, one page is still begun and
        ' ended with no data filled in.
        XlsReportCtrl1.Page.End()

        'Viev の設定
        XlsReportCtrl1.Option.ViewCaption = "予約本返却通知"
        ' The caption and zoom apply to the report view after the page data has been written.
        XlsReportCtrl1.Option.ViewZoom = CType(-2, XlsReportCtrl.xlViewZoom)
    End Sub

    ''' <summary>
    ''' Sets top borders over columns B to U for one notice slot. Slot 1 covers rows 1 to 26, slot 2
    ''' rows 31 to 51 and slot 3 rows 56 to 76. Any other CNT draws nothing.
    ''' </summary>
    Private Sub keisen(ByVal CNT As Long)
		With XlsReportCtrl1
			Select Case CNT
				Case 1
					' Only slot 1 sets a border at the very top of the sheet. Slots 2 and 3 start
					' at their first inner line.
					.Cell("B1:U1").Attr.LineTop = CType(33554432, XlsReportCtrl.xlLineStyle)
					.Cell("B6:U6").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B15:U15").Attr.LineTop = CType(50331648, XlsReportCtrl.xlLineStyle)
					.Cell("B19:U19").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B26:U26").Attr.LineTop = CType(33554432, XlsReportCtrl.xlLineStyle)
				Case 2
					.Cell("B31:U31").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B40:U40").Attr.LineTop = CType(50331648, XlsReportCtrl.xlLineStyle)
					.Cell("B44:U44").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B51:U51").Attr.LineTop = CType(33554432, XlsReportCtrl.xlLineStyle)
				Case 3
					.Cell("B56:U56").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B65:U65").Attr.LineTop = CType(50331648, XlsReportCtrl.xlLineStyle)
					.Cell("B69:U69").Attr.LineTop = CType(117440512, XlsReportCtrl.xlLineStyle)
					.Cell("B76:U76").Attr.LineTop = CType(33554432, XlsReportCtrl.xlLineStyle)
			End Select
		End With
	End Sub

    ''' <summary>
    ''' Prints one notice per page on sheet "予約表_old". Cell names have no slot suffix, except the
    ''' date cell.
    ''' </summary>
    Private Sub Insatu_1()
        Dim i, j As Integer
        Dim Henkyakubi As Date
        Dim wareki As String
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        ' The storage deadline is formatted once before the loop and reused for every notice. It
        ' is an empty string when txt_Kigen is not a date.
        If IsDate(txt_Kigen.Text) = True Then
            Henkyakubi = DateValue(txt_Kigen.Value)
            wareki = MC.Str.GetWareki(Henkyakubi)
        Else
            wareki = ""
        End If

        Dim yoyakuKensu As Integer
        yoyakuKensu = 1
        XlsReportCtrl1.FileName = Application.StartupPath & "\Report\Yoyaku.xls"
        XlsReportCtrl1.Start.File()
        XlsReportCtrl1.Page.Begin("予約表_old", "1")

        For i = 0 To tblYoyaku.Rows.Count - 1
            If tblYoyaku.Rows(i)(0) = True Then
                ' yoyakuKensu reaches 2 after each notice, so every checked row after the first
                ' starts a new page.
                If yoyakuKensu = 2 Then
                    XlsReportCtrl1.Page.End()
                    XlsReportCtrl1.Page.Begin("予約表_old", "1")
                    yoyakuKensu = 1
                End If
                ' The date cell name takes the slot number, which is always 1 here, so the cell
                ' written is "**日付1".
                XlsReportCtrl1.Cell("**日付" & yoyakuKensu).Value = Format(Now, "yyyy/MM/dd")
                XlsReportCtrl1.Cell("**lbl_1").Value = "あなたが予約した本が返ってきました。"
                XlsReportCtrl1.Cell("**lbl_2").Value = "図書館で保管していますので、この用紙を持って至急図書館に来てください。"
                XlsReportCtrl1.Cell("**lbl_3").Value = "なお保管期限までに来ない場合は、予約を取り消します。"
                XlsReportCtrl1.Cell("**学科").Value = CStr(tblYoyaku.Rows(i)(7))
                XlsReportCtrl1.Cell("**学年").Value = CStr(tblYoyaku.Rows(i)(8))
                XlsReportCtrl1.Cell("**クラス").Value = CStr(tblYoyaku.Rows(i)(9))
                XlsReportCtrl1.Cell("**出席番号").Value = CStr(tblYoyaku.Rows(i)(10))
                XlsReportCtrl1.Cell("**生徒氏名1").Value = CStr(tblYoyaku.Rows(i)(6)) & "　さんへ"
                XlsReportCtrl1.Cell("**生徒氏名2").Value = CStr(tblYoyaku.Rows(i)(6))
                XlsReportCtrl1.Cell("**予約日").Value = MC.Str.GetWareki(CDate(tblYoyaku.Rows(i)(1)))
                XlsReportCtrl1.Cell("**請求番号").Value = CStr(tblYoyaku.Rows(i)(2))

                ' Titles of 52 or more Shift_JIS bytes are replaced by the decoding of their first
                ' 51 bytes. For example, a title of 30 full-width characters is 60 bytes and is
                ' cut to the first 51 bytes. The shortened text is written back into tblYoyaku.
                If Not tblYoyaku.Rows(i)(3) Is DBNull.Value Then
                    Dim sjis As String
                    Dim sjisBytelen As Integer    'バイト数
                    sjis = ""
                    sjis = CStr(tblYoyaku.Rows(i)(3))
                    sjisBytelen = sjisEnc.GetByteCount(sjis)    'バイト数を返す
                    If sjisBytelen >= 52 Then
                        sjis = New String(sjisEnc.GetChars(sjisEnc.GetBytes(sjis), 0, 51))
                        tblYoyaku.Rows(i)(3) = sjis
                    End If
                End If

                ' Both title cells get the same text, so the shortened form appears in both
                ' places.
                XlsReportCtrl1.Cell("**書名1").Value = tblYoyaku.Rows(i)(3).ToString()
                XlsReportCtrl1.Cell("**書名2").Value = tblYoyaku.Rows(i)(3).ToString()

                XlsReportCtrl1.Cell("**保管期限1").Value = wareki
                XlsReportCtrl1.Cell("**学校名").Value = Gakkou.Text
                yoyakuKensu += 1
            End If
        Next
        XlsReportCtrl1.Page.End()

        'Viev の設定
        XlsReportCtrl1.Option.ViewCaption = "予約本返却通知"
        XlsReportCtrl1.Option.ViewZoom = CType(-2, XlsReportCtrl.xlViewZoom)
    End Sub

    ''' <summary>
    ''' Follows the same one-per-page flow as Insatu_1 on sheet "予約表_old (2)". It adds the hiragana
    ''' wording and the name reading from column 13.
    ''' </summary>
    Private Sub Insatu_1_T()
        Dim i, j As Integer
        Dim Henkyakubi As Date
        Dim wareki As String
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        If IsDate(txt_Kigen.Text) = True Then
            Henkyakubi = DateValue(txt_Kigen.Value)
            wareki = MC.Str.GetWareki(Henkyakubi)
        Else
            wareki = ""
        End If

        Dim yoyakuKensu As Integer
        yoyakuKensu = 1
        XlsReportCtrl1.FileName = Application.StartupPath & "\Report\Yoyaku.xls"
        XlsReportCtrl1.Start.File()
        XlsReportCtrl1.Page.Begin("予約表_old (2)", "1")

        For i = 0 To tblYoyaku.Rows.Count - 1
            If tblYoyaku.Rows(i)(0) = True Then
                If yoyakuKensu = 2 Then
                    XlsReportCtrl1.Page.End()
                    XlsReportCtrl1.Page.Begin("予約表_old (2)", "1")
                    yoyakuKensu = 1
                End If
                XlsReportCtrl1.Cell("**日付" & yoyakuKensu).Value = Format(Now, "yyyy/MM/dd")
                XlsReportCtrl1.Cell("**lbl_1").Value = "あなたがよやくした本が、かえってきました。"
                ' With no valid deadline, wareki is empty and this line starts directly with
                ' "までに".
                XlsReportCtrl1.Cell("**lbl_2").Value = wareki & "までに、とりにきてください"
                XlsReportCtrl1.Cell("**学科").Value = CStr(tblYoyaku.Rows(i)(7))
                XlsReportCtrl1.Cell("**学年").Value = CStr(tblYoyaku.Rows(i)(8))
                XlsReportCtrl1.Cell("**クラス").Value = CStr(tblYoyaku.Rows(i)(9))
                XlsReportCtrl1.Cell("**出席番号").Value = CStr(tblYoyaku.Rows(i)(10))
                ' Column 13 is compared with an empty string. The reading is used, widened and
                ' turned into hiragana, only when it is not empty.
                If tblYoyaku.Rows(i)(13) = "" Then
                    XlsReportCtrl1.Cell("**生徒氏名1").Value = CStr(tblYoyaku.Rows(i)(6)) & "　さんへ"
                Else
                    Dim furi As String
                    furi = CStr(tblYoyaku.Rows(i)(13))
                    furi = StrConv(furi, VbStrConv.Wide, 0)          '半角を全角にする
                    furi = StrConv(furi, VbStrConv.Hiragana, 0)      'カタカナをひらがなにする
                    XlsReportCtrl1.Cell("**生徒氏名1").Value = furi & "　さんへ"
                End If
                XlsReportCtrl1.Cell("**生徒氏名2").Value = CStr(tblYoyaku.Rows(i)(6))
                XlsReportCtrl1.Cell("**予約日").Value = MC.Str.GetWareki(CDate(tblYoyaku.Rows(i)(1)))
                XlsReportCtrl1.Cell("**請求番号").Value = CStr(tblYoyaku.Rows(i)(2))

                If Not tblYoyaku.Rows(i)(3) Is DBNull.Value Then
                    Dim sjis As String
                    Dim sjisBytelen As Integer    'バイト数
                    sjis = ""
                    sjis = CStr(tblYoyaku.Rows(i)(3))
                    sjisBytelen = sjisEnc.GetByteCount(sjis)    'バイト数を返す
                    ' The same 52-byte limit and 51-byte cut as Insatu_1, and the shortened title
                    ' is likewise stored back into the row.
                    If sjisBytelen >= 52 Then
                        sjis = New String(sjisEnc.GetChars(sjisEnc.GetBytes(sjis), 0, 51))
                        tblYoyaku.Rows(i)(3) = sjis
                    End If
                End If
                XlsReportCtrl1.Cell("**書名1").Value = tblYoyaku.Rows(i)(3).ToString()
                XlsReportCtrl1.Cell("**書名2").Value = tblYoyaku.Rows(i)(3).ToString()
                XlsReportCtrl1.Cell("**保管期限").Value = wareki
                XlsReportCtrl1.Cell("**学校名").Value = Gakkou.Text
                yoyakuKensu += 1
            End If
        Next
        XlsReportCtrl1.Page.End()

        'Viev の設定
        XlsReportCtrl1.Option.ViewCaption = "予約本返却通知"
        XlsReportCtrl1.Option.ViewZoom = CType(-2, XlsReportCtrl.xlViewZoom)
    End Sub

    ''' <summary>
    ''' Checks column 0 of every row whose ID in column 2 has a matching loan returned today. Rows
    ''' that do not match keep their current check state.
    ''' </summary>
    Private Sub but_Choice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Choice.Click
        If tblYoyaku.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To tblYoyaku.Rows.Count - 1
                ' The value from this call is not kept. The comparison on the next line runs the
                ' query again.
                Call Henkyaku(tblYoyaku.Rows(i)(2))
                ' Henkyaku returns the ID it was given on a match and 0 otherwise, so equality
                ' means a match was found.
                If tblYoyaku.Rows(i)(2) = Henkyaku(tblYoyaku.Rows(i)(2)) Then
                    tblYoyaku.Rows(i)(0) = True
                End If
            Next
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns the reservation ID when a copy of that reserved title was returned today, or 0 when
    ''' no loan matches. A query error is shown in a message box and also gives 0.
    ''' </summary>
    Private Function Henkyaku(ByVal ID As Long) As Long
        ' Ret starts at 0. It stays 0 when no row matches or when the query throws.
        Dim Ret As Long
        Dim sql As String
        sql = ("SELECT Ｔ＿予約.ID, T_貸出.貸出中フラグ, T_貸出.返却年月日 ")
        sql = sql & ("FROM (T_貸出 INNER JOIN Ｔ＿図書 ON T_貸出.登録番号 = Ｔ＿図書.登録番号) INNER JOIN (Ｔ＿予約 INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID ")
        sql = sql & ("WHERE T_貸出.貸出中フラグ= 0 ")
        ' Limits the query to the given reservation and to loans that are not out and whose return
        ' date is today.
        sql = sql & ("AND T_貸出.返却年月日 = @Today AND Ｔ＿予約.ID = @ID")

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = sql
            ' oCommand is shared by the form's queries, so parameters left over from an earlier
            ' call are cleared before adding this call's parameters.
            oCommand.Parameters.Clear()
            ' Today carries no time part, so only return dates stored as midnight of today compare
            ' equal.
            oCommand.Parameters.AddWithValue("@Today", Today)
            oCommand.Parameters.AddWithValue("@ID", ID)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' Only the first matching row is read; further rows are other copies of the same title.
            If oDataReader.HasRows Then
                oDataReader.Read()
                ' The ID passes through Integer and a string before becoming Long, so an ID
                ' outside the Integer range throws here and is reported by the Catch.
                Ret = CLng(CInt(oDataReader("ID")).ToString)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' The reader and connection are closed in Finally, so the shared oConn can be opened
            ' again by the next query.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Reads the number of books that may be reserved from the settings table T＿基本情報. It takes the
    ''' first row the reader returns and gives 0 when the read fails.
    ''' </summary>
    Private Function Seigen() As Integer
        Dim Ret As Integer
        Dim sql As String
        sql = ("SELECT T＿基本情報.予約可能冊数 ")
        sql = sql & ("FROM T＿基本情報 ")

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = sql
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' The result of Read is not checked. With an empty table, reading the column throws,
            ' the message is shown, and 0 is returned.
            oDataReader.Read()
            Ret = CInt(CInt(oDataReader("予約可能冊数")).ToString)
        Catch ex As Exception
            ' The Catch closes the reader and connection, and Finally closes them again. Closing
            ' an already closed SqlDataReader or SqlConnection does nothing further.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
            MsgBox(ex.Message)
        Finally
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Counts the reservations held by the user whose code is in txt_Code. GROUP BY on that single
    ''' code gives at most one row.
    ''' </summary>
    Private Function Sassu() As Integer
        Dim Ret As Integer
        Dim sql As String
        sql = ("SELECT Ｔ＿予約.生徒番号, Count(Ｔ＿予約.ID) AS カウント ")
        sql = sql & ("FROM Ｔ＿予約 ")
        sql = sql & ("WHERE Ｔ＿予約.生徒番号= " & " " & "@Code" & " ")
        sql = sql & ("GROUP BY Ｔ＿予約.生徒番号 ")

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = sql
            oCommand.Parameters.Clear()
            ' The code is passed as text from the box.
            oCommand.Parameters.AddWithValue("@Code", txt_Code.Text)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' No rows means the user has no reservations. The early return still runs Finally, so
            ' the reader and connection are closed.
            If Not oDataReader.HasRows Then
                Return 0
            End If
            oDataReader.Read()
            ' For example, three Ｔ＿予約 rows for the code give カウント = 3. A failure while reading
            ' leaves Ret at 0.
            Ret = CInt(CInt(oDataReader("カウント")).ToString)
        Catch ex As Exception
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
            MsgBox(ex.Message)
        Finally
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Sets up LV_User as a detail list with full-row selection and grid lines.
    ''' </summary>
    Private Sub Create_LV_User()
        With LV_User
            .FullRowSelect = True
            .GridLines = True
            ' Ascending sorting orders items by their item text, which is the first column, 利用者区分.
            .Sorting = SortOrder.Ascending
            .View = View.Details
        End With

        columnGakka = New ColumnHeader
        columnGakunen = New ColumnHeader
        columnClass = New ColumnHeader
        columnNo = New ColumnHeader
        columnSex = New ColumnHeader
        columnName = New ColumnHeader
        column_R_No = New ColumnHeader

        columnGakka.Text = "利用者区分"
        columnGakka.Width = 130

        columnSex.Text = "性別"
        columnSex.Width = 65
        columnName.Text = "名前"
        columnName.Width = 180
        column_R_No.Text = "利用者番号"
        column_R_No.Width = 130

        ' Only four headers are added, in this order: 利用者区分, 性別, 名前, 利用者番号. Any item sub-items
        ' must be added in the same order to line up with them.
        Dim ColumnHeaderArray() As ColumnHeader = _
            {columnGakka, columnSex, columnName, column_R_No}
        LV_User.Columns.AddRange(ColumnHeaderArray)
    End Sub
End Class
