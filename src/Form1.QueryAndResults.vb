Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    '----★
#End Region

    '----★

    '----★

    Private Function BitItem_Select(ByVal psTosyoTBL As String, ByVal psSearchVal As String)
        ' Builds an OR chain that matches the search pattern against four flag columns. The text
        ' accumulates in the function's own return variable, and because no type is declared the
        ' caller gets an Object. psTosyoTBL is joined directly to each column name and psSearchVal
        ' is placed after LIKE unchanged. So the caller passes a prefix that ends in its separator
        ' and a complete quoted pattern: "Ｔ＿図書." and "'%1%'" give "CAST(Ｔ＿図書.除籍フラグ AS CHAR) LIKE
        ' '%1%' OR …". The result has no trailing OR and no enclosing parentheses.
        BitItem_Select = BitItem_Select + "CAST(" + psTosyoTBL + "除籍フラグ AS CHAR) LIKE " + psSearchVal
        BitItem_Select = BitItem_Select + " OR "
        BitItem_Select = BitItem_Select + "CAST(" + psTosyoTBL + "バーコード印刷済フラグ AS CHAR) LIKE " + psSearchVal
        BitItem_Select = BitItem_Select + " OR "
        BitItem_Select = BitItem_Select + "CAST(" + psTosyoTBL + "背ラベル印刷済フラグ AS CHAR) LIKE " + psSearchVal
        BitItem_Select = BitItem_Select + " OR "
        ' In SQL Server, CAST AS CHAR with no length is CHAR(1), so each bit flag becomes '0' or
        ' '1' before the LIKE. A pattern such as '%1%' therefore matches rows where any of these
        ' four flags is set.
        BitItem_Select = BitItem_Select + "CAST(" + psTosyoTBL + "帯出禁止フラグ AS CHAR) LIKE " + psSearchVal
    End Function


    ''' <summary>
    ''' Builds the OR chain over the text columns: the psTosyoTBL columns, then the psSyosaiTBL
    ''' columns, an ISBN term only for numeric input, and finally TRCMARCNO and キーワード. The contract
    ''' is the same as BitItem_Select: both prefixes must end in their separator, psSearchVal must
    ''' already be a quoted LIKE pattern, the last term carries no OR, and the untyped return is an
    ''' Object.
    ''' </summary>
    Private Function MojiIem_Select(ByVal psTosyoTBL As String, ByVal psSyosaiTBL As String, ByVal psSearchVal As String)
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "受入先 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "分類記号 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "図書記号 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "巻冊記号 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "請求番号 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "財源 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "保管場所 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "不明理由 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "除籍理由 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "任意項目 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "付記事項 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "注記 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "別置記号 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "媒体種別CD LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "媒体種別 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "分類_T LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psTosyoTBL + "備考 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "著者名 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        ' The かな columns are compared with a converted pattern. Widening and then narrowing turns
        ' every convertible character into its half-width form, so "'%ＡＢ%'" becomes "'%AB%'", and
        ' under a Japanese locale full-width katakana become half-width too. The quotes and %
        ' survive both conversions, while the other columns use the pattern as typed.
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "著者名かな LIKE " + StrConv(StrConv(psSearchVal, vbWide), vbNarrow)
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "書名 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "書名かな LIKE " + StrConv(StrConv(psSearchVal, vbWide), vbNarrow)
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "副書名 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "副書名かな LIKE " + StrConv(StrConv(psSearchVal, vbWide), vbNarrow)
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "叢書名等 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "叢書名等かな LIKE " + StrConv(StrConv(psSearchVal, vbWide), vbNarrow)
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "出版社 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "頁数 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "内容紹介 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "件名 LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        ' Derives a bare digit string for the ISBN term by removing the quotes and % that make
        ' psSearchVal a pattern, along with hyphens. For example, "'%978-4-06%'" becomes "978406".
        Dim psSearchVal2 As String = Replace(psSearchVal, "'", "", 1, -1, CompareMethod.Binary)
        psSearchVal2 = Replace(psSearchVal2, "%", "", 1, -1, CompareMethod.Binary)
        psSearchVal2 = Replace(psSearchVal2, "-", "", 1, -1, CompareMethod.Binary)
        ' The on-screen keys type full-width digits; ISBN_13 reads half-width ones.
        psSearchVal2 = StrConv(psSearchVal2, vbNarrow)
        ' The ISBN term is added only when the cleaned value is numeric; otherwise the chain goes
        ' straight on to TRCMARCNO.
        If IsNumeric(StrConv(psSearchVal2, vbNarrow)) = True Then
            ' Lengths are counted after cleaning. 9 or 12 digits go to ISBN_13 unchanged. With 10
            ' digits the last digit is dropped. With 13 digits only positions 4 to 12 are kept, so
            ' the leading three digits and the last one are dropped and ISBN_13 adds 978 back. Any
            ' other length is matched as plain digits, e.g. "4061" becomes "'%4061%'".
            Select Case psSearchVal2.Length
                Case 9, 12
                    psSearchVal2 = "'%" + ISBN_13(psSearchVal2) + "%'"
                Case 10
                    psSearchVal2 = psSearchVal2.Substring(0, 9)
                    psSearchVal2 = "'%" + ISBN_13(psSearchVal2) + "%'"
                Case 13
                    psSearchVal2 = psSearchVal2.Substring(3, 9)
                    psSearchVal2 = "'%" + ISBN_13(psSearchVal2) + "%'"
                Case Else
                    psSearchVal2 = "'%" + psSearchVal2 + "%'"
            End Select
            ' The hyphenated form from ISBN_13 is wrapped in % on both sides, so this term matches
            ' only ISBN values that contain that exact hyphenated text. The appended OR links it
            ' to the TRCMARCNO term.
            MojiIem_Select = MojiIem_Select + psSyosaiTBL + "ISBN LIKE " + psSearchVal2
            MojiIem_Select = MojiIem_Select + " OR "
        End If
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "TRCMARCNO LIKE " + psSearchVal
        MojiIem_Select = MojiIem_Select + " OR "
        MojiIem_Select = MojiIem_Select + psSyosaiTBL + "キーワード LIKE " + psSearchVal
    End Function

    ''' <summary>
    ''' Turns a 9- or 12-digit body into a hyphenated ISBN-13 with its check digit. Digits at even
    ''' indexes get weight 1 and digits at odd indexes get weight 3. The check digit is 10 minus the
    ''' last digit of the sum, or 0 when that digit is 0. Example: "406123456" becomes
    ''' "978406123456"; the weight-1 digits give 9+8+0+1+3+5=26, the weight-3 digits give
    ''' (7+4+6+2+4+6)×3=87, the sum is 113, its last digit is 3, the check digit is 7, and the
    ''' result is "978-4-061234-56-7".
    ''' </summary>
    Private Function ISBN_13(ByVal Moto As String) As String
        ' Every length except 12 gets the prefix, so callers must pass exactly 9 or 12 digits. A
        ' shorter value makes the Substring calls below throw, and a non-digit makes CInt throw.
        If Len(Moto) <> 12 Then
            Moto = "978" + Moto
        End If
        Dim Kisu1 As Integer = CInt(Moto.Substring(0, 1))
        Dim Gusu1 As Integer = CInt(Moto.Substring(1, 1))
        Dim Kisu2 As Integer = CInt(Moto.Substring(2, 1))
        Dim Gusu2 As Integer = CInt(Moto.Substring(3, 1))
        Dim Kisu3 As Integer = CInt(Moto.Substring(4, 1))
        Dim Gusu3 As Integer = CInt(Moto.Substring(5, 1))
        Dim Kisu4 As Integer = CInt(Moto.Substring(6, 1))
        Dim Gusu4 As Integer = CInt(Moto.Substring(7, 1))
        Dim Kisu5 As Integer = CInt(Moto.Substring(8, 1))
        Dim Gusu5 As Integer = CInt(Moto.Substring(9, 1))
        Dim Kisu6 As Integer = CInt(Moto.Substring(10, 1))
        Dim Gusu6 As Integer = CInt(Moto.Substring(11, 1))
        Dim Goukei1, Goukei2 As Integer
        Goukei1 = Kisu1 + Kisu2 + Kisu3 + Kisu4 + Kisu5 + Kisu6
        Goukei1 = Goukei1 * 1
        Goukei2 = Gusu1 + Gusu2 + Gusu3 + Gusu4 + Gusu5 + Gusu6
        Goukei2 = Goukei2 * 3
        Dim Goukeidayo As String = CType(Goukei1 + Goukei2, String)
        Dim GoukeiHantei As String
        ' The sum is at most 6×9 + 6×9×3 = 216, so it has one to three digits. Each case takes the
        ' last character, which is the sum modulo 10.
        Select Case Goukeidayo.Length
            Case 1
                GoukeiHantei = Goukeidayo
            Case 2
                GoukeiHantei = Goukeidayo.Substring(1, 1)
            Case 3
                GoukeiHantei = Goukeidayo.Substring(2, 1)
            Case 4
                GoukeiHantei = Goukeidayo.Substring(3, 1)
            Case 5
                GoukeiHantei = Goukeidayo.Substring(4, 1)
        End Select
        ' A last digit of 0 maps to 0 rather than 10, which keeps the check digit to a single
        ' character.
        If CType(GoukeiHantei, Double) <> 0 Then
            GoukeiHantei = CType((10 - CType(GoukeiHantei, Double)), String)
        Else
            GoukeiHantei = CType(0, String)
        End If
        ' The hyphens sit at fixed positions (3, 1, 6 and 2 digits, then the check digit),
        ' whatever the real group and publisher lengths are.
        Dim ISBN10_1, ISBN10_2, ISBN10_3, ISBN10_4 As String
        ISBN10_1 = Moto.Substring(0, 3)
        ISBN10_2 = Moto.Substring(3, 1)
        ISBN10_3 = Moto.Substring(4, 6)
        ISBN10_4 = Moto.Substring(10, 2)

        Return ISBN10_1 + "-" + ISBN10_2 + "-" + ISBN10_3 + "-" + ISBN10_4 + "-" + GoukeiHantei
    End Function


    ''' <summary>
    ''' Rebuilds the search grid in stages. It reads sort keys from the settings XML into an ORDER
    ''' BY and the three sort combos, then builds a grouped SELECT with an icon path per book and
    ''' appends sWhere. It fills dtSet's 検索 table and binds Grid_Search to it. sWhere is placed
    ''' after WHERE unchanged, so it must be valid SQL over the joined Ｔ＿図書, Ｔ＿図書詳細 and Ｑ＿貸出可能冊数.
    ''' </summary>
    Private Function CreateGrid_editingList(ByVal sWhere As String) As Long
        '処理の開始ポイント
        Dim cn As New SqlConnection
        Dim cnm As New SqlCommand

        '並び順の項目番号（1から）
        Dim udFLD As Integer
        ' udFLD tracks which sort key is being read. The first key starts the ORDER BY; later keys
        ' are appended after a comma and fill the second and third combos.
        udFLD = 1
        '-------------------------------------------------------------------------------
        '機能：対象となるデータを検索し、結果をデータセットに返します。
        '-------------------------------------------------------------------------------
        Try
            'データグリッドテーブルを初期化
            tblSearch.Rows.Clear()
            ' The column layout is defined only while the table has no columns, so later calls
            ' reuse the existing schema.
            If tblSearch.Columns.Count = 0 Then
                tblSearch.Clear()
                tblSearch.Columns.Clear()
                tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
                tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
                tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
                tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
                tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
                tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
                tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))
            End If

            '検索処理に関連するSQLを構築
            Dim SQLOptionn As String = ""

            Dim SEARCHCMD As String

            Dim xmlRD As XmlTextReader

            Dim HANTEI As String
            Dim strXML As String
            Dim m_PREFIX As String
            Dim FLDNAME As String

            '-------------------------------------------------------------------------------
            '機能：
            '   環境設定データを読み込みＸＭＬファイルの並び順の情報を取得
            '-------------------------------------------------------------------------------
            GroupBox1.Visible = True
            cob_Narabi1.Visible = True
            cob_Narabi2.Visible = True
            cob_Narabi3.Visible = True
            ' Without the settings file no ORDER BY is added, and the combos keep whatever text
            ' they had. Each Personal1 element, in document order, supplies one sort column. 請求番号
            ' is qualified with Ｔ＿図書 and every other name with Ｔ＿図書詳細. A name used here must also
            ' appear in the GROUP BY list below.
            If System.IO.File.Exists(KensakuFILENAME) = True Then
                xmlRD = New XmlTextReader(KensakuFILENAME)
                With xmlRD
                    While .Read()
                        FLDNAME = .LocalName
                        If FLDNAME = "Personal1" Then
                            HANTEI = .ReadString()
                            If HANTEI = "請求番号" Then
                                m_PREFIX = "Ｔ＿図書."
                            Else
                                m_PREFIX = "Ｔ＿図書詳細."
                            End If
                            '-------------------------------------------------------------------------------
                            '機能：
                            '   並び順のSQL文作成
                            '-------------------------------------------------------------------------------
                            If udFLD = 1 Then
                                SQLOptionn = SQLOptionn + "ORDER BY " + m_PREFIX + HANTEI
                                strXML = HANTEI
                                ' Stored field names are shown as the labels that CreateComboItem
                                ' offers, and any other name is shown unchanged.
                                ' but_Decision_Click reverses this mapping, so both must stay in
                                ' step.
                                Select Case strXML
                                    Case "書名"
                                        HANTEI = "本のなまえ"
                                    Case "著者名"
                                        HANTEI = "かいたひと"
                                    Case "請求番号"
                                        HANTEI = "ぶんるい"
                                End Select
                                cob_Narabi1.Text = HANTEI
                                udFLD += 1
                            Else
                                SQLOptionn = SQLOptionn + ", " + m_PREFIX + HANTEI
                                strXML = HANTEI
                                Select Case strXML
                                    Case "書名"
                                        HANTEI = "本のなまえ"
                                    Case "著者名"
                                        HANTEI = "かいたひと"
                                    Case "請求番号"
                                        HANTEI = "ぶんるい"
                                End Select
                                ' A fourth or later key still extends the ORDER BY, but no combo
                                ' shows it.
                                Select Case udFLD
                                    Case 2
                                        cob_Narabi2.Text = HANTEI
                                    Case 3
                                        cob_Narabi3.Text = HANTEI
                                End Select
                                udFLD += 1
                            End If

                        End If
                    End While
                    .Close()
                End With
            End If

            ' The adapter is given this connection string, so Fill opens and closes its own
            ' connection.
            Dim SelDB As String = main.MC.Str.GetServerConnection()

            'ご要望でＳＴＥＰ３で予約と表示していたが、背予約サービスも廃止なる。
            '---------------------------------------
            SEARCHCMD = "SELECT " _
                        & "Ｔ＿図書詳細.書名, " & vbCrLf _
                        & "Ｔ＿図書詳細.著者名, " & vbCrLf _
                        & "Ｔ＿図書詳細.出版社, " & vbCrLf
            ' Tested in order, first match wins, the nested CASEs below pick one image path per
            ' row for 詳細. For example, 貸出可能冊数 = 0, 帯出禁止カウント = 2 and 除籍フラグ = 0 skip the first two
            ' tests and give Zoom_3.bmp, which Grid_Search_CurrentCellChanged treats as not
            ' reservable. When Flg_Yoyaku = 1, a 予約 column with the same path for every row is
            ' added first.
            If Flg_Yoyaku = 1 Then
                SEARCHCMD = SEARCHCMD & _
                        "'" + ImagePath + "Zoom.bmp' AS 予約, "  '予約
            End If
            '-------------------------------------------------------------------------------
            SEARCHCMD = SEARCHCMD & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数>0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数=0 And Ｑ＿貸出可能冊数.帯出禁止カウント>0 And Ｔ＿図書.除籍フラグ=1 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom_2.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom_3.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom_4.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｔ＿図書.除籍フラグ=1 AND Ｔ＿図書.不明図書フラグ=0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom_2.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=1 THEN  " & vbCrLf & _
                        "('" + ImagePath + "Zoom_1.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数>0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom.bmp') ELSE " & vbCrLf & _
                    "(CASE WHEN Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN " & vbCrLf & _
                        "('" + ImagePath + "Zoom.bmp') ELSE " & vbCrLf & _
                        "('" + ImagePath + "Zoom_4.bmp')" & vbCrLf & _
                    "end)end)end)end)end)end)end)end) AS 詳細," & vbCrLf & _
                    "Ｔ＿図書詳細.ID, " & vbCrLf & _
                        "Ｑ＿貸出可能冊数.帯出禁止カウント, " & _
                        "Ｑ＿貸出可能冊数.蔵書数, " & vbCrLf & _
                        "Ｔ＿図書.請求番号 " & vbCrLf & _
                        "FROM (Ｔ＿図書 " & vbCrLf & _
                        "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbCrLf & _
                        "INNER JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID " & vbCrLf
            '-------------------------------------------------------------------------------
            If sWhere <> "" Then SEARCHCMD = SEARCHCMD & "WHERE " & sWhere & " "
            '-----------------------------------------------------------------------
            SEARCHCMD = SEARCHCMD & "GROUP BY "
            ' SQL Server requires every non-aggregated column used in SELECT, HAVING or ORDER BY
            ' to appear here. Adding a column to the SELECT, the CASE or the sort keys therefore
            ' means adding it here too. Rows that are identical in every listed column collapse
            ' into one.
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.書名, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.著者名, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.出版社, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｑ＿貸出可能冊数.蔵書数, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｑ＿貸出可能冊数.貸出可能冊数, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｑ＿貸出可能冊数.貸出冊数, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.ID, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｑ＿貸出可能冊数.帯出禁止カウント, "
            '-------------------------------------------------------------------------------
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書.除籍フラグ," & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書.不明図書フラグ," & vbCrLf

            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.書名かな, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書詳細.著者名かな, " & vbCrLf
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書.請求番号 " & vbCrLf
            ' Both flags are grouped columns, so this HAVING filters the groups just as a WHERE
            ' would filter the rows, keeping only rows where both flags are 0.
            SEARCHCMD = SEARCHCMD & "HAVING "
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書.除籍フラグ = 0"
            SEARCHCMD = SEARCHCMD & " AND "
            SEARCHCMD = SEARCHCMD & "Ｔ＿図書.不明図書フラグ = 0"
            '-------------------------------------------------------------------------------
            SEARCHCMD = SEARCHCMD + SQLOptionn
            Dim daResult As New SqlDataAdapter(SEARCHCMD, SelDB)
            ' Fill adds rows to an existing 検索 table rather than replacing it. After the first
            ' search tblSearch is that table, so the Rows.Clear at the top is what stops results
            ' from piling up across searches.
            daResult.Fill(dtSet, "検索")
            tblSearch = dtSet.Tables("検索")
        Catch e As Exception
            ' On any failure the error is shown and the function leaves without rebinding the grid
            ' or setting its caption; Finally still runs after Exit Function.
            MsgBox(e.Message, MsgBoxStyle.OKOnly, "エラー")
            If cn.State <> ConnectionState.Closed Then cn.Close()
            cn.Dispose()
            Exit Function
        Finally
            'データベース接続が開いていれば閉じる
            If cn.State <> ConnectionState.Closed Then cn.Close()
            cn.Dispose()  'オブジェクト開放
        End Try

        'データグリッドに情報を与えます
        Grid_Search.SetDataBinding(dtSet, "検索")
        '総件数表示
        If tblSearch.Rows.Count > 0 Then
            ' "#,###" groups thousands, so 1234 becomes "1,234". The caption starts at row 1, and
            ' Grid_Search_CurrentCellChanged updates it as the current cell moves.
            Grid_Search.CaptionText = "本のかず　-　[ 1 / " + Format(tblSearch.Rows.Count, "#,###") + " ]"
            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
        Else
            ' With no matches, the message is shown, Panel5 and the labels and pictures are
            ' hidden, Panel1 to Panel4, Panel6 and the M_ buttons are shown, and txt_Syomei is
            ' cleared and focused for a new search.
            Grid_Search.CaptionText = "本のかず　-　[なし]"
            MsgBox("じょうけんにあう本は、ありません", MsgBoxStyle.OKOnly, "エラー")
            Panel5.Visible = False
            Panel1.Visible = True
            Panel2.Visible = True
            Panel3.Visible = True
            Panel6.Visible = True
            Panel4.Visible = True
            M_Bre.Visible = True
            M_Bdel.Visible = True
            M_Bsp.Visible = True
            Label4.Visible = False
            Label5.Visible = False
            Label8.Visible = False
            PictureBox4.Visible = False
            PictureBox3.Visible = False
            PictureBox1.Visible = False
            txt_Syomei.Text = ""
            txt_Syomei.Focus()
        End If
    End Function

    '------------------------------------------
    'ならびじゅんのコンボボックスに項目を追加する
    '------------------------------------------
    Private Sub CreateComboItem(ByVal Obj As ComboBox)
        ' The blank first item is selected by default and means "no key", because
        ' but_Decision_Click skips empty text. The three labels must match the mappings in
        ' CreateGrid_editingList and but_Decision_Click.
        Obj.Items.Clear()
        Obj.Items.Add("")
        Obj.Items.Add("本のなまえ")
        Obj.Items.Add("かいたひと")
        Obj.Items.Add("ぶんるい")
        Obj.SelectedIndex = 0
    End Sub

    '------------------------------------------
    'きめる：えらんだならびじゅんを NarabikaeKensaku.xml に書いて、さがしなおす
    '------------------------------------------
    Private Sub but_Decision_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Decision.Click
        ' Maps each combo's label back to its column name, skipping blanks and repeats, so the
        ' file holds at most three unique keys in combo order. For example, 本のなまえ, 本のなまえ, ぶんるい
        ' becomes 書名, 請求番号.
        Dim KeyList As New ArrayList
        For Each cob As ComboBox In New ComboBox() {cob_Narabi1, cob_Narabi2, cob_Narabi3}
            Dim FLDNAME As String = Replace(Replace(Replace(cob.Text, "本のなまえ", "書名"), "かいたひと", "著者名"), "ぶんるい", "請求番号")
            If FLDNAME <> "" And Not KeyList.Contains(FLDNAME) Then KeyList.Add(FLDNAME)
        Next

        ' The writer replaces the whole file. With every combo blank it writes only the root
        ' element, and CreateGrid_editingList then builds no ORDER BY. Each key becomes a
        ' Personal1 element, the only element name that reader acts on.
        Dim xmlWR As New XmlTextWriter(KensakuFILENAME, System.Text.Encoding.UTF8)
        xmlWR.Formatting = Formatting.Indented
        xmlWR.WriteStartElement("NarabikaeKensaku")
        For Each FLDNAME As String In KeyList
            xmlWR.WriteElementString("Personal1", FLDNAME)
        Next
        xmlWR.WriteEndElement()
        xmlWR.Close()

        ' The writer is already closed when the search button's handler runs, so the file is
        ' complete by then.
        Call M_Serach_Click(sender, e)
    End Sub

    '------------------------------------------
    'よやく・ないようのれつをクリックしたとき（frm_14_Search とおなじ）
    '------------------------------------------
    Private Sub Grid_Search_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Search.CurrentCellChanged
        ' Before reading the row, this guards against a current row index beyond the table, such
        ' as the grid's empty append row.
        If tblSearch.Rows.Count <= Grid_Search.CurrentCell.RowNumber Then Exit Sub
        Dim Row As DataRow = tblSearch.Rows(Grid_Search.CurrentCell.RowNumber)
        ' For example, on the third of 25 rows the caption shows "[ 3 / 25 ] " followed by the 書名.
        Grid_Search.CaptionText = "本のかず　-　[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " & CStr(Row.Item("書名"))

        ' The clicked column is identified by the mapping name of tblStyle's column style at that
        ' index, so the action relies on the style's column order matching the grid.
        Select Case tblStyle.GridColumnStyles(Grid_Search.CurrentCell.ColumnNumber).MappingName
            Case "予約"
                ' The icon path chosen by the SQL CASE decides the outcome. Zoom_1, Zoom_2 and
                ' Zoom_3 refuse the reservation, and any other path, including Zoom.bmp and
                ' Zoom_4.bmp, opens the reservation dialog for the row's ID.
                If InStr(Row.Item("詳細"), "Zoom_3.bmp") > 0 Or InStr(Row.Item("詳細"), "Zoom_2.bmp") > 0 Or InStr(Row.Item("詳細"), "Zoom_1.bmp") > 0 Then
                    MessageBox.Show("よやくできません。", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Dim frm2 As New frm_Etc_Yoyaku
                    frm2.OwnerFormName = Me.Name
                    frm2.txt_BookID = CStr(Row.Item("ID"))
                    frm2.lbl_BookCode.Text = "蔵書番号"
                    frm2.lbl_BookCode1.Text = CStr(Row.Item("ID"))
                    frm2.ShowDialog()
                End If
            Case "詳細"
                Dim frm3 As New frm_Etc_BookID_Detail
                frm3.OwnerFormName = Me.Name
                frm3.txt_BookID = CStr(Row.Item("ID"))
                frm3.ShowDialog()
            ' Any other column leaves before the cell is moved back, so ordinary cells stay where
            ' the user clicked.
            Case Else
                Exit Sub
        End Select

        ' CurrentCellChanged only fires on a change. Parking on column 0 lets the next click
        ' on the same icon fire it again.
        ' Mono's grid ignores a move made while it raises this event; the move is posted to run after it.
        Grid_Search.BeginInvoke(New MethodInvoker(Sub() Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 0)))
    End Sub

    'もどる
    Private Sub M_Button51_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_Button51.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' 全レコード取得: reads the matching books with the progress window, as frm_13_Search.getData does
    ''' with its Access-style SQL; this screen's database is SQL Server.
    ''' </summary>
    Private Function getData(ByVal sWhere As String) As Integer
        ' LEFT JOIN keeps Ｔ＿図書 rows that have no Ｔ＿図書詳細 row. Their detail columns are NULL, so
        ' LIKE terms on those columns in sWhere do not match them.
        Dim SQL As String = "SELECT Ｔ＿図書.登録番号 FROM Ｔ＿図書 LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        ' With an empty sWhere only the 除籍フラグ test remains; otherwise sWhere comes first and is
        ' joined to that test with "and".
        SQL &= If(sWhere <> "", "WHERE " & sWhere & " and ", "WHERE ") & "Ｔ＿図書.除籍フラグ= 0 "
        Return frm_13_Search.ReadData(SQL, Connection, Rec_Count)
    End Function

End Class
