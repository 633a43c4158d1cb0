' SqlServer: a stand-in for Microsoft SQL Server, for running and testing this program here,
' where no SQL Server can be had. It speaks TDS (the SQL Server wire protocol, as Mono's
' System.Data.SqlClient uses it: TDS 7.4, no encryption) on 127.0.0.1 and executes the
' program's T-SQL on SQLite, one file per database (<data>/<name>.db). Nothing is canned:
' every result comes from running the SQL on SQLite, after the few rewrites SQLite needs
' (Translator.vb) and with DECLARE/SET/IF interpreted here (Engine.vb).
'
' Start the server:      mono SqlServer.exe --user sa --password Senha123 --data <folder> [--port 1433]
' Create a database:     mono SqlServer.exe --data <folder> --create BelsaRia --script db/schema.sql
' Other options:         --log <file> (default: stderr), --verbose (log every batch)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Public User As String = "sa"
    Public Password As String = Nothing
    Public Verbose As Boolean = False
    Private logFile As String = Nothing
    Private ReadOnly LogLock As New Object

    Function Main(args As String()) As Integer
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim port As Integer = 1433
        Dim dataDir As String = Nothing, createDb As String = Nothing, script As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            Dim value As String = If(i + 1 < args.Length, args(i + 1), Nothing)
            Select Case args(i)
                Case "--port" : port = CInt(value) : i += 1
                Case "--user" : User = value : i += 1
                Case "--password" : Password = value : i += 1
                Case "--data" : dataDir = value : i += 1
                Case "--create" : createDb = value : i += 1
                Case "--script" : script = value : i += 1
                Case "--log" : logFile = value : i += 1
                Case "--verbose" : Verbose = True
                Case Else
                    Return Usage("unknown option " & args(i))
            End Select
            i += 1
        End While
        If dataDir Is Nothing Then Return Usage("--data is required")
        Directory.CreateDirectory(dataDir)
        Store.DataDir = Path.GetFullPath(dataDir)
        SqliteFunction.RegisterFunction(GetType(DivisorFunction))
        SqliteFunction.RegisterFunction(GetType(CheckIntFunction))

        If createDb IsNot Nothing OrElse script IsNot Nothing Then Return RunScript(If(createDb, "master"), script)

        If Password Is Nothing Then Return Usage("--password is required to start the server")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log("listening on 127.0.0.1:" & port & ", user '" & User & "', data in " & Store.DataDir)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Try
                Dim session As New Session(client)
                Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                Log("could not start a session: " & ex.Message)
                client.Close()
            End Try
        Loop
    End Function

    Private Function Usage(problem As String) As Integer
        Console.Error.WriteLine("SqlServer stand-in: " & problem)
        Console.Error.WriteLine("usage: SqlServer.exe --user <user> --password <password> --data <folder> [--port 1433] [--log <file>] [--verbose]")
        Console.Error.WriteLine("       SqlServer.exe --data <folder> --create <database> [--script <file.sql>]")
        Return 2
    End Function

    ' Creates the database if it does not exist and runs the script's batches (separated by
    ' lines holding only GO) in it. Returns 0, or 1 at the first error.
    Private Function RunScript(database As String, script As String) As Integer
        Try
            Dim name As String = Store.FindDatabase(database)
            If name Is Nothing OrElse Not File.Exists(Path.Combine(Store.DataDir, name & ".db")) Then
                name = Store.CreateDatabase(database)
                Console.Error.WriteLine("created database " & name)
            End If
            If script Is Nothing Then Return 0
            Dim batches As String() = Text.RegularExpressions.Regex.Split(File.ReadAllText(script), "^[ \t]*GO[ \t]*\r?$",
                Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim engine As New Engine(name)
            Try
                For Each batch As String In batches
                    If batch.Trim() <> "" Then engine.Run(batch, Nothing, New List(Of Object))
                Next
            Finally
                engine.Conn.Dispose()
            End Try
            Console.Error.WriteLine("ran " & script & " on database " & name)
            Return 0
        Catch ex As TsqlException
            Console.Error.WriteLine("Msg " & ex.Number & ", Level " & ex.Severity & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ' One line per connection or error, to stderr or the --log file.
    Public Sub Log(message As String)
        Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message
        SyncLock LogLock
            If logFile Is Nothing Then
                Console.Error.WriteLine(line)
            Else
                File.AppendAllText(logFile, line & Environment.NewLine)
            End If
        End SyncLock
    End Sub
End Module
