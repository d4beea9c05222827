' Stand-in for SAP Business One's DI API (SAPbobsCOM): only the members the add-on calls, working on
' the company database, the SQLite file that the environment variable B1_COMPANY_DB names.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM

Public Enum BoObjectTypes
    oOrders = 17
    oQuotations = 23
    oDrafts = 112
    oAttachments2 = 221
    BoRecordset = 300
End Enum

Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum

Friend Module CompanyDatabase
    Friend Function FilePath() As String
        Dim file = Environment.GetEnvironmentVariable("B1_COMPANY_DB")
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
            Throw New FileNotFoundException("Company database not found: B1_COMPANY_DB must name its file.")
        End If
        Return file
    End Function

    ''' <summary>Runs one statement; values go in as @p0, @p1, …</summary>
    Friend Function Query(sql As String, ParamArray values() As Object) As DataTable
        Using conn As New SqliteConnection("Data Source=" & FilePath()), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable()
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then table.Load(reader)
            End Using
            Return table
        End Using
    End Function
End Module

Public Class Company
    Friend LastError As String = ""
    Friend NewObjectKey As String = ""

    Friend Sub New()
        FilePath()
    End Sub

    Public Function GetBusinessObject(type As BoObjectTypes) As Object
        Select Case type
            Case BoObjectTypes.BoRecordset : Return New Recordset()
            Case BoObjectTypes.oAttachments2 : Return New Attachments2(Me)
            Case Else : Return New Documents(type)
        End Select
    End Function

    Public Function GetLastErrorDescription() As String
        Return LastError
    End Function

    Public Function GetNewObjectKey() As String
        Return NewObjectKey
    End Function

    ''' <summary>Each query opens its own connection, so there is nothing to close.</summary>
    Public Sub Disconnect()
    End Sub
End Class

Public Class Field
    Public Value As Object
End Class

Public Class Recordset
    Public EoF As Boolean = True
    Private _rows As DataRowCollection

    Public Sub DoQuery(sql As String)
        _rows = Query(sql).Rows
        EoF = _rows.Count = 0
    End Sub

    Public Function Fields(index As Integer) As Field
        ' Always reads the first row and throws when the query found none; the DI API's recordset
        ' reads its current row, which MoveNext advances.
        Return New Field With {.Value = _rows(0)(index)}
    End Function
End Class

Public Class Attachments2_Lines
    Private ReadOnly _owner As Attachments2
    Public SourcePath As String = "", FileName As String = "", FileExtension As String = ""
    Public Override As BoYesNoEnum

    Friend Sub New(owner As Attachments2)
        _owner = owner
    End Sub

    ''' <summary>Starts a new line, which the properties then fill.</summary>
    Public Sub Add()
        _owner.All.Add(New Attachments2_Lines(_owner))
    End Sub
End Class

Public Class Attachments2
    Private ReadOnly _company As Company
    Friend ReadOnly All As New List(Of Attachments2_Lines)

    ''' <summary>A new object holds one empty line, as the DI API's does.</summary>
    Friend Sub New(company As Company)
        _company = company
        All.Add(New Attachments2_Lines(Me))
    End Sub

    Public ReadOnly Property Lines As Attachments2_Lines
        Get
            Return All.Last()
        End Get
    End Property

    ''' <summary>
    ''' Copies every line's file into the folder Attachments beside the company database and
    ''' writes the lines to ATC1 under a new AbsEntry. Nothing is copied unless every line passes.
    ''' </summary>
    Public Function Add() As Integer
        ' The DI API copies attachments to the attachments folder set for the company; this stub
        ' uses a folder beside the database file.
        Dim folder = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(FilePath())), "Attachments")
        Dim names = All.Select(Function(l) If(l.FileExtension = "", l.FileName, l.FileName & "." & l.FileExtension)).ToList()
        Dim sources = All.Select(Function(l, i) Path.Combine(l.SourcePath, names(i))).ToList()
        For i = 0 To All.Count - 1
            If Not File.Exists(sources(i)) Then Return Fail(-2, "Source file not found: " & sources(i))
            If File.Exists(Path.Combine(folder, names(i))) AndAlso All(i).Override <> BoYesNoEnum.tYES Then
                Return Fail(-3, "Attachment already exists: " & names(i))
            End If
        Next
        Directory.CreateDirectory(folder)
        Dim entry = CInt(Query("SELECT IFNULL(MAX(""AbsEntry""), 0) + 1 FROM ATC1").Rows(0)(0))
        For i = 0 To All.Count - 1
            File.Copy(sources(i), Path.Combine(folder, names(i)), True)
            Query("INSERT INTO ATC1 VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", entry, i + 1, All(i).SourcePath, folder, All(i).FileName, All(i).FileExtension)
        Next
        _company.NewObjectKey = entry.ToString()
        Return 0
    End Function

    Private Function Fail(code As Integer, message As String) As Integer
        _company.LastError = message
        Return code
    End Function
End Class

Public Class Documents
    Private ReadOnly _table As String
    Private _docEntry As Integer
    Public AttachmentEntry As Integer

    Friend Sub New(type As BoObjectTypes)
        _table = New Dictionary(Of BoObjectTypes, String) From {
            {BoObjectTypes.oOrders, "ORDR"}, {BoObjectTypes.oQuotations, "OQUT"}, {BoObjectTypes.oDrafts, "ODRF"}}(type)
    End Sub

    Public Function GetByKey(docEntry As Integer) As Boolean
        Dim rows = Query($"SELECT ""AtcEntry"" FROM {_table} WHERE ""DocEntry"" = @p0", docEntry).Rows
        If rows.Count = 0 Then Return False
        _docEntry = docEntry
        AttachmentEntry = If(IsDBNull(rows(0)(0)), 0, CInt(rows(0)(0)))
        Return True
    End Function

    Public Function Update() As Integer
        Query($"UPDATE {_table} SET ""AtcEntry"" = @p0 WHERE ""DocEntry"" = @p1", AttachmentEntry, _docEntry)
        ' Always 0; the DI API's Update returns a nonzero code when it fails.
        Return 0
    End Function
End Class
End Namespace
