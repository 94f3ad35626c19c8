' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1 and speaks enough
' TDS 7.4 (pre-login without encryption, login, SQL batches, sp_executesql RPCs, transaction
' manager requests) that SetPdv's own System.Data.SqlClient code runs unchanged against it.
' Each database is a SQLite file; the server's catalog (master.dbo.sysdatabases) is one more.
' It does the real work of the statements SetPdv sends: attach, detach and drop of a database,
' and its SELECTs and UPDATEs, which SQLite runs.
' Usage: SqlServer <data folder> [port]
Module SqlServer
    Public DataDir As String
    Public ReadOnly CatalogLock As New Object

    Sub Main(args As String())
        DataDir = Path.GetFullPath(args(0))
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 1433)
        Directory.CreateDirectory(DataDir)
        RunSqlite(MasterFile(), "CREATE TABLE IF NOT EXISTS sysdatabases (name TEXT COLLATE NOCASE PRIMARY KEY, filename TEXT, logname TEXT)", Nothing)

        ' The live POS database, made from BdPdv.sql when the data folder has none.
        Dim bdPdv = Path.Combine(DataDir, "BdPdv_Data.MDF")
        If DatabaseFile("BdPdv") Is Nothing Then
            File.Delete(bdPdv)
            RunSqlite(bdPdv, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "BdPdv.sql")), Nothing)
            File.WriteAllText(Path.Combine(DataDir, "BdPdv_Log.LDF"), "")
            Attach("BdPdv", bdPdv, Path.Combine(DataDir, "BdPdv_Log.LDF"))
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", data in " & DataDir)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Function MasterFile() As String
        Return Path.Combine(DataDir, "master.sqlite")
    End Function

    ''' <summary>The data file of an attached database, or Nothing.</summary>
    Function DatabaseFile(name As String) As String
        If name.Equals("master", StringComparison.OrdinalIgnoreCase) Then Return MasterFile()
        SyncLock CatalogLock
            Dim rows = RunSqlite(MasterFile(), "SELECT filename FROM sysdatabases WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
            Return If(rows.Count = 0, Nothing, CStr(rows(0)(0)))
        End SyncLock
    End Function

    Sub Attach(name As String, dataFile As String, logFile As String)
        SyncLock CatalogLock
            If DatabaseFile(name) IsNot Nothing Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
            For Each f In {dataFile, logFile}
                If Not File.Exists(f) Then Throw New SqlError(5120, "Unable to open the physical file """ & f & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            Next
            RunSqlite(MasterFile(), "INSERT INTO sysdatabases VALUES (@n, @f, @l)", New Dictionary(Of String, Object) From {{"@n", name}, {"@f", dataFile}, {"@l", logFile}})
        End SyncLock
    End Sub

    ''' <summary>Takes a database off the server; a drop also deletes its files. False when it is not there.</summary>
    Function Remove(name As String, deleteFiles As Boolean) As Boolean
        SyncLock CatalogLock
            Dim rows = RunSqlite(MasterFile(), "SELECT filename, logname FROM sysdatabases WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
            If rows.Count = 0 Then Return False
            RunSqlite(MasterFile(), "DELETE FROM sysdatabases WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
            ' A database whose files are already gone is dropped all the same.
            For Each f In If(deleteFiles, {CStr(rows(0)(0)), CStr(rows(0)(1))}, {})
                If File.Exists(f) Then File.Delete(f)
            Next
            Return True
        End SyncLock
    End Function

    ''' <summary>Runs SQL on a SQLite file and returns the rows of its last statement.</summary>
    Function RunSqlite(file As String, sql As String, parameters As Dictionary(Of String, Object)) As List(Of Object())
        Using con As New SqliteConnection("Data Source=" & file & ";Pooling=False")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Dim rows As New List(Of Object())
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                End Using
                Return rows
            End Using
        End Using
    End Function
End Module

''' <summary>An error that reaches the client as an ERROR token, and so as a SqlException.</summary>
Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
