' Changes a grid's mouse and keyboard handling so clicks select whole rows. OnMouseDown unselects
' the row remembered in lastRowSelected and selects the clicked row; a row-header click also sets
' rowSelecting, which OnMouseMove checks while the left button is held to drop moves over a
' row-resize border. ProcessCmdKey swallows keyboard selection shortcuts, and OnControlAdded
' removes every added child control other than the scrollbars.
Namespace DataGridRowHeaderText
    Public Class MyDataGrid

        ''' <summary>
        ''' Index of the row selected by the last row-header click, or -1 when none is remembered.
        ''' </summary>
        Private lastRowSelected As Integer = -1
        Private rowSelecting As Boolean = False

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
            If Not rowSelecting Or Not ((CType(e.Button, Integer) And MouseButtons.Left) = MouseButtons.Left) Then
                MyBase.OnMouseMove(e)
            Else
                Dim hti As HitTestInfo = HitTest(New Point(e.X, e.Y))
                ' The move is not passed to the base, so dragging across a row border during a row
                ' selection does nothing.
                If hti.Type = HitTestType.RowResize Then

                Else
                    MyBase.OnMouseMove(e)
                End If
            End If

        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            rowSelecting = False
            Dim hti As HitTestInfo = HitTest(e.X, e.Y)
            If hti.Type = HitTestType.Cell Or hti.Type = HitTestType.RowHeader Then
                If lastRowSelected <> -1 Then
                    '前回選択した行を解除する
                    Dim currManager As CurrencyManager = CType(Me.BindingContext(Me.DataSource), CurrencyManager)
                    ' The data source may now have fewer rows: with lastRowSelected 5 and Count 3,
                    ' all selections are reset instead of unselecting row 5.
                    If lastRowSelected < currManager.Count Then
                        UnSelect(lastRowSelected)
                    Else
                        ResetSelection()
                    End If
                End If

                If hti.Type = HitTestType.Cell Then
                    'カーソルを合わせたセルをカレントセルにする
                    '選択行を解除して、カーソルのあるセルのある行を選択する
                    lastRowSelected = -1
                    MyBase.OnMouseDown(e)
                    [Select](hti.Row)
                ElseIf hti.Type = HitTestType.RowHeader Then
                    ' Without Shift the base handles the click; with Shift the base is skipped and
                    ' only CurrentCell moves to the clicked row.
                    If (Control.ModifierKeys And Keys.Shift) = 0 Then
                        MyBase.OnMouseDown(e)
                    Else
                        CurrentCell = New DataGridCell(hti.Row, hti.Column)
                    End If
                    [Select](hti.Row)
                    'SHIFTキーを押しながら行ヘッダーをクリックすると複数選択する
                    lastRowSelected = hti.Row
                    rowSelecting = True
                End If
            Else
                MyBase.OnMouseDown(e)
            End If
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            ' &H100 and &H101 are the Windows key-down and key-up messages; returning True marks
            ' the key as handled so the grid never acts on it.
            If msg.Msg = &H100 Or msg.Msg = &H101 Then
                ' Strips modifiers: Shift+Down arrives as Keys.Shift Or Keys.Down and leaves
                ' Keys.Down here.
                Dim key As Keys = keyData And Keys.KeyCode

                'ShiftとCTRLキーAの上下チェック
                If (keyData And Keys.Shift) = Keys.Shift And (key = Keys.Up Or key = Keys.Down) Then
                    Return True
                End If

                If (keyData And Keys.Shift) = Keys.Shift And (keyData And Keys.Control) = Keys.Control And (key = Keys.Home Or key = Keys.End) Then
                    Return True
                End If

                If (keyData And Keys.Control) = Keys.Control And key = Keys.A Then
                    Return True
                End If

            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
            MyBase.OnControlAdded(e)
            If Not TypeOf e.Control Is VScrollBar And Not TypeOf e.Control Is HScrollBar Then
                Me.Controls.Remove(e.Control) '不要なコントロールを解放する
            End If
        End Sub
    End Class
End Namespace
