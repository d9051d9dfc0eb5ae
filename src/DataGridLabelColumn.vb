''' <summary>
''' Provides DataGridTextBoxColumn variants that take over cell drawing in Paint and, in most of
''' them, adjust Edit. Three of them build the display string the same way (NullText for DBNull,
''' otherwise Strings.Format with the column's Format), map a HorizontalAlignment to a StringFormat,
''' fill the background and draw inside the cell shrunk by _margin. DataGridLabelColumn paints
''' striped rows and hides its edit box, MyDataGridTextBoxColumn recolors cells whose value reads
''' "0", and DataGridImageTextBoxColumn draws the cell value as an image file path with editing
''' turned off.
''' </summary>
Public Class DataGridLabelColumn
    Inherits DataGridTextBoxColumn

    '文字列の寄せを設定するプロパティ
    Private _margin As Point
    ''' <summary>
    ''' Backs TextAlign; its default is HorizontalAlignment.Left, so Paint draws text at the near
    ''' edge until a value is set.
    ''' </summary>
    Private _labelAlign As System.Windows.Forms.HorizontalAlignment
    Private _Label As Label

    ''' <summary>
    ''' Read only by Paint; Edit below centers the hidden text box regardless of this value.
    ''' </summary>
    Public Property TextAlign() As HorizontalAlignment
        Get
            Return _labelAlign
        End Get
        Set(ByVal value As HorizontalAlignment)
            _labelAlign = value
        End Set
    End Property

    Public ReadOnly Property Label As Label
        Get
            Return _Label
        End Get

    End Property

    ''' <summary>
    ''' Lets the base position and fill the edit text box, then hides it, so clicking a cell leaves
    ''' the painted text in view instead of an editable box.
    ''' </summary>
    Protected Overrides Sub Edit(ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible)
        '編集テキストボックスを隠す
        Me.TextBox.Visible = False

        Dim dgts As DataGridTableStyle = Me.DataGridTableStyle
        '文字列を中央揃えにする
        Me.TextBox.TextAlign = HorizontalAlignment.Center


    End Sub

    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, _
    ByVal alignToRight As Boolean)
        ''値を書く文字列を決定する
        Dim str As String = If(IsDBNull(Me.GetColumnValueAtRow(source, rowNum)), Me.NullText, Strings.Format(Me.GetColumnValueAtRow(source, rowNum), Me.Format))
        ''StringFormatの作成
        Dim sf As New System.Drawing.StringFormat()
        ''文字の配置を決定する
        Select Case (Me.TextAlign)
            ' Case Else keeps the StringFormat default alignment of Near.
            Case HorizontalAlignment.Left
                sf.Alignment = System.Drawing.StringAlignment.Near
                Exit Select
            Case HorizontalAlignment.Right
                sf.Alignment = System.Drawing.StringAlignment.Far
                Exit Select
            Case HorizontalAlignment.Center
                sf.Alignment = System.Drawing.StringAlignment.Center
                Exit Select
            Case Else
                Exit Select
        End Select
        ' NoWrap keeps the text on one line, clipped at the rectangle edge rather than wrapped.
        sf.FormatFlags = System.Drawing.StringFormatFlags.NoWrap
        If alignToRight Then
            ' With right-to-left direction, Near alignment places the text at the right edge.
            sf.FormatFlags = sf.FormatFlags Or System.Drawing.StringFormatFlags.DirectionRightToLeft
        End If

        ''背景を塗りつぶす
        If (rowNum Mod 2 = 1) Then
            ' The grid's backBrush is replaced: odd row indexes (1, 3, 5) fill SandyBrown and even
            ' ones (0, 2, 4) fill white, giving striped rows.
            backBrush = System.Drawing.Brushes.SandyBrown
        Else
            backBrush = System.Drawing.Brushes.White
        End If
        g.FillRectangle(backBrush, bounds)

        ''文字列を描く範囲のRectangleF構造体を作成
        Dim stringRect As New System.Drawing.RectangleF(CType(bounds.X, Single), CType(bounds.Y, Single), CType(bounds.Width, Single), CType(bounds.Height, Single))
        ' Inflate with negative values shrinks every side: a margin of (2,1) turns a 100x20 cell
        ' at (0,0) into a 96x18 text area at (2,1). While _margin is (0,0), the area equals the
        ' cell.
        stringRect.Inflate(-Me._margin.X, -Me._margin.Y)

        ''文字列の描画
        g.DrawString(str, Me.DataGridTableStyle.DataGrid.Font, foreBrush, stringRect, sf)

        ' The StringFormat is created on each paint call, so it is disposed here to release its
        ' GDI+ handle.
        sf.Dispose()
    End Sub

End Class

''' <summary>
''' datagridの文字列をテキストを寄せる
''' </summary>
''' <remarks></remarks>
Public Class DataGridTextAlignColumn
    Inherits DataGridTextBoxColumn

    '文字列の寄せを設定するプロパティ
    Private _margin As Point
    ''' <summary>
    ''' Shared by Paint and Edit, so the painted text and the edit box align the same way.
    ''' </summary>
    Private _textAlign As System.Windows.Forms.HorizontalAlignment

    Public Property TextAlign() As HorizontalAlignment
        Get
            Return _textAlign
        End Get
        Set(ByVal value As HorizontalAlignment)
            _textAlign = value
        End Set
    End Property

    Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        ' Unlike the Inflate in Paint, this trims only the right and bottom: a margin of (2,1)
        ' turns a 100x20 box into 98x19 at the same origin.
        bounds.Width = bounds.Width - _margin.X
        bounds.Height = bounds.Height - _margin.Y
        MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible)
        ' Set after the base call so the edit box placed by the base matches the painted
        ' alignment.
        Me.TextBox.TextAlign = Me.TextAlign
    End Sub

    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, _
    ByVal alignToRight As Boolean)
        ''値を書く文字列を決定する
        Dim str As String = If(IsDBNull(Me.GetColumnValueAtRow(source, rowNum)), Me.NullText, Strings.Format(Me.GetColumnValueAtRow(source, rowNum), Me.Format))
        ''StringFormatの作成
        Dim sf As New System.Drawing.StringFormat()
        ''文字の配置を決定する
        Select Case (Me.TextAlign)
            Case HorizontalAlignment.Left
                sf.Alignment = System.Drawing.StringAlignment.Near
                Exit Select
            Case HorizontalAlignment.Right
                sf.Alignment = System.Drawing.StringAlignment.Far
                Exit Select
            Case HorizontalAlignment.Center
                sf.Alignment = System.Drawing.StringAlignment.Center
                Exit Select
            Case Else
                Exit Select
        End Select
        sf.FormatFlags = System.Drawing.StringFormatFlags.NoWrap
        If alignToRight Then
            sf.FormatFlags = sf.FormatFlags Or System.Drawing.StringFormatFlags.DirectionRightToLeft
        End If

        ''背景を塗りつぶす
        g.FillRectangle(backBrush, bounds)

        ''文字列を描く範囲のRectangleF構造体を作成
        Dim stringRect As New System.Drawing.RectangleF(CType(bounds.X, Single), CType(bounds.Y, Single), CType(bounds.Width, Single), CType(bounds.Height, Single))
        stringRect.Inflate(-Me._margin.X, -Me._margin.Y)

        ''文字列の描画
        g.DrawString(str, Me.DataGridTableStyle.DataGrid.Font, foreBrush, stringRect, sf)

        sf.Dispose()
    End Sub

End Class

''' <summary>
''' 背景色を変更するDataGridTextBoxColumn
''' </summary>
''' <remarks></remarks>
Public Class MyDataGridTextBoxColumn
    Inherits DataGridTextBoxColumn

    ''' <summary>
    ''' Swaps to white text on black when the cell value converts to "0", then lets the base draw
    ''' with those brushes. CType also turns a numeric 0 into "0", so text and numeric zeros are
    ''' both highlighted; Nothing and DBNull keep the grid's brushes.
    ''' </summary>
    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, ByVal alignToRight As Boolean)
        Dim obj As Object = MyBase.GetColumnValueAtRow(source, rowNum)
        If obj IsNot Nothing Then
            If Not IsDBNull(obj) Then
                If CType(obj, String) = "0" Then
                    'セルの背景色を変更
                    foreBrush = System.Drawing.Brushes.White
                    backBrush = System.Drawing.Brushes.Black
                End If
            End If
        End If
        MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
    End Sub

End Class

Public Class DataGridTextBoxColumnEx
    Inherits DataGridTextBoxColumn

    '文字列の寄せを設定するプロパティ
    Private _margin As Point
    Private _textAlign As System.Windows.Forms.HorizontalAlignment

    ''' <summary>
    ''' Used only by Edit; Paint below takes its alignment from the inherited Alignment property, so
    ''' the two can differ if only one is set.
    ''' </summary>
    Public Property TextAlign() As HorizontalAlignment
        Get
            Return _textAlign
        End Get
        Set(ByVal value As HorizontalAlignment)
            _textAlign = value
        End Set
    End Property

    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, ByVal alignToRight As Boolean)
        ''値を書く文字列を決定する
        Dim str As String = If(IsDBNull(Me.GetColumnValueAtRow(source, rowNum)), Me.NullText, Strings.Format(Me.GetColumnValueAtRow(source, rowNum), Me.Format))
        ''StringFormatの作成
        Dim sf As New System.Drawing.StringFormat()
        ''文字の配置を決定する
        Select Case (Me.Alignment)
            Case HorizontalAlignment.Left
                sf.Alignment = System.Drawing.StringAlignment.Near
                Exit Select
            Case HorizontalAlignment.Right
                sf.Alignment = System.Drawing.StringAlignment.Far
                Exit Select
            Case HorizontalAlignment.Center
                sf.Alignment = System.Drawing.StringAlignment.Center
                Exit Select
            Case Else
                Exit Select
        End Select
        ' No NoWrap flag is set here, so unlike the other columns long text may wrap inside the
        ' rectangle.
        If alignToRight Then
            sf.FormatFlags = sf.FormatFlags Or System.Drawing.StringFormatFlags.DirectionRightToLeft
        End If

        ''背景を塗りつぶす
        g.FillRectangle(backBrush, bounds)

        ''文字列を描く範囲のRectangleF構造体を作成
        Dim stringRect As New System.Drawing.RectangleF(CType(bounds.X, Single), CType(bounds.Y, Single), CType(bounds.Width, Single), CType(bounds.Height, Single))
        stringRect.Inflate(-Me._margin.X, -Me._margin.Y)

        ''文字列の描画
        g.DrawString(str, Me.DataGridTableStyle.DataGrid.Font, foreBrush, stringRect, sf)

        sf.Dispose()
    End Sub

    Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        ' Trims right and bottom by the margin before the base places the edit box, then aligns
        ' its text by TextAlign.
        bounds.Width = bounds.Width - _margin.X
        bounds.Height = bounds.Height - _margin.Y
        MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible)
        Me.TextBox.TextAlign = Me.TextAlign
    End Sub

End Class

'' <summary>
'' イメージを表示できるTextBoxColumn
'' </summary>
Public Class DataGridImageTextBoxColumn
    Inherits DataGridTextBoxColumn

    '   セルに値域外を描画する関数をオーバーライド
    Protected Overrides Sub Paint(ByVal g As Graphics, _
        ByVal Bounds As Rectangle, ByVal Source As  _
        CurrencyManager, ByVal RowNum As Integer, ByVal  _
        backBrush As Brush, ByVal foreBrush As Brush,  _
        ByVal alignToRight As Boolean)

        Dim bounds2 As Rectangle = Bounds
        'Rectangle オブジェクトを作成するにはオフセットを指定します。
        bounds2.Offset(10, 10)


        '   セルの値を取得します。
        Dim objValue As Object = GetColumnValueAtRow(Source, RowNum)
        ' A Nothing value draws nothing at all, not even the background. DBNull is not Nothing:
        ' Convert.ToString gives an empty string, the Bitmap constructor throws, and the Catch
        ' falls back to normal text painting.
        If Not objValue Is Nothing Then
            Dim strValue As String = Convert.ToString(objValue)

            '   取得した値をファイル名として、画像ファイルを開きます。
            Try
                ' The value is used as an image file path; the image is stretched to the cell
                ' bounds and disposed after each paint, so the file is opened again on every
                ' repaint. Any failure, such as a missing or non-image file, lands in the Catch
                ' and paints the value as text.
                Using img As New Bitmap(strValue)

                    '   画像ファイルを描画します。
                    g.DrawImage(img, Bounds)
                End Using

            Catch ex As Exception
                '   画像が存在しない場合は通常の描画を行います。
                MyBase.Paint(g, Bounds, Source, RowNum, backBrush, foreBrush, alignToRight)
            End Try


        End If
    End Sub

    '   編集モードは使用不可
    Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
    End Sub

End Class
