' Drives whole syncs through Client and checks the messages printed and the rows left in ORDR,
' ODRF and ATC1. Form IDs count from F1 within one Run, and each Run is a new add-on process. So
' every Sync's form argument must match the position of its open in that Run.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

Public Class SyncTests
    Const Success = "Sincronização realizada com sucesso!"

    Private Shared Function Sync(form As String, table As String, docEntry As Integer, answer As Integer) As String
        Return $"open 139 {table} {docEntry}{vbLf}click {form} VDOSYNBTN{vbLf}{answer}{vbLf}"
    End Function

    <Fact>
    Public Sub Sync_attaches_the_downloaded_files_to_the_order_and_can_repeat()
        Using client As New Client()
            client.AddFile("17", 1, "a.txt")
            client.AddFile("17", 1, "b.pdf")
            client.StartApi()
            Dim output = client.Run(Sync("F1", "ORDR", 1, 1) & Sync("F2", "ORDR", 1, 1))
            Assert.Equal(2, Regex.Matches(output, Success).Count)
            Assert.Contains("form F2 closed", output)
            ' The second sync adds entry MAX(1)+1 = 2, which the order keeps; reusing the same
            ' file names passes the stub's Attachments2.Add only with Override set to tYES.
            Assert.Equal(2L, client.Sql("SELECT ""AtcEntry"" FROM ORDR WHERE ""DocEntry"" = 1"))
            Assert.Equal("1-17-a.txt,1-17-b.pdf", client.Sql("SELECT group_concat(n) FROM (SELECT ""FileName"" || '.' || ""FileExt"" AS n FROM ATC1 WHERE ""AbsEntry"" = 2 ORDER BY n)"))
            Assert.True(File.Exists(Path.Combine(client.Folder, "Attachments", "1-17-b.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub Sync_rules_no_endpoint_no_answer_unknown_document_and_drafts()
        Using client As New Client()
            Assert.Contains("API Welvinex não encontrada", client.Run(Sync("F1", "ORDR", 1, 1)))
            client.Sql("INSERT INTO ODRF VALUES (2, '17', 'C001', '', 1, 'O', NULL); INSERT INTO ORDR VALUES (3, '17', 'C001', '', 1, 'W', NULL);
                        INSERT INTO ODRF VALUES (3, '17', 'C001', '', 1, 'W', NULL);")
            client.AddFile("17", 1, "a.txt")
            client.AddFile("112", 2, "draft.txt")
            client.AddFile("112", 3, "draft.txt")
            client.StartApi()
            ' F1 picks button 2 and leaves order 1 unattached; F2 names a missing order; F3 syncs
            ' draft 2, and F4 syncs order 3, which is marked W.
            Dim output = client.Run(Sync("F1", "ORDR", 1, 2) & Sync("F2", "ORDR", 99, 1) & Sync("F3", "ODRF", 2, 1) & Sync("F4", "ORDR", 3, 1))
            Assert.Contains("Documento não encontrado", output)
            Assert.Equal(2, Regex.Matches(output, Success).Count)
            Assert.Equal(3, Regex.Matches(output, "Inicializando").Count)
            Assert.Equal(DBNull.Value, client.Sql("SELECT ""AtcEntry"" FROM ORDR WHERE ""DocEntry"" = 1"))
            ' Both drafts get an entry, 1 and 2, so the sync of order 3, marked W like draft 3,
            ' lands on a draft.
            Assert.Equal("1,2", client.Sql("SELECT group_concat(""AtcEntry"") FROM ODRF"))
            ' substr from the third character drops the DocEntry prefix, so 2-112-draft and
            ' 3-112-draft both give 112-draft: every row came from a draft's folder.
            Assert.Equal("112-draft", client.Sql("SELECT group_concat(DISTINCT substr(""FileName"", 3)) FROM ATC1"))
        End Using
    End Sub

    <Fact>
    Public Sub Sync_reports_a_missing_download_a_file_that_is_no_zip_and_an_entry_outside_the_folder()
        Using client As New Client()
            client.StartApi()
            Assert.Contains("404", client.Run(Sync("F1", "ORDR", 1, 1)))
            client.StartFaultyApi(Nothing)
            Assert.Contains("O arquivo baixado não está no formato ZIP.", client.Run(Sync("F1", "ORDR", 1, 1)))
            ' Each StartFaultyApi moves the endpoint to a new port; this entry's name leads out of
            ' the folder it would be extracted to.
            client.StartFaultyApi("/../../outside.txt")
            Assert.Contains("Entrada inválida no arquivo ZIP", client.Run(Sync("F1", "ORDR", 1, 1)))
            Assert.Equal(0L, client.Sql("SELECT count(*) FROM ATC1"))
        End Using
    End Sub

    <Fact>
    Public Sub Open_hands_the_download_url_to_the_default_handler()
        Using client As New Client()
            client.AddFile("17", 1, "a.txt")
            Dim endpoint = client.StartApi()
            Dim opened = Path.Combine(client.Folder, "opened.txt")
            ' The URL goes to a .part file that is then renamed, so the polling below never reads
            ' it half written.
            File.WriteAllText(Path.Combine(client.Folder, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$1"" > ""{opened}.part"" && mv ""{opened}.part"" ""{opened}""{vbLf}")
            Process.Start("chmod", "+x " & Path.Combine(client.Folder, "xdg-open")).WaitForExit()
            client.Run("open 139 ORDR 1" & vbLf & "click F1 VDOATTBTN" & vbLf)
            ' The script may still be running after the add-on ends, so the test polls up to 100
            ' times, 100 ms apart.
            For i = 1 To 100
                If File.Exists(opened) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Dim url = File.ReadAllText(opened).Trim()
            Assert.StartsWith(endpoint & "/api/DownloadDocAttachments/", url)
            Using http As New HttpClient(), zip As New ZipArchive(http.GetStreamAsync(url).Result)
                Assert.Equal("a.txt", zip.Entries.Single().FullName)
            End Using
        End Using
    End Sub
End Class
