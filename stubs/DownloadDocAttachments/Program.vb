' Stand-in for the download API that the add-on fetches a document's files from:
'   mono DownloadDocAttachments.exe <prefix, e.g. http://127.0.0.1:5080/> <files folder>
' GET /api/DownloadDocAttachments/{token} answers a zip of <files folder>/<ObjType>/<DocEntry>/.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module Program
    Const Route = "/api/DownloadDocAttachments/"

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("listening on " & args(0))
        Do
            Dim ctx = listener.GetContext()
            Dim zip As Byte() = Nothing
            Dim status = 404
            Try
                zip = Answer(ctx.Request.RawUrl, args(1))
                If zip IsNot Nothing Then status = 200
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
                status = 400
            End Try
            ctx.Response.StatusCode = status
            If zip IsNot Nothing Then
                ctx.Response.ContentType = "application/zip"
                ctx.Response.OutputStream.Write(zip, 0, zip.Length)
            End If
            ctx.Response.Close()
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.RawUrl} {status}")
        Loop
    End Sub

    ''' <summary>
    ''' The token is URL-encoded Base64 of the Base64 text that PasswordHelper encrypts; Nothing
    ''' stands for not found.
    ''' </summary>
    Private Function Answer(rawUrl As String, filesFolder As String) As Byte()
        If Not rawUrl.StartsWith(Route) Then Return Nothing
        Dim token = Web.HttpUtility.UrlDecode(rawUrl.Substring(Route.Length))
        Dim data = Convert.FromBase64String(Encoding.UTF8.GetString(Convert.FromBase64String(token)))
        Dim fields As String()
        Using aes As Aes = Aes.Create()
            aes.Key = New PasswordHelper(PasswordHelper.KeyType.DOWNLOAD_DOC_ATTACHEMENT).Key
            aes.IV = data.Take(16).ToArray()
            ' DocEntry|ObjType|Ref2|BPLId|CardCode|UtcTime
            fields = Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16)).Split("|"c)
        End Using
        Dim folder = Path.Combine(filesFolder, fields(1), fields(0))
        If Not Directory.Exists(folder) Then Return Nothing
        Using buffer As New MemoryStream()
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create)
                For Each file In Directory.GetFiles(folder)
                    zip.CreateEntryFromFile(file, Path.GetFileName(file))
                Next
            End Using
            Return buffer.ToArray()
        End Using
    End Function
End Module
