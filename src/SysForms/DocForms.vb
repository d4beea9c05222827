Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports SAPbobsCOM
Imports SAPbouiCOM


Namespace SysForms
''' <summary>
''' Adds a sync button to two document form types. On click it downloads the document's files as a
''' zip, registers them as one attachment entry and links that entry to the document.
''' </summary>
Public Class DocForms

    Private WithEvents _SBOApplication As SAPbouiCOM.Application
    Private _SBOConnection As SAPbobsCOM.Company
    ''' <summary>
    ''' GetUrl resets these fields and sets them only after all its checks pass. SyncAttachment and
    ''' DownloadFilesFromUrlInTmp read them afterwards, so GetUrl must run first for each document.
    ''' </summary>
    Private _docEntry As Integer
    Private _objType As String

    Public Sub New(app As SAPbouiCOM.Application, conn As SAPbobsCOM.Company)
        _SBOApplication = app
        _SBOConnection = conn
    End Sub

    ''' <summary>
    ''' Acts only after the client has finished the event. A form load adds the button, and a click
    ''' is routed by item UID. Any exception becomes a message box instead of reaching the client.
    ''' </summary>
    Private Sub _SBOApplication_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles _SBOApplication.ItemEvent
        Try
            If pVal.FormType = 139 OrElse pVal.FormType = 149 Then
                If pVal.ActionSuccess Then
                    If pVal.EventType = BoEventTypes.et_FORM_LOAD Then
                        Dim f As SAPbouiCOM.Form = _SBOApplication.Forms.Item(pVal.FormUID)
                        CreateAttDownloadButton(f)
                    ElseIf pVal.EventType = BoEventTypes.et_CLICK Then
                        If pVal.ItemUID = "VDOATTBTN" Then
                            Dim f As SAPbouiCOM.Form = _SBOApplication.Forms.Item(pVal.FormUID)
                            OpenAttachment(f)
                        ElseIf pVal.ItemUID = "VDOSYNBTN" Then
                            Dim f As SAPbouiCOM.Form = _SBOApplication.Forms.Item(pVal.FormUID)
                            SyncAttachment(f)
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            _SBOApplication.StatusBar.SetText(String.Empty)
            Dim msg As String = String.Format("Erro:{0}{1}", Environment.NewLine, ex.Message)
            _SBOApplication.MessageBox(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Places the button 20 units below item 1320002141, with the same left edge and size. It
    ''' copies that item's pane range so the button shows on the same tabs. This runs on every form
    ''' load, so each form instance gets its own button.
    ''' </summary>
    Private Sub CreateAttDownloadButton(ByRef f As SAPbouiCOM.Form)
        Dim itmBase As SAPbouiCOM.Item
        Dim itm As SAPbouiCOM.Item
        Dim btn As SAPbouiCOM.Button

        itmBase = f.Items.Item("1320002141")

        itm = f.Items.Add("VDOSYNBTN", BoFormItemTypes.it_BUTTON)
        itm.Top = itmBase.Top + itmBase.Height + 20
        itm.Left = itmBase.Left
        itm.Height = itmBase.Height
        itm.Width = itmBase.Width
        itm.Visible = True

        itm.FromPane = itmBase.FromPane
        itm.ToPane = itmBase.ToPane

        btn = itm.Specific
        btn.Caption = "↓↓↓ Welvinex"


    End Sub

    Private Sub OpenAttachment(ByRef fx As SAPbouiCOM.Form)
        Try
            Dim url = GetUrl(fx)
            FileHelper.OpenUrl(url, Nothing)
        Catch ex As Exception
            _SBOApplication.StatusBar.SetText(String.Empty)
            Dim msg As String = String.Format("Welvinex informa:{0}{1}", Environment.NewLine, ex.Message)
            _SBOApplication.MessageBox(msg)
        End Try

    End Sub

    Private Sub SyncAttachment(ByRef fx As SAPbouiCOM.Form)
        Try
            ' MessageBox returns the number of the pressed button; anything other than 1 (Sim)
            ' cancels.
            Dim answer As Integer = _SBOApplication.MessageBox("Você realmente deseja sincronizar os anexos do Welvinex?", btn1Caption:="Sim", btn2Caption:="Não")

            If answer <> 1 Then
                Return
            End If

            Dim app As SAPbouiCOM.Application = B1.Forms.Adapters.ApplicationAdapter.GetApplication
            app.StatusBar.SetText("Inicializando sincronização, por favor, aguarde...", BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Warning)

            Dim url As String = GetUrl(fx)
            ' GetUrl has just set _docEntry and _objType, which the file names and the document
            ' update below depend on.
            Dim files = DownloadFilesFromUrlInTmp(url)

            Dim conn As SAPbobsCOM.Company = B1.Forms.Adapters.ApplicationAdapter.GetCompany
            Dim oAtt As SAPbobsCOM.Attachments2
            ' One Attachments2 object collects every file, so the whole zip becomes a single
            ' attachment entry.
            oAtt = conn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)

            For Each lnFile As String In files
                If File.Exists(lnFile) Then

                    ' A new Attachments2 holds one empty line: the first file fills it, each later
                    ' file starts a new one.
                    If oAtt.Lines.FileName <> "" Then oAtt.Lines.Add()

                    oAtt.Lines.SourcePath = Path.GetDirectoryName(lnFile)
                    oAtt.Lines.FileName = Path.GetFileNameWithoutExtension(lnFile)
                    ' For C:\tmp\x\15-13-a.pdf, this gives source C:\tmp\x, name 15-13-a and
                    ' extension pdf with its dot removed.
                    oAtt.Lines.FileExtension = Path.GetExtension(lnFile).Replace(".", "")
                    oAtt.Lines.Override = SAPbobsCOM.BoYesNoEnum.tYES
                End If
            Next

            ' A nonzero result is a failure, reported with the DI API's last error text. On
            ' success, GetNewObjectKey holds the new attachment entry as a string.
            If oAtt.Add() <> 0 Then
                Throw New Exception($"Erro ao sincronizar anexos: {conn.GetLastErrorDescription}")
            Else
                Dim attEntry As Integer
                attEntry = Integer.Parse(conn.GetNewObjectKey())

                Dim oDoc As Documents
                oDoc = conn.GetBusinessObject(GetDocTypeFromObjType(_objType))

                ' Assigning AttachmentEntry replaces any attachment entry the document already
                ' had.
                If oDoc.GetByKey(_docEntry) Then
                    oDoc.AttachmentEntry = attEntry

                    If oDoc.Update() <> 0 Then
                        Throw New Exception($"Erro ao atualizar o documento: {conn.GetLastErrorDescription}")
                    Else
                        ' The form is closed because it still shows the data loaded before the
                        ' update.
                        fx.Close()
                        app.MessageBox($"Sincronização realizada com sucesso!{Environment.NewLine}O documento será fechado, por favor, reabra para confirmar as alterações.")
                    End If
                Else
                    Throw New Exception("Documento não encontrado.")
                End If
            End If
        Catch ex As Exception
            _SBOApplication.StatusBar.SetText(String.Empty)
            Dim msg As String = String.Format("Welvinex informa:{0}{1}", Environment.NewLine, ex.Message)
            _SBOApplication.MessageBox(msg)
        End Try
    End Sub

    Private Shared Function GetDocTypeFromObjType(objType As String) As BoObjectTypes
        ' A numeric string such as "112" parses to the member with that value. A string that is
        ' neither a number nor a member name throws.
        Return [Enum].Parse(GetType(BoObjectTypes), objType)
    End Function

    Private Function DownloadFilesFromUrlInTmp(url As String) As List(Of String)
        ' All downloads share one fixed folder under the temp path, which is created on first use.
        Dim tmpDirectory = Path.Combine(Path.GetTempPath(), "quarirex.ext")
        If Not Directory.Exists(tmpDirectory) Then
            Directory.CreateDirectory(tmpDirectory)
        End If

        Dim savedFiles = New List(Of String)
        Using client As New HttpClient()
            ' Blocking on Result makes the UI thread wait for the whole response. A non-success
            ' status throws from EnsureSuccessStatusCode.
            Dim response = client.GetAsync(url).Result
            response.EnsureSuccessStatusCode()
            If response.Content.Headers.ContentType.MediaType = "application/zip" Then
                ' A new GUID name keeps each downloaded zip from overwriting another one.
                Dim zipFileName = $"{Guid.NewGuid().ToString("N")}.zip"
                Dim zipFilePath = Path.Combine(tmpDirectory, zipFileName)

                ' Baixar o arquivo zip
                Using fileStream As New FileStream(zipFilePath, FileMode.Create, FileAccess.Write, FileShare.None)
                    response.Content.CopyToAsync(fileStream).Wait()
                End Using

                ' Descompactar o arquivo zip
                Dim baseFullPath = Path.GetFullPath(tmpDirectory)
                ' The trailing separator makes the prefix check below match only paths inside the
                ' folder, not a sibling folder whose name starts the same way.
                If Not baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    baseFullPath &= Path.DirectorySeparatorChar
                End If
                Using zip = ZipFile.OpenRead(zipFilePath)
                    For Each entry In zip.Entries
                        ' Entry scan.pdf for document 15 of type 13 becomes 15-13-scan.pdf. Files
                        ' of different documents therefore stay apart, while a repeat sync of the
                        ' same document overwrites its files.
                        Dim filePath = Path.GetFullPath(Path.Combine(tmpDirectory, $"{_docEntry}-{_objType}-{entry.FullName}"))
                        ' An entry that resolves outside the folder stops the extraction. Files
                        ' already extracted stay on disk, and the zip is not deleted.
                        If Not filePath.StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase) Then
                            Throw New Exception($"Entrada inválida no arquivo ZIP: {entry.FullName}")
                        End If
                        entry.ExtractToFile(filePath, True)
                        savedFiles.Add(filePath)
                    Next
                End Using

                'Apaga o arquivo zip depois de descompactar
                File.Delete(zipFilePath)
            Else
                Throw New Exception("O arquivo baixado não está no formato ZIP.")
            End If
        End Using

        ' Holds the full path of every extracted entry; an empty zip yields an empty list.
        Return savedFiles
    End Function

    ''' <summary>
    ''' Reads key fields from the form's first DB data source and joins them with pipes. It encrypts
    ''' the result with PasswordHelper and appends it as the last path segment of the endpoint URL.
    ''' </summary>
    Private Function GetUrl(ByRef fx As SAPbouiCOM.Form) As String
        _docEntry = -1
        _objType = Nothing

        Dim endPoint = GetEndPoint()
        If String.IsNullOrEmpty(endPoint) Then
            Throw New Exception("API Welvinex não encontrada")
        End If

        Dim docEntry = fx.DataSources.DBDataSources.Item(0).GetValue("DocEntry", 0).Trim
        If String.IsNullOrEmpty(docEntry) Then
            Throw New Exception("Documento não encontrado")
        End If

        Dim objType As String = fx.DataSources.DBDataSources.Item(0).TableName.Trim().ToUpper()
        Dim wddStatus As String = fx.DataSources.DBDataSources.Item(0).GetValue("WddStatus", 0).Trim().ToUpper()
        ' The ODRF table, or a WddStatus of W, Y or N, forces type 112. Otherwise the row's own
        ' ObjType is used.
        objType = If(objType = "ODRF" OrElse wddStatus = "W" OrElse wddStatus = "Y" OrElse wddStatus = "N", "112", fx.DataSources.DBDataSources.Item(0).GetValue("ObjType", 0).Trim())
        If String.IsNullOrEmpty(objType) Then
            Throw New Exception("Documento não encontrado")
        End If

        Dim bplId As String = fx.DataSources.DBDataSources.Item(0).GetValue("BPLId", 0).Trim()
        ' An empty branch falls back to "1".
        If String.IsNullOrEmpty(bplId) Then bplId = "1"

        Dim cardCode = fx.DataSources.DBDataSources.Item(0).GetValue("CardCode", 0).Trim()
        Dim ref2 = fx.DataSources.DBDataSources.Item(0).GetValue("Ref2", 0).Trim()

        ' For document 15, type 13, empty Ref2, branch 1 and card C001, this gives 15|13||1|C001|
        ' followed by the current UTC time to the second.
        Dim rawText As String = String.Format("{0}|{1}|{2}|{3}|{4}|{5}", docEntry, objType, ref2, bplId, cardCode, DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss"))
        Dim encryptedText = New PasswordHelper(PasswordHelper.KeyType.DOWNLOAD_DOC_ATTACHEMENT).Encrypt(rawText)
        ' The encrypted text is UTF-8 encoded, then Base64 encoded, then URL-encoded so that
        ' characters such as + and / survive inside the path.
        Dim token = System.Web.HttpUtility.UrlEncode(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(encryptedText)))


        Dim url = String.Format("{0}/api/DownloadDocAttachments/{1}", endPoint, token)

        ' The implicit conversion to Integer throws if DocEntry is not numeric.
        _docEntry = docEntry
        _objType = objType

        Return url
    End Function

    Private Function GetEndPoint() As String
        ' Reads only the first matching row of the user table. When there is no row it returns
        ' Nothing, which GetUrl turns into an error.
        Dim query = "SELECT ""Name"" FROM ""@QUARIREX_KEYS"" WHERE ""Code"" = 'QUARIREX-ENDPOINT'"
        Dim [oR] As Recordset = _SBOConnection.GetBusinessObject(BoObjectTypes.BoRecordset)
        [oR].DoQuery(query)
        If Not [oR].EoF Then
            Return [oR].Fields(0).Value
        End If

        Return Nothing
    End Function
End Class
End Namespace
