' Each test gets its own folder and company.db, seeded by the constructor. Run starts the add-on
' as a mono process on that database, writes the commands to its standard input and returns its
' output. StartApi and StartFaultyApi write a free local endpoint into @QUARIREX_KEYS, so they
' belong before the Run meant to reach them. Each registers a stop action that Dispose runs before
' deleting the folder.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' A company database in a folder of the test's own, the built add-on started on it as the client
''' starts it, and the download API stand-in or a faulty API beside it.
''' </summary>
Public Class Client
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "quarirex-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _stop As New List(Of Action)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Sql(File.ReadAllText("Company.sql") & File.ReadAllText("QUARIREX_KEYS.sql") & "INSERT INTO ORDR VALUES (1, '17', 'C001', '', 1, 'O', NULL);")
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows; SQL NULL comes
    ''' back as DBNull.
    ''' </summary>
    Public Function Sql(text As String) As Object
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "company.db")), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = text
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub AddFile(objType As String, docEntry As Integer, name As String)
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(Folder, "files", objType, docEntry.ToString())).FullName, name), name)
    End Sub

    ''' <summary>Runs the add-on on the commands and returns all it printed once it has ended.</summary>
    Public Function Run(commands As String, Optional endInput As Boolean = True, Optional database As String = "company.db") As String
        Dim start As New ProcessStartInfo("mono", "QUARIREX.EXT.exe ""test connection""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        start.EnvironmentVariables("B1_COMPANY_DB") = Path.Combine(Folder, database)
        ' PATH puts the test folder first, so an xdg-open script written there is found before the
        ' system's own.
        start.EnvironmentVariables("TMPDIR") = Folder
        start.EnvironmentVariables("PATH") = Folder & ":" & Environment.GetEnvironmentVariable("PATH")
        Using p = Process.Start(start)
            ' Reading starts before input is written, so a full output pipe cannot stall both
            ' processes.
            Dim output = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(commands)
            ' Closing input ends the stub's command queue, which raises the shutdown event; with
            ' endInput False the add-on must end by itself.
            If endInput Then p.StandardInput.Close()
            Dim ended = p.WaitForExit(60000)
            If Not ended Then p.Kill()
            Assert.True(ended, "the add-on did not end")
            Return output.Result
        End Using
    End Function

    Private Function SetEndpoint() As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim endpoint = $"http://127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}"
        listener.Stop()
        Sql($"INSERT OR REPLACE INTO ""@QUARIREX_KEYS"" VALUES ('QUARIREX-ENDPOINT', '{endpoint}')")
        Return endpoint
    End Function

    Public Function StartApi() As String
        Dim endpoint = SetEndpoint()
        Dim api = Process.Start(New ProcessStartInfo("mono", $"DownloadDocAttachments.exe {endpoint}/ {Folder}/files") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _stop.Add(AddressOf api.Kill)
        api.StandardOutput.ReadLine()
        Return endpoint
    End Function

    ''' <summary>Answers one request with a zip holding the entry, or with plain text when it is Nothing.</summary>
    Public Sub StartFaultyApi(zipEntry As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(SetEndpoint() & "/")
        listener.Start()
        _stop.Add(AddressOf listener.Close)
        Dim body = New MemoryStream(Encoding.UTF8.GetBytes("not a zip"))
        If zipEntry IsNot Nothing Then
            body = New MemoryStream()
            ' leaveOpen keeps body usable after the archive writes its central directory on
            ' disposal; WriteTo sends the whole buffer whatever its position.
            Using zip As New ZipArchive(body, ZipArchiveMode.Create, True)
                zip.CreateEntry(zipEntry)
            End Using
        End If
        ' Only the first request is answered.
        Task.Run(Sub()
                     Dim ctx = listener.GetContext()
                     ctx.Response.ContentType = If(zipEntry Is Nothing, "text/plain", "application/zip")
                     body.WriteTo(ctx.Response.OutputStream)
                     ctx.Response.Close()
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _stop.ForEach(Sub(a) a())
        Directory.Delete(Folder, True)
    End Sub
End Class
