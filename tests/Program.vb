Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Runs the program's forms as the program does, against the SQL Server stand-in started on a free
''' port. Each test names its own database, which the stand-in creates from the schema and the sample
''' rows on first use, so every test starts from the same data.
''' </summary>
Public Module Program

    Private _server As Process
    Private _port As Integer

    Public ReadOnly Property Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>Writes SpJrConfig.xml beside the program: the shipped one with the given elements changed.</summary>
    Public Sub Configure(ByVal database As String, ParamArray settings() As String)
        StartServer()
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(Folder, "..", "..", "src", "SpJrConfig.xml"))
        Dim conn As String = "Data Source=127.0.0.1," & _port & ";Initial Catalog={0};User ID=sa;Password=sa;Pooling=false"
        doc.DocumentElement("ServerConnection").InnerText = String.Format(conn, database)
        doc.DocumentElement("KanendoConnection").InnerText = String.Format(conn, database & "Kanendo")
        For i As Integer = 0 To settings.Length - 1 Step 2
            doc.DocumentElement(settings(i)).InnerText = settings(i + 1)
        Next
        ' Some forms read SpJrConfig.xml with an XmlTextReader they never close (frm_ClassRental's
        ' Load, frm_21_Rental's ReadXml); the file stays open until the reader is collected.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        doc.Save(Path.Combine(Folder, "SpJrConfig.xml"))
    End Sub

    Private Sub StartServer()
        If _server IsNot Nothing Then Return
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        _port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim data As String = Path.Combine(Path.GetTempPath(), "tests-db-" & _port)
        Directory.CreateDirectory(data)
        Dim exe As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "stubs", "SqlServer", "bin", "SqlServer.exe"))
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --data ""{2}"" --schema ""{3}"" --sample ""{4}"" --schema-only Kanendo",
            exe, _port, data, Path.Combine(Folder, "Database", "Schema.sql"), Path.Combine(Folder, "Database", "SampleData.sql")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _server = Process.Start(info)
        Do Until _server.StandardOutput.ReadLine().StartsWith("listening")
        Loop
        ' The runner unloads the tests' application domain at the end; the server goes with it.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() _server.Kill()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() _server.Kill()
    End Sub

    ''' <summary>Runs SQL on the test's database and returns the first column of the first row.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using cn As New SqlClient.SqlConnection(main.MC.Str.GetServerConnection())
            cn.Open()
            Return New SqlClient.SqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The control of that name anywhere on the form.</summary>
    Public Function Find(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).First(), T)
    End Function

    ''' <summary>Lets the form's queued events run.</summary>
    Public Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    ''' <summary>
    ''' Runs an action that may show message boxes; each box is answered with the given result and
    ''' its text is returned, in order.
    ''' </summary>
    Public Function Answering(ByVal action As Action, Optional ByVal result As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                        texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                        f.DialogResult = result
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
            Pump()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' Runs an action that shows a modal form of type T and, once the form shows, runs the handler on
    ''' it from inside the form's message loop; then closes the form if it is still open. Returns the
    ''' form (Nothing if none showed); a failure in the handler is thrown again here. Message boxes
    ''' shown meanwhile are for the handler to answer (Answering, Press).
    ''' </summary>
    Public Function WhenShown(Of T As Form)(ByVal action As Action, ByVal handler As Action(Of T)) As T
        Dim shown As T = Nothing
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                shown = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                If shown Is Nothing Then Return
                timer.Stop()
                Try
                    handler(shown)
                Catch ex As Exception
                    failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                End Try
                If shown.Visible Then shown.Close()
            End Sub
        timer.Start()
        Try
            action()
            Pump()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        ' A form shown with ShowDialog is not disposed when it closes; left to the finalizer, Mono's
        ' layout code fails on its already finalized fonts at the end of the run.
        If shown IsNot Nothing Then shown.Dispose()
        If failure IsNot Nothing Then failure.Throw()
        Return shown
    End Function

    ''' <summary>
    ''' Types the text into the box and leaves it as Enter does (to the next control), so that its
    ''' Validating and Validated handlers run; returns the texts of the message boxes shown.
    ''' </summary>
    Public Function Type(ByVal form As Form, ByVal box As String, ByVal text As String) As List(Of String)
        Dim control As Control = Find(Of Control)(form, box)
        control.Focus()
        control.Text = text
        Return Answering(Sub() form.SelectNextControl(control, True, True, True, True))
    End Function

    ''' <summary>
    ''' Presses a key in the focused control of the form as the keyboard does: first the command and
    ''' dialog keys (PreProcessMessage), then the key-down, character and key-up messages, which reach
    ''' the form first when it has KeyPreview. Returns the texts of the message boxes shown.
    ''' </summary>
    Public Function Press(ByVal form As Form, ByVal key As Keys) As List(Of String)
        Return Answering(Sub() SendKey(form, key))
    End Function

    Private Sub SendKey(ByVal form As Form, ByVal key As Keys)
        Const WM_KEYDOWN As Integer = &H100, WM_KEYUP As Integer = &H101, WM_CHAR As Integer = &H102
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim focused = Function() As Control
                          Dim c As Control = form
                          Do While TypeOf c Is ContainerControl AndAlso CType(c, ContainerControl).ActiveControl IsNot Nothing
                              c = CType(c, ContainerControl).ActiveControl
                          Loop
                          Return c
                      End Function
        Dim send = Sub(target As Control, msg As Integer, param As Integer)
                       Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(param), IntPtr.Zero)
                       If msg = WM_KEYDOWN AndAlso target.PreProcessMessage(m) Then Return
                       wndProc.Invoke(target, New Object() {m})
                   End Sub
        Dim control As Control = focused()
        send(control, WM_KEYDOWN, key)
        Dim ch As Integer = 0
        Select Case key
            Case Keys.Enter, Keys.Escape, Keys.Back, Keys.Space, Keys.D0 To Keys.D9, Keys.A To Keys.Z : ch = key
        End Select
        If ch <> 0 AndAlso Not control.IsDisposed Then send(control, WM_CHAR, ch)
        If Not form.IsDisposed Then send(focused(), WM_KEYUP, key)
    End Sub

    ''' <summary>
    ''' Clicks the left mouse button at a point of the control (client coordinates) as the mouse
    ''' does: button down, then button up, so that the control selects and raises its mouse and click
    ''' events. Returns the texts of the message boxes shown.
    ''' </summary>
    Public Function Click(ByVal control As Control, ByVal at As Drawing.Point) As List(Of String)
        Const WM_LBUTTONDOWN As Integer = &H201, WM_LBUTTONUP As Integer = &H202, MK_LBUTTON As Integer = 1
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim position As New IntPtr((at.Y << 16) Or (at.X And &HFFFF))
        Return Answering(
            Sub()
                wndProc.Invoke(control, New Object() {Message.Create(control.Handle, WM_LBUTTONDOWN, New IntPtr(MK_LBUTTON), position)})
                wndProc.Invoke(control, New Object() {Message.Create(control.Handle, WM_LBUTTONUP, IntPtr.Zero, position)})
            End Sub)
    End Function

    ''' <summary>Starts the program as Main does, without its message loop, and returns the MDI frame.</summary>
    Public Function Start() As main.frm_00_MDI
        Dim frame As New main.frm_00_MDI
        frame.Show()
        Pump()
        Return frame
    End Function

    ''' <summary>Presses a menu button of the main menu and returns the MDI child it opened.</summary>
    Public Function OpenFromMenu(ByVal frame As Form, ByVal button As String) As Form
        Dim menu As Form = frame.MdiChildren.First(Function(f) TypeOf f Is main.frm_01_Main)
        Dim before As Form() = frame.MdiChildren
        Find(Of Button)(menu, button).PerformClick()
        Pump()
        Return frame.MdiChildren.Except(before).Single()
    End Function

End Module
