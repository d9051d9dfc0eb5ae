Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports main.MC

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

#Region "メソッド実装"
    ''' <summary>
    ''' Builds the condition text of a SQL WHERE clause from the three search rows SearchKey(0) to
    ''' SearchKey(2). Each row goes through the same block. The item name is rewritten to a table
    ''' column. The From and To values are quoted, wrapped in %, or mapped from はい/いいえ.
    ''' ConvWhereCondition supplies the comparison that is appended right after the column. Each
    ''' filled row becomes a parenthesised fragment, and fragments are chained with the
    ''' SearchItemJoin of the preceding row. SearchKey names and values are overwritten in place, so
    ''' the rows must be refilled before another call. Returns "" when no row has input and never
    ''' writes the WHERE keyword itself.
    ''' </summary>
    Private Function SqlWhere() As String
        '検索キーの入力内容(FromとTo)をSQLのWHERE句に変換する
        '前提条件：検索キーの内容がチェック済みであること(InputCheck)

        Dim strW, strW1, strW2, strW3 As String
        ' Starts empty so the function returns "" when none of the three rows has input. strW1 to
        ' strW3 stay "" for skipped rows, and the joining step at the end tests exactly that.
        SqlWhere = ""
        strW1 = ""
        strW2 = ""
        strW3 = ""
        Dim Alst As New ArrayList
        '1行目
        If Not (IsNull(SearchKey(0).SearchItemFrom) = True) Or Not (IsNull(SearchKey(0).SearchItemTo) = True) Then
            'From、To入力条件がある場合
            '[除籍年月日]	[除籍日]に変換
            If SearchKey(0).SearchItemName Like "*日" Then

                '[除籍日]":":"[除籍年月日]	に変換
                If SearchKey(0).SearchItemName = "除籍日" Then
                    SearchKey(0).SearchItemName = "除籍年月日"
                End If
                ' Empty values are left unquoted on purpose. The Case Else branch tests From and
                ' To against "" to pick the comparison form, and a quoted empty value would count
                ' as filled.
                If SearchKey(0).SearchItemFrom = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(0).SearchItemFrom = "'" & SearchKey(0).SearchItemFrom & "'"
                End If
                If SearchKey(0).SearchItemTo = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(0).SearchItemTo = "'" & SearchKey(0).SearchItemTo & "'"
                End If

            End If
            ' Four kinds of items. Title-like names are searched across six columns. Free-text
            ' names use one pattern with % on both sides. 分類記号 uses a prefix pattern. Everything
            ' else (dates, numbers, flags, sizes) becomes a range or a single comparison.
            Select Case SearchKey(0).SearchItemName
                ' All three names produce the same fragment, because the column list below is
                ' fixed and the renamed item name is not used in strW. Only From is read; any To
                ' value is ignored.
                Case "書名", "書名ヨミ", "副書名"      '文字列比較(部分一致)
                    'テーブル名".":"
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "ヨミ", "かな")
                    '	($from or $to入力値)	入力された文字列,"%"を付加
                    SearchKey(0).SearchItemFrom = "%" & SearchKey(0).SearchItemFrom & "%"
                    'Ｔ＿図書詳細.書名　like'" & 入力値 & "'
                    '	 or 書名かな like '入力値の全角,半角(カタカナと英字のみ)'
                    strW = "(" & "Ｔ＿図書詳細.書名" & ConvWhereCondition(SearchKey(0).SearchItemFrom) & ") "
                    ' Kana columns are matched against the input converted first to katakana, then
                    ' to narrow (half-width) form. For example, From "%とうきょう%" becomes "%ﾄｳｷｮｳ%",
                    ' and the ASCII % signs pass through unchanged. The plain columns get the
                    ' value as typed.
                    strW &= "OR (" & "書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 副書名 like '入力値'
                    strW &= "OR (" & "副書名" & ConvWhereCondition(SearchKey(0).SearchItemFrom) & ") "
                    '	 or 副書名かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "副書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 叢書名等 like '入力値'
                    strW &= "OR (" & "叢書名等" & ConvWhereCondition(SearchKey(0).SearchItemFrom) & ") "
                    '	 or 叢書名等かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "叢書名等かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(0).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                ' The Replace calls run in order, each on the result of the one before, and match
                ' substrings rather than whole names. Example: "著者名ヨミ" becomes "著者名かな" at the ヨミ
                ' step, then "Ｔ＿図書詳細.著者名かな" at the 著者名 step. Names no Replace touches, such as 件名
                ' or 備考, are used as the column name unchanged.
                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "TRCMARCNO", "件名", "図書記号", "巻冊記号", "別置記号", "任意項目", "出版社", "受入先", "保管場所", "備考"      '文字列比較(部分一致)
                    'テーブル名".":"	
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "叢書名", "叢書名等")
                    '項目名	[内容]	Ｔ＿図書詳細.内容紹介に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    '項目名	[付記]	Ｔ＿図書.付記事項に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "ヨミ", "かな")
                    '項目名	[MARC_NO]	[Ｔ＿図書.ID]に変換 
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")
                    '項目名	[著者名]	Ｔ＿図書詳細.著者名に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "著者名", "Ｔ＿図書詳細.著者名")
                    '項目名	[出版社]	Ｔ＿図書詳細.出版社に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "出版社", "Ｔ＿図書詳細.出版社")
                    ' Hyphens are stripped first, so the length tests below count only the
                    ' remaining characters. Example: "4-12-345678-9" becomes "4123456789", which
                    ' is 10 characters.
                    If SearchKey(0).SearchItemName = "ISBN" Then
                        '	項目名ISBNの場合
                        SearchKey(0).SearchItemFrom = Replace(SearchKey(0).SearchItemFrom, "-", "")
                        ' ISBN_13 receives a nine-character core in the 9, 10 and 13 branches: a
                        ' 10-character value loses its last character, and a 13-character one
                        ' loses its first three and its last. The 12-character branch passes all
                        ' twelve. Any other length is searched as typed inside % wildcards.
                        If SearchKey(0).SearchItemFrom.Length = 9 Then
                            'ISBNが9桁の場合は13桁に変換
                            SearchKey(0).SearchItemFrom = "%" & ISBN_13(SearchKey(0).SearchItemFrom) & "%"
                        ElseIf SearchKey(0).SearchItemFrom.Length = 10 Then
                            'ISBNが10桁の場合は9桁に変換後13桁に変換
                            SearchKey(0).SearchItemFrom = SearchKey(0).SearchItemFrom.Substring(0, 9)
                            ' Example: "4123456789" is cut to "412345678", dropping the ISBN-10
                            ' check character, and that core goes to ISBN_13 before the %
                            ' wrapping.
                            SearchKey(0).SearchItemFrom = "%" & ISBN_13(SearchKey(0).SearchItemFrom) & "%"
                        ElseIf SearchKey(0).SearchItemFrom.Length = 12 Then
                            'ISBNが12桁の場合
                            SearchKey(0).SearchItemFrom = "%" & ISBN_13(SearchKey(0).SearchItemFrom) & "%"
                        ElseIf SearchKey(0).SearchItemFrom.Length = 13 Then
                            'ISBNが13桁の場合は先頭3桁削除後13桁に再変換
                            SearchKey(0).SearchItemFrom = SearchKey(0).SearchItemFrom.Substring(3, 9)
                            SearchKey(0).SearchItemFrom = "%" & ISBN_13(SearchKey(0).SearchItemFrom) & "%"
                        Else
                            'ISBNが「9桁」または「10桁」または「12桁」または「13桁」でない場合変換しない
                            SearchKey(0).SearchItemFrom = "%" & SearchKey(0).SearchItemFrom & "%"
                        End If
                    Else
                        ' Every free-text item other than ISBN is matched anywhere in the column
                        ' by wrapping the value in % on both sides.
                        SearchKey(0).SearchItemFrom = "%" & SearchKey(0).SearchItemFrom & "%"
                    End If
                    '	1つ目の項目名　like'" & 入力値
                    strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom)
                ' Only a trailing % is added, so under a LIKE comparison "91" becomes "91%",
                ' matching "913" but not "291". The item name is used as the column name as is,
                ' and To is not read.
                Case "分類記号" '文字列比較(前方一致)
                    SearchKey(0).SearchItemFrom = SearchKey(0).SearchItemFrom & "%"
                    '1つ目の項目名　like'" & 入力値 & "'"
                    strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom)
                ' Flag items are renamed to their flag columns. はい/いいえ become 1/0 only in From and
                ' only when From is non-empty, so a To value passes through as typed.
                Case Else
                    '	項目名	[除籍本]	[除籍フラグ]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "除籍本", "除籍フラグ")
                    '	項目名	[不明本]	[不明図書フラグ]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "不明本", "不明図書フラグ")
                    '	項目名	[持ち出し禁止]	[帯出禁止フラグ]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")
                    '	項目名	[バーコード印刷済]	[バーコード印刷済フラグ]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "バーコード印刷済", "バーコード印刷済フラグ")
                    '	項目名	[背ラベル印刷済]	[背ラベル印刷済フラグ]に変換
                    SearchKey(0).SearchItemName = Replace(SearchKey(0).SearchItemName, "背ラベル印刷済", "背ラベル印刷済フラグ")
                    '	($from or $to入力値)	  [はい]は'1'に変換する
                    '	($from or $to入力値)	  [いいえ]は'0'に変換する
                    If Not SearchKey(0).SearchItemFrom = "" Then
                        ' Replace works on substrings, so はい inside a longer From value is also
                        ' turned into 1.
                        SearchKey(0).SearchItemFrom = Replace(SearchKey(0).SearchItemFrom, "はい", "1")
                        SearchKey(0).SearchItemFrom = Replace(SearchKey(0).SearchItemFrom, "いいえ", "0")
                    End If
                    ' With both bounds filled, the two-argument form is used (a range). With only
                    ' one bound, the visibility of cob_start1 decides: when visible, the
                    ' single-argument form is used; otherwise the bound is passed with ">" when
                    ' only From is filled, or "<" when From is empty.
                    If Not SearchKey(0).SearchItemFrom = "" And Not SearchKey(0).SearchItemTo = "" Then
                        strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo)
                    ElseIf Not SearchKey(0).SearchItemFrom = "" Then
                        ' Only the Visible state of cob_start1 is read here, not its selection.
                        ' The form's layout therefore decides which comparison is generated.
                        If cob_start1.Visible = True Then
                            'どこから　時
                            strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom)
                        Else
                            '範囲外　時(開始・終了)
                            strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start1.Visible = True Then
                            strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom)
                        Else
                            strW = SearchKey(0).SearchItemName & ConvWhereCondition(SearchKey(0).SearchItemFrom, SearchKey(0).SearchItemTo, "<")
                        End If
                    End If
                    If SearchKey(0).SearchItemName Like "*日" Then
                        strW = Replace(strW, "''", "'")
                    Else
                        Select Case SearchKey(0).SearchItemName
                            ' Numeric and flag columns have every single quote removed from the
                            ' whole fragment, so the value is compared unquoted. The Case labels
                            ' use the names from before these renames, because the column renames
                            ' below run on the finished fragment text afterwards.
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"
                                '	項目名([登録番号],[除籍番号],[ID],[出版年],[本体価格],[分類],[点検フラグ],[不明図書フラグ],[除籍フラグ],[帯出禁止フラグ],[未点検回数])
                                strW = Replace(strW, "'", "")
                                '＿変換の際に[出版年]=[Ｔ＿図書詳細.版年] に変換
                                strW = Replace(strW, "出版年", "Ｔ＿図書詳細.版年")
                                strW = Replace(strW, "未点検回数", "Ｔ＿図書.不明図書回数")
                                strW = Replace(strW, "登録番号", "Ｔ＿図書.登録番号")
                            ' Size keeps its quotes, and only the column name is changed to the
                            ' format column of Ｔ＿図書詳細.
                            Case "大きさ"
                                '""":"[大きさ]	":"[Ｔ＿図書詳細.判型に変換]	＿変換の際に[大きさ]=[Ｔ＿図書詳細.判型] に変換
                                strW = Replace(strW, "大きさ", "Ｔ＿図書詳細.判型")
                            ' The acceptance amount is compared unquoted against the price column
                            ' of Ｔ＿図書.
                            Case "受入金額"
                                strW = Replace(strW, "'", "")
                                '[受入金額]	[Ｔ＿図書.価格]に変換 受入金額=価格
                                strW = Replace(strW, "受入金額", "Ｔ＿図書.価格")
                            ' Page count loses its quotes, and the column text is written as
                            ' Val([頁数]). The stored value is thus passed through Val before being
                            ' compared with the unquoted number.
                            Case "頁数"
                                strW = Replace(strW, "'", "")
                                strW = Replace(strW, "頁数", "Val([頁数])")
                        End Select
                    End If

            End Select
            ' Parentheses keep each row's own OR list or range grouped before rows are chained by
            ' the joins at the end. The trailing space separates the fragment from the join text
            ' that follows.
            strW1 = "(" & strW & ") "
        End If
        '2行目
        If Not (IsNull(SearchKey(1).SearchItemFrom) = True) Or Not (IsNull(SearchKey(1).SearchItemTo) = True) Then
            'From、To入力条件がある場合
            'テーブル名"."項目名"	项目名"　"入力値
            '[除籍年月日]	[除籍日]に変換
            If SearchKey(1).SearchItemName Like "*日" Then

                '[除籍日]":":"[除籍年月日]	に変換
                If SearchKey(1).SearchItemName = "除籍日" Then
                    SearchKey(1).SearchItemName = "除籍年月日"
                End If
                If SearchKey(1).SearchItemFrom = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(1).SearchItemFrom = "'" & SearchKey(1).SearchItemFrom & "'"
                End If
                ' To is quoted independently of From. A date search with only an end date
                ' therefore has From "" and a quoted To, which selects the "<" form below when
                ' cob_start2 is hidden.
                If SearchKey(1).SearchItemTo = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(1).SearchItemTo = "'" & SearchKey(1).SearchItemTo & "'"
                End If
            End If
            ' The branch is chosen on the item name as it stands after the date rename above.
            Select Case SearchKey(1).SearchItemName
                Case "書名", "書名ヨミ", "副書名"      '文字列比較(部分一致)
                    'テーブル名".":"
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "ヨミ", "かな")
                    '	($from or $to入力値)	入力された文字列,"%"を付加
                    SearchKey(1).SearchItemFrom = "%" & SearchKey(1).SearchItemFrom & "%"
                    'Ｔ＿図書詳細.書名　like'" & 入力値 & "'"
                    '	 or 書名かな like '入力値の全角,半角(カタカナと英字のみ)'
                    strW = "(" & "Ｔ＿図書詳細.書名" & ConvWhereCondition(SearchKey(1).SearchItemFrom) & ") "
                    ' Example: From "%がっこう%" becomes "%ガッコウ%" and then "%ｶﾞｯｺｳ%". In narrow form
                    ' the voiced mark becomes a separate character, so the pattern is longer than
                    ' the input.
                    strW &= "OR (" & "書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 副書名 like '入力値'
                    strW &= "OR (" & "副書名" & ConvWhereCondition(SearchKey(1).SearchItemFrom) & ") "
                    '	 or 副書名かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "副書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 叢書名等 like '入力値'
                    strW &= "OR (" & "叢書名等" & ConvWhereCondition(SearchKey(1).SearchItemFrom) & ") "
                    '	 or 叢書名等かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "叢書名等かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(1).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                ' Rename examples: "内容" becomes "Ｔ＿図書詳細.内容紹介", "付記" becomes "Ｔ＿図書.付記事項", and "出版社"
                ' becomes "Ｔ＿図書詳細.出版社". Because each Replace matches substrings, a new item name
                ' containing one of these words would be rewritten as well.
                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "TRCMARCNO", "件名", "図書記号", "巻冊記号", "別置記号", "任意項目", "出版社", "受入先", "保管場所", "備考"      '文字列比較(部分一致)
                    'テーブル名".":"	
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "叢書名", "叢書名等")
                    '項目名	[内容]	Ｔ＿図書詳細.内容紹介に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    '項目名	[付記]	Ｔ＿図書.付記事項に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "ヨミ", "かな")
                    '項目名	[MARC_NO]	[Ｔ＿図書.ID]に変換 
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")
                    '項目名	[著者名]	Ｔ＿図書詳細.著者名に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "著者名", "Ｔ＿図書詳細.著者名")
                    '項目名	[出版社]	Ｔ＿図書詳細.出版社に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "出版社", "Ｔ＿図書詳細.出版社")
                    ' The test sees the name after the Replace chain above, which leaves "ISBN"
                    ' unchanged. Only From carries the number; To is not read.
                    If SearchKey(1).SearchItemName = "ISBN" Then
                        '	項目名ISBNの場合
                        SearchKey(1).SearchItemFrom = Replace(SearchKey(1).SearchItemFrom, "-", "")
                        If SearchKey(1).SearchItemFrom.Length = 9 Then
                            'ISBNが9桁の場合は13桁に変換
                            SearchKey(1).SearchItemFrom = "%" & ISBN_13(SearchKey(1).SearchItemFrom) & "%"
                        ElseIf SearchKey(1).SearchItemFrom.Length = 10 Then
                            'ISBNが10桁の場合は9桁に変換後13桁に変換
                            SearchKey(1).SearchItemFrom = SearchKey(1).SearchItemFrom.Substring(0, 9)
                            ' The 10-character value was already cut to nine characters on the
                            ' line above, so ISBN_13 gets the same core as in the 9-character
                            ' branch.
                            SearchKey(1).SearchItemFrom = "%" & ISBN_13(SearchKey(1).SearchItemFrom) & "%"
                        ElseIf SearchKey(1).SearchItemFrom.Length = 12 Then
                            'ISBNが12桁の場合
                            SearchKey(1).SearchItemFrom = "%" & ISBN_13(SearchKey(1).SearchItemFrom) & "%"
                        ElseIf SearchKey(1).SearchItemFrom.Length = 13 Then
                            'ISBNが13桁の場合は先頭3桁削除後13桁に再変換
                            SearchKey(1).SearchItemFrom = SearchKey(1).SearchItemFrom.Substring(3, 9)
                            SearchKey(1).SearchItemFrom = "%" & ISBN_13(SearchKey(1).SearchItemFrom) & "%"
                        Else
                            'ISBNが「9桁」または「10桁」または「12桁」または「13桁」でない場合変換しない
                            SearchKey(1).SearchItemFrom = "%" & SearchKey(1).SearchItemFrom & "%"
                        End If
                    Else
                        ' Free-text values here are used exactly as typed, with no katakana or
                        ' width conversion, unlike the title group.
                        SearchKey(1).SearchItemFrom = "%" & SearchKey(1).SearchItemFrom & "%"
                    End If
                    '	1つ目の項目名　like'" & 入力値
                    strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom)
                Case "分類記号" '文字列比較(前方一致)
                    ' Row two prefix match: From "49" becomes "49%", and To is not used.
                    SearchKey(1).SearchItemFrom = SearchKey(1).SearchItemFrom & "%"
                    '1つ目の項目名　like'" & 入力値 & "'"
                    strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom)
                ' Flag renames, はい/いいえ mapping and the choice of comparison form follow the same
                ' order as in row one, with cob_start2 deciding the single-bound form.
                Case Else
                    '	項目名	[除籍本]	[除籍フラグ]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "除籍本", "除籍フラグ")
                    '	項目名	[不明本]	[不明図書フラグ]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "不明本", "不明図書フラグ")
                    '	項目名	[持ち出し禁止]	[帯出禁止フラグ]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")
                    '	項目名	[バーコード印刷済]	[バーコード印刷済フラグ]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "バーコード印刷済", "バーコード印刷済フラグ")
                    '	項目名	[背ラベル印刷済]	[背ラベル印刷済フラグ]に変換
                    SearchKey(1).SearchItemName = Replace(SearchKey(1).SearchItemName, "背ラベル印刷済", "背ラベル印刷済フラグ")
                    '	($from or $to入力値)	  [はい]は'1'に変換する
                    '	($from or $to入力値)	  [いいえ]は'0'に変換する
                    If Not SearchKey(1).SearchItemFrom = "" Then
                        SearchKey(1).SearchItemFrom = Replace(SearchKey(1).SearchItemFrom, "はい", "1")
                        SearchKey(1).SearchItemFrom = Replace(SearchKey(1).SearchItemFrom, "いいえ", "0")
                    End If
                    If Not SearchKey(1).SearchItemFrom = "" And Not SearchKey(1).SearchItemTo = "" Then
                        strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo)
                    ElseIf Not SearchKey(1).SearchItemFrom = "" Then
                        If cob_start2.Visible = True Then
                            'どこから　時
                            strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom)
                        Else
                            strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start2.Visible = True Then
                            '範囲外　時(開始・終了)
                            strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom)
                        Else
                            strW = SearchKey(1).SearchItemName & ConvWhereCondition(SearchKey(1).SearchItemFrom, SearchKey(1).SearchItemTo, "<")
                        End If
                    End If
                    If SearchKey(1).SearchItemName Like "*日" Then
                        strW = Replace(strW, "''", "'")
                    Else
                        Select Case SearchKey(1).SearchItemName
                            ' The flag names here are the ones produced at the top of Case Else,
                            ' such as 除籍本 → 除籍フラグ. A new flag item needs both its rename and an
                            ' entry in this list.
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"
                                '	項目名([登録番号],[除籍番号],[ID],[出版年],[本体価格],[分類],[点検フラグ],[不明図書フラグ],[除籍フラグ],[帯出禁止フラグ],[未点検回数])
                                strW = Replace(strW, "'", "")
                                '＿変換の際に[出版年]=[Ｔ＿図書詳細.版年] に変換
                                strW = Replace(strW, "出版年", "Ｔ＿図書詳細.版年")
                                strW = Replace(strW, "未点検回数", "Ｔ＿図書.不明図書回数")
                                strW = Replace(strW, "登録番号", "Ｔ＿図書.登録番号")
                            Case "大きさ"
                                '""":"[大きさ]	":"[Ｔ＿図書詳細.判型に変換]	＿変換の際に[大きさ]=[Ｔ＿図書詳細.判型] に変換
                                strW = Replace(strW, "大きさ", "Ｔ＿図書詳細.判型")
                            Case "受入金額"
                                strW = Replace(strW, "'", "")
                                '[受入金額]	[Ｔ＿図書.価格]に変換 受入金額=価格
                                strW = Replace(strW, "受入金額", "Ｔ＿図書.価格")
                            ' Quotes are stripped before Val([頁数]) is substituted, so the brackets
                            ' and parentheses it adds are not touched by the removal.
                            Case "頁数"
                                strW = Replace(strW, "'", "")
                                strW = Replace(strW, "頁数", "Val([頁数])")
                        End Select
                    End If

            End Select
            ' strW2 stays "" when row two had no input. The joining step tests this to decide
            ' whether row one needs its join.
            strW2 = "(" & strW & ") "
        End If
        '3行目
        If Not (IsNull(SearchKey(2).SearchItemFrom) = True) Or Not (IsNull(SearchKey(2).SearchItemTo) = True) Then
            'From、To入力条件がある場合
            'テーブル名"."項目名"	项目名"　"入力値
            '[除籍年月日]	[除籍日]に変換
            If SearchKey(2).SearchItemName Like "*日" Then

                '[除籍日]":":"[除籍年月日]	に変換
                If SearchKey(2).SearchItemName = "除籍日" Then
                    ' Row three's date rename. Empty bounds are again left unquoted so the ""
                    ' tests in Case Else still work.
                    SearchKey(2).SearchItemName = "除籍年月日"
                End If
                If SearchKey(2).SearchItemFrom = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(2).SearchItemFrom = "'" & SearchKey(2).SearchItemFrom & "'"
                End If
                If SearchKey(2).SearchItemTo = "" Then
                Else
                    '	日付の場合は' 'を付加
                    SearchKey(2).SearchItemTo = "'" & SearchKey(2).SearchItemTo & "'"
                End If
            End If
            ' The same four-way split as rows one and two, applied to SearchKey(2).
            Select Case SearchKey(2).SearchItemName
                Case "書名", "書名ヨミ", "副書名"      '文字列比較(部分一致)
                    'テーブル名".":"
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "ヨミ", "かな")
                    '	($from or $to入力値)	入力された文字列,"%"を付加
                    SearchKey(2).SearchItemFrom = "%" & SearchKey(2).SearchItemFrom & "%"
                    'Ｔ＿図書詳細.書名　like'" & 入力値 & "'"
                    '	 or 書名かな like '入力値の全角,半角(カタカナと英字のみ)'
                    strW = "(" & "Ｔ＿図書詳細.書名" & ConvWhereCondition(SearchKey(2).SearchItemFrom) & ") "
                    ' Input already in katakana is still narrowed: "%カタカナ%" becomes "%ｶﾀｶﾅ%".
                    ' Full-width Latin letters are also narrowed by VbStrConv.Narrow.
                    strW &= "OR (" & "書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 副書名 like '入力値'
                    strW &= "OR (" & "副書名" & ConvWhereCondition(SearchKey(2).SearchItemFrom) & ") "
                    '	 or 副書名かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "副書名かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                    '	 or 叢書名等 like '入力値'
                    strW &= "OR (" & "叢書名等" & ConvWhereCondition(SearchKey(2).SearchItemFrom) & ") "
                    '	 or 叢書名等かな like '入力値の全角,半角(カタカナのみ)
                    strW &= "OR (" & "叢書名等かな" & ConvWhereCondition(StrConv(StrConv(SearchKey(2).SearchItemFrom, VbStrConv.Katakana), VbStrConv.Narrow)) & ") "
                ' Here 付記 maps to a column of Ｔ＿図書, while 内容, 著者名 and 出版社 map to Ｔ＿図書詳細. A
                ' fragment may therefore reference either table, and the query using it must
                ' provide both.
                Case "著者名", "著者名ヨミ", "内容", "付記", "ISBN", "TRCMARCNO", "件名", "図書記号", "巻冊記号", "別置記号", "任意項目", "出版社", "受入先", "保管場所", "備考"      '文字列比較(部分一致)
                    'テーブル名".":"	
                    '項目名	[書名]	Ｔ＿図書詳細.書名に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "書名", "Ｔ＿図書詳細.書名")
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "叢書名", "叢書名等")
                    '項目名	[内容]	Ｔ＿図書詳細.内容紹介に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "内容", "Ｔ＿図書詳細.内容紹介")
                    '項目名	[付記]	Ｔ＿図書.付記事項に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "付記", "Ｔ＿図書.付記事項")
                    '項目名	[書名ヨミ]	[書名かな]に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "ヨミ", "かな")
                    '項目名	[MARC_NO]	[Ｔ＿図書.ID]に変換 
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "MARC_NO", "Ｔ＿図書.ID")
                    '項目名	[著者名]	Ｔ＿図書詳細.著者名に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "著者名", "Ｔ＿図書詳細.著者名")
                    '項目名	[出版社]	Ｔ＿図書詳細.出版社に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "出版社", "Ｔ＿図書詳細.出版社")
                    ' Hyphen removal and the length cases below mirror rows one and two, so an
                    ' ISBN typed with or without hyphens yields the same pattern.
                    If SearchKey(2).SearchItemName = "ISBN" Then
                        '	項目名ISBNの場合
                        SearchKey(2).SearchItemFrom = Replace(SearchKey(2).SearchItemFrom, "-", "")
                        If SearchKey(2).SearchItemFrom.Length = 9 Then
                            'ISBNが9桁の場合は13桁に変換
                            SearchKey(2).SearchItemFrom = "%" & ISBN_13(SearchKey(2).SearchItemFrom) & "%"
                        ElseIf SearchKey(2).SearchItemFrom.Length = 10 Then
                            'ISBNが10桁の場合は9桁に変換後13桁に変換
                            SearchKey(2).SearchItemFrom = SearchKey(2).SearchItemFrom.Substring(0, 9)
                            SearchKey(2).SearchItemFrom = "%" & ISBN_13(SearchKey(2).SearchItemFrom) & "%"
                        ElseIf SearchKey(2).SearchItemFrom.Length = 12 Then
                            'ISBNが12桁の場合
                            SearchKey(2).SearchItemFrom = "%" & ISBN_13(SearchKey(2).SearchItemFrom) & "%"
                        ElseIf SearchKey(2).SearchItemFrom.Length = 13 Then
                            'ISBNが13桁の場合は先頭3桁削除後13桁に再変換
                            SearchKey(2).SearchItemFrom = SearchKey(2).SearchItemFrom.Substring(3, 9)
                            ' In the 13-character case, the first three characters and the final
                            ' check character are dropped, leaving nine characters for ISBN_13.
                            SearchKey(2).SearchItemFrom = "%" & ISBN_13(SearchKey(2).SearchItemFrom) & "%"
                        Else
                            '　ISBNが「9桁」または「10桁」または「12桁」または「13桁」でない場合
                            SearchKey(2).SearchItemFrom = "%" & SearchKey(2).SearchItemFrom & "%"
                        End If
                    Else
                        SearchKey(2).SearchItemFrom = "%" & SearchKey(2).SearchItemFrom & "%"
                    End If
                    '	1つ目の項目名　like'" & 入力値
                    strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom)
                Case "分類記号" '文字列比較(前方一致)
                    ' Row three prefix match; a From of "" becomes just "%".
                    SearchKey(2).SearchItemFrom = SearchKey(2).SearchItemFrom & "%"
                    '1つ目の項目名　like'" & 入力値 & "'"
                    strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom)
                ' The はい/いいえ mapping runs after the renames but before the comparison form is
                ' chosen, so a From of "はい" counts as filled and is sent as "1".
                Case Else
                    '	項目名	[除籍本]	[除籍フラグ]に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "除籍本", "除籍フラグ")
                    '	項目名	[不明本]	[不明図書フラグ]に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "不明本", "不明図書フラグ")
                    '	項目名	[持ち出し禁止]	[帯出禁止フラグ]に変換
                    SearchKey(2).SearchItemName = Replace(SearchKey(2).SearchItemName, "持ち出し禁止", "帯出禁止フラグ")
                    '	($from or $to入力値)	  [はい]は'1'に変換する
                    '	($from or $to入力値)	  [いいえ]は'0'に変換する
                    If Not SearchKey(2).SearchItemFrom = "" Then
                        SearchKey(2).SearchItemFrom = Replace(SearchKey(2).SearchItemFrom, "はい", "1")
                        SearchKey(2).SearchItemFrom = Replace(SearchKey(2).SearchItemFrom, "いいえ", "0")
                    End If
                    ' VB's And evaluates both sides. With From "1" and To "", the ElseIf path is
                    ' taken, and cob_start3 then chooses between the single-argument form and the
                    ' ">" form.
                    If Not SearchKey(2).SearchItemFrom = "" And Not SearchKey(2).SearchItemTo = "" Then
                        strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo)
                    ElseIf Not SearchKey(2).SearchItemFrom = "" Then
                        ' Only Visible is checked; the control's selected value plays no part in
                        ' the generated text.
                        If cob_start3.Visible = True Then
                            'どこから　時
                            strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom)
                        Else
                            strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo, ">")
                        End If
                    Else
                        If cob_start3.Visible = True Then
                            '範囲外　時(開始・終了)
                            strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom)
                        Else
                            strW = SearchKey(2).SearchItemName & ConvWhereCondition(SearchKey(2).SearchItemFrom, SearchKey(2).SearchItemTo, "<")
                        End If
                    End If
                    ' Date items skip the numeric handling below and keep their single quotes,
                    ' with doubled quotes collapsed to one.
                    If SearchKey(2).SearchItemName Like "*日" Then
                        strW = Replace(strW, "''", "'")
                    Else
                        Select Case SearchKey(2).SearchItemName
                            ' After quote removal, only 出版年, 未点検回数 and 登録番号 get new column names;
                            ' the other listed items keep the item name as the column.
                            Case "登録番号", "除籍番号", "ID", "出版年", "本体価格", "分類", "点検フラグ", "不明図書フラグ", "除籍フラグ", "帯出禁止フラグ", "未点検回数", "バーコード印刷済フラグ", "背ラベル印刷済フラグ"
                                '	項目名([登録番号],[除籍番号],[ID],[出版年],[本体価格],[分類],[点検フラグ],[不明図書フラグ],[除籍フラグ],[帯出禁止フラグ],[未点検回数])
                                strW = Replace(strW, "'", "")
                                '＿変換の際に[出版年]=[Ｔ＿図書詳細.版年] に変換
                                strW = Replace(strW, "出版年", "Ｔ＿図書詳細.版年")
                                strW = Replace(strW, "未点検回数", "Ｔ＿図書.不明図書回数")
                                strW = Replace(strW, "登録番号", "Ｔ＿図書.登録番号")
                            Case "大きさ"
                                '""":"[大きさ]	":"[Ｔ＿図書詳細.判型に変換]	＿変換の際に[大きさ]=[Ｔ＿図書詳細.判型] に変換
                                strW = Replace(strW, "大きさ", "Ｔ＿図書詳細.判型")
                            Case "受入金額"
                                strW = Replace(strW, "'", "")
                                '[受入金額]	[Ｔ＿図書.価格]に変換 受入金額=価格
                                strW = Replace(strW, "受入金額", "Ｔ＿図書.価格")
                            Case "頁数"
                                strW = Replace(strW, "'", "")
                                strW = Replace(strW, "頁数", "Val([頁数])")
                        End Select
                    End If

            End Select
            ' Wrapped like the other rows, so a fragment X becomes "(X) ".
            strW3 = "(" & strW & ") "
        End If
        'WHERE句に上記項目があれば追加する
        '1行目
        If Not (strW1 = "") Then
            ' Row one's join is appended only when a later row exists, so a lone row gives no
            ' dangling join. With rows one and three filled, the result is strW1 &
            ' SearchKey(0).SearchItemJoin & strW3, so row one's join links directly to row three.
            If (Not (strW2 = "") Or Not (strW3 = "")) Then
                SqlWhere = strW1 & SearchKey(0).SearchItemJoin
            Else
                SqlWhere = strW1
            End If
        End If
        '2行目
        If Not (strW2 = "") Then
            If Not (strW3 = "") Then
                ' Row two's join is used only when row three follows. With row one empty, the
                ' result starts with strW2 and no leading join.
                SqlWhere = SqlWhere & strW2 & SearchKey(1).SearchItemJoin
            Else
                SqlWhere = SqlWhere & strW2
            End If
        End If
        '3行目
        If Not (strW3 = "") Then
            ' Row three never adds a join, so the result ends with the last fragment's trailing
            ' space and contains no WHERE keyword.
            SqlWhere = SqlWhere & strW3
        End If

    End Function
#End Region

End Class
