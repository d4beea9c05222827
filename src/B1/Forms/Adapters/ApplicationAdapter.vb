Namespace B1.Forms.Adapters
''' <summary>
''' The add-on's link to the client: connects once and hands the same UI application and DI company
''' to every caller.
''' </summary>
Public Class ApplicationAdapter

    Public Shared Property UnderDevelopment As Boolean
    Public Shared Property DeveloperStringConnection As String
    Public Shared Property AddOnNamespace As String

    Private Shared _application As SAPbouiCOM.Application
    Private Shared _company As SAPbobsCOM.Company

    ''' <summary>
    ''' The client passes the connection string as the first command-line argument; under a
    ''' debugger the developer's string is used instead.
    ''' </summary>
    Public Shared Function GetApplication() As SAPbouiCOM.Application
        If _application Is Nothing Then
            Dim api As New SAPbouiCOM.SboGuiApi()
            api.Connect(If(UnderDevelopment, DeveloperStringConnection, Environment.GetCommandLineArgs()(1)))
            _application = api.GetApplication()
        End If
        Return _application
    End Function

    Public Shared Function GetCompany() As SAPbobsCOM.Company
        If _company Is Nothing Then
            _company = GetApplication().Company.GetDICompany()
        End If
        Return _company
    End Function

    Public Shared Sub Dispose()
        If _company IsNot Nothing Then _company.Disconnect()
        _company = Nothing
        _application = Nothing
    End Sub
End Class
End Namespace
