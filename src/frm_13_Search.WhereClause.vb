Imports System.Data.OleDb

Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

    'Where文の作成
    Private Function SqlWhere() As String

        Dim SQLStr1 As String = ""
        Dim SQLStr2 As String = ""
        Dim SQLStr3 As String = ""
        Dim SQLStr4 As String = ""

        Dim SQL_Kugiri As New ArrayList

        '検索条件が入力されている場合
        If Not MC.Str.IsNull(SearchKey(0).SearchItemFrom) _
            Or Not MC.Str.IsNull(SearchKey(0).SearchItemTo) Then

            ' The row is used when either bound has text. This block rewrites
            ' SearchKey(0).SearchItemName and SearchItemFrom in place. A second call without
            ' refilling SearchKey therefore sees the rewritten column names, and a value already
            ' wrapped in %, which then becomes "%%text%%".
            Select Case SearchKey(0).SearchItemName
                ' A title search is spread over six columns joined with OR: title, subtitle and
                ' series, each in the typed form and in its かな form.
                Case "書名", "書名ヨミ", "副書名"

                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "書名", "書名")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "ヨミ", "かな")

                    ' The % marks go on before the kana conversion below. StrConv leaves them as
                    ' they are, so all six conditions get the same wrapped pattern.
                    SearchKey(0).SearchItemFrom = "%" & SearchKey(0).SearchItemFrom & "%"

                    SQLStr1 = "(" & "書名" & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing) & ") "
                    ' Katakana and then Narrow turns typed hiragana into half-width katakana for
                    ' the かな columns. For example, "ほん" becomes "ﾎﾝ", and kanji are left as they
                    ' are.
                    SQLStr1 = SQLStr1 & "OR (" & "書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr1 = SQLStr1 & "OR (" & "副書名" & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr1 = SQLStr1 & "OR (" & "副書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr1 = SQLStr1 & "OR (" & "叢書名等" & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr1 = SQLStr1 & "OR (" & "叢書名等かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "

                ' Names here map to one column by substring replacement. For example, "著者名ヨミ"
                ' becomes "著者名かな", "内容" becomes "Ｔ＿図書詳細.内容紹介" and "MARC_NO" becomes "Ｔ＿図書.ID".
                ' Names with no match, such as "ISBN", are used as the column name unchanged.
                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "MARC_NO", "件名", "分類記号", "図書記号", "巻冊記号", "別置記号"

                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "書名", "書名")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "叢書名", "叢書名等")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "ヨミ", "かな")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")

                    SearchKey(0).SearchItemFrom = "%" & SearchKey(0).SearchItemFrom & "%"

                    ' Only the From value is used for these fields. A To value typed for them does
                    ' not reach the condition.
                    SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing)

                Case Else
                    ' Choice-list labels become flag column names. The はい and いいえ answers become
                    ' TRUE and FALSE, so they are left bare once the quotes are stripped further
                    ' down.
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "除籍本", "除籍フラグ")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "不明本", "不明図書フラグ")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")

                    ' In VB a Nothing value compares equal to "", so an unset From skips the
                    ' replacement. The replacement works on substrings, so はい inside a longer
                    ' value is also rewritten.
                    If SearchKey(0).SearchItemFrom <> "" Then
                        SearchKey(0).SearchItemFrom = Replace(SearchKey(0).SearchItemFrom, "はい", "TRUE")
                        SearchKey(0).SearchItemFrom = Replace(SearchKey(0).SearchItemFrom, "いいえ", "FALSE")
                    End If

                    ' Which operator string reaches ConvWhereCondition depends on which bounds are
                    ' filled: both bounds pass Nothing, From only passes ">", and To only passes
                    ' "<". When cob_start1 is visible the row is a choice field and no operator is
                    ' passed; in the To-only branch that call sends the empty From value.
                    If SearchKey(0).SearchItemFrom <> "" And SearchKey(0).SearchItemTo <> "" Then
                        SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo, Nothing)
                    ElseIf SearchKey(0).SearchItemFrom <> "" Then
                        If cob_start1.Visible = True Then
                            SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start1.Visible = True Then
                            SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr1 = SearchKey(0).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo, "<")
                        End If
                    End If


                    ' Any name ending in 日, such as 受入日, has each doubled quote in the built text
                    ' collapsed to one. The test uses the name after the rewrites above.
                    If SearchKey(0).SearchItemName Like "*日" Then
                        SQLStr1 = Replace(SQLStr1, "''", "'")
                    Else
                        Select Case SearchKey(0).SearchItemName
                            ' For numbers and flags every quote is removed, so the value is
                            ' compared unquoted. For example, a TRUE made from はい stays bare.
                            ' Three of these names are then swapped for the table-qualified column
                            ' names.
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"

                                ' The replace covers the whole built string, so a quote inside the
                                ' typed value is removed as well.
                                SQLStr1 = Replace(SQLStr1, "'", "")

                                SQLStr1 = Replace(SQLStr1, "出版年", "Ｔ＿図書詳細.版年")
                                SQLStr1 = Replace(SQLStr1, "未点検回数", "Ｔ＿図書.不明図書回数")
                                SQLStr1 = Replace(SQLStr1, "登録番号", "Ｔ＿図書.登録番号")

                            ' The size field keeps its quotes, and only its column name is
                            ' replaced.
                            Case "大きさ"
                                SQLStr1 = Replace(SQLStr1, "大きさ", "Ｔ＿図書詳細.判型")

                            ' 受入金額 is compared unquoted against the 価格 column of Ｔ＿図書.
                            Case "受入金額"
                                SQLStr1 = Replace(SQLStr1, "'", "")
                                SQLStr1 = Replace(SQLStr1, "受入金額", "Ｔ＿図書.価格")

                            ' Wrapping the column in Val() makes the unquoted page count compare
                            ' as a number.
                            Case "頁数"
                                SQLStr1 = Replace(SQLStr1, "'", "")
                                SQLStr1 = Replace(SQLStr1, "頁数", "Val([頁数])")

                        End Select
                    End If

            End Select
            ' Every branch ends here, so even the six-way title condition gets an outer pair of
            ' parentheses and a trailing space. This keeps its ORs grouped when the rows are
            ' joined below. It also means a used row's text is never empty.
            SQLStr1 = "(" & SQLStr1 & ") "


        End If

        ' Row 2 repeats the row 1 rules on SearchKey(1), with cob_start2 deciding the choice-field
        ' case.
        If Not MC.Str.IsNull(SearchKey(1).SearchItemFrom) _
            Or Not MC.Str.IsNull(SearchKey(1).SearchItemTo) Then
            Select Case SearchKey(1).SearchItemName
                ' Unlike row 1, 副書名 is not in this list or the next one. For row 2 it goes through
                ' Case Else and is used as a single column name without % wrapping.
                Case "書名", "書名ヨミ"

                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "書名", "書名")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "ヨミ", "かな")

                    SearchKey(1).SearchItemFrom = "%" & SearchKey(1).SearchItemFrom & "%"

                    SQLStr2 = "(" & "書名" & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr2 = SQLStr2 & "OR (" & "書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr2 = SQLStr2 & "OR (" & "副書名" & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr2 = SQLStr2 & "OR (" & "副書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr2 = SQLStr2 & "OR (" & "叢書名等" & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr2 = SQLStr2 & "OR (" & "叢書名等かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "

                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "MARC_NO", "件名", "分類記号", "図書記号", "巻冊記号", "別置記号"

                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "書名", "書名")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "叢書名", "叢書名等")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "ヨミ", "かな")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")

                    SearchKey(1).SearchItemFrom = "%" & SearchKey(1).SearchItemFrom & "%"

                    SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing)
                Case Else
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "除籍本", "除籍フラグ")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "不明本", "不明図書フラグ")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")

                    If SearchKey(1).SearchItemFrom <> "" Then
                        SearchKey(1).SearchItemFrom = Replace(SearchKey(1).SearchItemFrom, "はい", "TRUE")
                        SearchKey(1).SearchItemFrom = Replace(SearchKey(1).SearchItemFrom, "いいえ", "FALSE")
                    End If

                    If SearchKey(1).SearchItemFrom <> "" And SearchKey(1).SearchItemTo <> "" Then
                        SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo, Nothing)
                    ElseIf SearchKey(1).SearchItemFrom <> "" Then
                        If cob_start2.Visible = True Then
                            SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start2.Visible = True Then
                            SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr2 = SearchKey(1).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo, "<")
                        End If
                    End If

                    If SearchKey(1).SearchItemName Like "*日" Then
                        SQLStr2 = Replace(SQLStr2, "''", "'")
                    Else
                        Select Case SearchKey(1).SearchItemName
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"
                                SQLStr2 = Replace(SQLStr2, "'", "")

                                SQLStr2 = Replace(SQLStr2, "出版年", "Ｔ＿図書詳細.版年")
                                SQLStr2 = Replace(SQLStr2, "未点検回数", "Ｔ＿図書.不明図書回数")
                                SQLStr2 = Replace(SQLStr2, "登録番号", "Ｔ＿図書.登録番号")

                            Case "大きさ"
                                SQLStr2 = Replace(SQLStr2, "大きさ", "Ｔ＿図書詳細.判型")

                            Case "受入金額"
                                SQLStr2 = Replace(SQLStr2, "'", "")
                                SQLStr2 = Replace(SQLStr2, "受入金額", "Ｔ＿図書.価格")

                            Case "頁数"
                                SQLStr2 = Replace(SQLStr2, "'", "")
                                SQLStr2 = Replace(SQLStr2, "頁数", "Val([頁数])")

                        End Select
                    End If
            End Select

            ' This wraps the row 2 text in parentheses, the same way as row 1.
            SQLStr2 = "(" & SQLStr2 & ") "


        End If

        ' Row 3 repeats the rules on SearchKey(2), with cob_start3 deciding the choice-field case.
        If Not MC.Str.IsNull(SearchKey(2).SearchItemFrom) _
            Or Not MC.Str.IsNull(SearchKey(2).SearchItemTo) Then
            Select Case SearchKey(2).SearchItemName
                Case "書名", "書名ヨミ"

                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "書名", "書名")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "ヨミ", "かな")

                    SearchKey(2).SearchItemFrom = "%" & SearchKey(2).SearchItemFrom & "%"

                    SQLStr3 = "(" & "書名" & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr3 = SQLStr3 & "OR (" & "書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr3 = SQLStr3 & "OR (" & "副書名" & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr3 = SQLStr3 & "OR (" & "副書名かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "
                    SQLStr3 = SQLStr3 & "OR (" & "叢書名等" & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing) & ") "
                    SQLStr3 = SQLStr3 & "OR (" & "叢書名等かな" & MC.Str.ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow), Nothing, Nothing) & ") "

                ' This list is shorter than in rows 1 and 2: 分類記号, 図書記号, 巻冊記号 and 別置記号 are not in
                ' it. For row 3 they go through Case Else, where the % wrapping is not applied.
                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "MARC_NO", "件名"
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "書名", "書名")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "叢書名", "叢書名等")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "ヨミ", "かな")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")

                    SearchKey(2).SearchItemFrom = "%" & SearchKey(2).SearchItemFrom & "%"

                    SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing)
                Case Else
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "除籍本", "除籍フラグ")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "不明本", "不明図書フラグ")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")

                    If SearchKey(2).SearchItemFrom <> "" Then
                        SearchKey(2).SearchItemFrom = Replace(SearchKey(2).SearchItemFrom, "はい", "TRUE")
                        SearchKey(2).SearchItemFrom = Replace(SearchKey(2).SearchItemFrom, "いいえ", "FALSE")
                    End If

                    If SearchKey(2).SearchItemFrom <> "" And SearchKey(2).SearchItemTo <> "" Then
                        SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo, Nothing)
                    ElseIf SearchKey(2).SearchItemFrom <> "" Then
                        If cob_start3.Visible = True Then
                            SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start3.Visible = True Then
                            SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, Nothing, Nothing)
                        Else
                            SQLStr3 = SearchKey(2).SearchItemName & MC.Str.ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo, "<")
                        End If
                    End If

                    ' The date, number and flag handling that follows matches rows 1 and 2
                    ' exactly.
                    If SearchKey(2).SearchItemName Like "*日" Then
                        SQLStr3 = Replace(SQLStr3, "''", "'")
                    Else
                        Select Case SearchKey(2).SearchItemName
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"
                                SQLStr3 = Replace(SQLStr3, "'", "")

                                SQLStr3 = Replace(SQLStr3, "出版年", "Ｔ＿図書詳細.版年")
                                SQLStr3 = Replace(SQLStr3, "未点検回数", "Ｔ＿図書.不明図書回数")
                                SQLStr3 = Replace(SQLStr3, "登録番号", "Ｔ＿図書.登録番号")

                            Case "大きさ"
                                SQLStr3 = Replace(SQLStr3, "大きさ", "Ｔ＿図書詳細.判型")

                            Case "受入金額"
                                SQLStr3 = Replace(SQLStr3, "'", "")
                                SQLStr3 = Replace(SQLStr3, "受入金額", "Ｔ＿図書.価格")

                            Case "頁数"
                                SQLStr3 = Replace(SQLStr3, "'", "")
                                SQLStr3 = Replace(SQLStr3, "頁数", "Val([頁数])")

                        End Select
                    End If

            End Select
            SQLStr3 = "(" & SQLStr3 & ") "


        End If


        ' Rows are joined with " OR " plus each row's SearchItemJoin text, written J0 and J1 here.
        ' With all three rows filled the result is SQLStr1, " OR ", J0, SQLStr2, J1, " OR ",
        ' SQLStr3. With rows 1 and 3 only it is SQLStr1, " OR ", J0, SQLStr3. With rows 1 and 2
        ' only it is SQLStr1, " OR ", J0, SQLStr2.
        If SQLStr1 <> "" Then
            If SQLStr2 <> "" Or SQLStr3 <> "" Then
                SQLStr4 = SQLStr1 & " OR " & SearchKey(0).SearchItemJoin
            Else
                SQLStr4 = SQLStr1
            End If
        End If

        ' J1 is added only when row 3 follows. With rows 2 and 3 only, the result is SQLStr2, J1,
        ' " OR ", SQLStr3.
        If SQLStr2 <> "" Then
            If SQLStr3 <> "" Then
                SQLStr4 = SQLStr4 & SQLStr2 & SearchKey(1).SearchItemJoin
            Else
                SQLStr4 = SQLStr4 & SQLStr2
            End If
        End If

        If SQLStr3 <> "" Then
            ' " OR " goes before row 3 only when row 2 was used. When only rows 1 and 3 are
            ' filled, the text from row 1 already ends in " OR " and J0. IIf evaluates both of its
            ' arguments, but both are plain strings here.
            SQLStr4 = IIf(SQLStr2 <> "", SQLStr4 & " OR ", SQLStr4) & SQLStr3
        End If

        ' A single used row comes back alone without any join text, and no used rows give the
        ' empty string.
        Return SQLStr4
    End Function

End Class
