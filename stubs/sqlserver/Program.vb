' SQL Server stand-in: the program. Reads sqlserver.ini (beside the program, or the path given as its argument),
' listens on 127.0.0.1 at the port it names and serves each client on a thread of its own (Tds.vb).
' With "--script <database> <file>" after the ini it instead creates that database if it is missing, runs the
' T-SQL file in it (with $(DBNAME) replaced by the database's name), prints the errors and exits.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim ini = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "sqlserver.ini"))
        If Not File.Exists(ini) Then
            Console.Error.WriteLine("sqlserver: no " & ini)
            Return 1
        End If
        Dim settings As New TdsSettings()
        For Each line In File.ReadAllLines(ini)
            Dim t = line.Trim()
            If t = "" OrElse t.StartsWith(";") OrElse t.StartsWith("#") OrElse t.StartsWith("[") Then Continue For
            Dim eq = t.IndexOf("="c)
            If eq < 0 Then Continue For
            Dim key = t.Substring(0, eq).Trim().ToLowerInvariant()
            Dim value = t.Substring(eq + 1).Trim()
            Select Case key
                Case "port" : settings.Port = CInt(value)
                Case "user" : settings.User = value
                Case "password" : settings.Password = value
                Case "postgresql" : EngineSession.ConnectionString = value
            End Select
        Next
        If args.Length = 4 AndAlso args(1) = "--script" Then Return Betik(args(2), args(3))
        Dim listener As New TcpListener(IPAddress.Loopback, settings.Port)
        listener.Start()
        Console.WriteLine("sqlserver: listening on 127.0.0.1:" & settings.Port)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim conn As New TdsConnection(client, settings)
            Dim th As New Thread(AddressOf conn.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    Function Betik(database As String, file As String) As Integer
        Dim master = EngineSession.Open("master")
        Dim exists = master.Execute("SELECT name FROM master..sysdatabases WHERE name = @name",
                                    New List(Of SqlParam) From {New SqlParam With {.Name = "@name", .Type = ColType.NVarChar, .Value = database}}, True)
        If exists(0).Rows.Count > 0 Then Return 0
        master.Execute("CREATE DATABASE [" & database.Replace("]", "]]") & "]", New List(Of SqlParam), False)
        Dim errors = 0
        For Each o In EngineSession.Open(database).Execute(IO.File.ReadAllText(file).Replace("$(DBNAME)", database), New List(Of SqlParam), False)
            If o.ErrorMessage IsNot Nothing Then Console.Error.WriteLine("sqlserver: " & o.ErrorMessage) : errors += 1
        Next
        Return If(errors = 0, 0, 1)
    End Function
End Module
