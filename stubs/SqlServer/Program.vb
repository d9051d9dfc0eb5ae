' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' A TCP server on 127.0.0.1 that speaks enough TDS for Mono's System.Data.SqlClient and runs each statement on
' SQLite (Mono.Data.Sqlite). Every result is computed by SQLite from the data.
'   mono SqlServer.exe --port N --data DIR --schema SCHEMA.sql [--sample SAMPLE.sql [--schema-only SUFFIX]] [--log]
' The database name of the login (Initial Catalog) selects DIR/<name>.db; a new file gets the schema, then the
' sample rows, except a database whose name ends with SUFFIX (the schema only: e.g. an empty previous-years'
' database). --log prints each statement as run on SQLite to stderr.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = 0
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--data" : i += 1 : Database.DataDir = args(i)
                Case "--schema" : i += 1 : Database.SchemaFile = args(i)
                Case "--sample" : i += 1 : Database.SampleFile = args(i)
                Case "--schema-only" : i += 1 : Database.SchemaOnlySuffix = args(i)
                Case "--log" : Database.Log = True
            End Select
        Next
        If port = 0 OrElse Database.DataDir Is Nothing OrElse Database.SchemaFile Is Nothing Then
            Console.Error.WriteLine("usage: mono SqlServer.exe --port N --data DIR --schema SCHEMA.sql [--sample SAMPLE.sql [--schema-only SUFFIX]] [--log]")
            Return 2
        End If
        IO.Directory.CreateDirectory(Database.DataDir)
        SqlFunctions.Register()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on " & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            client.NoDelay = True
            Call New Session(New TdsStream(client.GetStream())).Run()
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.Error.WriteLine("connection failed: " & ex.ToString())
        Finally
            client.Close()
        End Try
    End Sub
End Module

''' <summary>One client connection: PRELOGIN, LOGIN7, then SQL batches, RPCs, transaction requests, attentions.</summary>
Friend Class Session
    Private ReadOnly io As TdsStream
    Private db As Database
    Private transaction As Long

    Public Sub New(io As TdsStream)
        Me.io = io
    End Sub

    Public Sub Run()
        Do
            Dim type As Byte
            Dim msg = io.Read(type)
            If msg Is Nothing Then Return
            Select Case type
                Case &H12 : io.Send(4, Prelogin())
                Case &H10
                    Dim w As New TokenWriter()
                    Dim size = Login(msg, w)
                    io.Send(4, w.ToArray())
                    If db Is Nothing Then Return
                    io.PacketSize = size
                Case &H1 : io.Send(4, Batch(msg))
                Case &H3 : io.Send(4, Rpc(msg))
                Case &HE : io.Send(4, TransactionRequest(msg))
                Case &H6      ' attention: acknowledged once the request before it has been answered whole
                    Dim w As New TokenWriter()
                    w.Done(&HFD, TokenWriter.DoneAttn, 0, 0)
                    io.Send(4, w.ToArray())
                Case Else : Return
            End Select
        Loop
    End Sub

    ''' <summary>PRELOGIN answer: version, ENCRYPTION = not supported, no instance, thread id, no MARS.</summary>
    Private Shared Function Prelogin() As Byte()
        Dim options = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim head As New List(Of Byte), data As New List(Of Byte)
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            head.AddRange({CByte(i), CByte((offset + data.Count) >> 8), CByte((offset + data.Count) And &HFF), 0, CByte(options(i).Length)})
            data.AddRange(options(i))
        Next
        head.Add(&HFF)
        Return head.Concat(data).ToArray()
    End Function

    ''' <summary>LOGIN7: opens the database named by the login (the password is not checked); returns the packet size.</summary>
    Private Function Login(msg As Byte(), w As TokenWriter) As Integer
        Dim size = BitConverter.ToInt32(msg, 8)
        size = If(size = 0, 4096, Math.Max(512, Math.Min(32767, size)))
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), 2 * BitConverter.ToUInt16(msg, 70))
        If name = "" Then name = "master"
        Try
            db = Database.Open(name)
        Catch ex As Exception
            Console.Error.WriteLine($"cannot open database {name}: {ex.Message}")
            w.ErrorToken(New SqlError(4060, $"Cannot open database ""{name}"" requested by the login. The login failed. ({ex.Message})"))
            w.Done(&HFD, TokenWriter.DoneError, 0, 0)
            Return 0
        End Try
        w.EnvChange(1, name, "master")
        w.EnvChange(7, TokenWriter.Collation, New Byte() {})
        w.LoginAck("SQL Server")
        w.EnvChange(4, size.ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
        Return size
    End Function

    ''' <summary>Skips ALL_HEADERS (its first DWORD is its total length).</summary>
    Private Shared Function AfterHeaders(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Function Batch(msg As Byte()) As Byte()
        Dim start = AfterHeaders(msg)
        Return Answer(db.Run(Encoding.Unicode.GetString(msg, start, msg.Length - start), New List(Of Param)), False)
    End Function

    ''' <summary>RPC: sp_executesql (ProcID 10 or by name) with the statement, the declarations, then the values.</summary>
    Private Function Rpc(msg As Byte()) As Byte()
        Dim r As New TdsReader(msg) With {.Pos = AfterHeaders(msg)}
        Dim nameLength = r.U16()
        Dim proc = If(nameLength = &HFFFF, If(r.U16() = 10, "sp_executesql", "#"), r.Chars(nameLength))
        r.U16()    ' option flags
        Dim prms As New List(Of Param)
        While r.Remaining > 0 AndAlso msg(r.Pos) <> &H80 AndAlso msg(r.Pos) <> &HFF
            prms.Add(r.Param())
        End While
        Dim res As BatchResult
        If Not proc.ToLowerInvariant().EndsWith("sp_executesql") OrElse prms.Count = 0 Then
            res = New BatchResult With {.Error = New SqlError(2812, $"Could not find stored procedure '{proc}'.")}
        Else
            res = db.Run(CStr(prms(0).Value), prms.Skip(2).ToList())
        End If
        Return Answer(res, True)
    End Function

    ''' <summary>Each statement's rows and DONE (DONEINPROC inside an RPC), then the error if any, then the final DONE.</summary>
    Private Shared Function Answer(res As BatchResult, inProc As Boolean) As Byte()
        Dim w As New TokenWriter()
        For Each r In res.Results
            If r.Cols IsNot Nothing Then
                w.ColMetadata(r.Cols)
                For Each row In r.Rows : w.Row(r.Cols, row) : Next
            End If
            w.Done(If(inProc, &HFF, &HFD), TokenWriter.DoneMore Or If(r.HasCount, TokenWriter.DoneCount, 0US), r.CurCmd, r.Count)
        Next
        Dim status = If(res.Error Is Nothing, 0US, TokenWriter.DoneError)
        If res.Error IsNot Nothing Then w.ErrorToken(res.Error)
        If inProc Then w.ReturnStatus(If(res.Error Is Nothing, 0, 1))
        w.Done(If(inProc, &HFE, &HFD), status, 0, 0)
        Return w.ToArray()
    End Function

    ''' <summary>Transaction manager request (SqlConnection.BeginTransaction etc.): acknowledged, work is not isolated.</summary>
    Private Function TransactionRequest(msg As Byte()) As Byte()
        Dim w As New TokenWriter()
        Dim current = BitConverter.GetBytes(transaction)
        Select Case BitConverter.ToUInt16(msg, AfterHeaders(msg))
            Case 5    ' begin
                transaction += 1
                w.EnvChange(8, BitConverter.GetBytes(transaction), New Byte() {})
            Case 7 : w.EnvChange(9, New Byte() {}, current)     ' commit
            Case 8 : w.EnvChange(10, New Byte() {}, current)    ' rollback
        End Select
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function
End Class
