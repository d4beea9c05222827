Namespace SysForms
''' <summary>
''' Created by Main beside DocForms; keeps the application and the company as DocForms does.
''' </summary>
Public Class MsgForms

    Private WithEvents _SBOApplication As SAPbouiCOM.Application
    Private _SBOConnection As SAPbobsCOM.Company

    Public Sub New(app As SAPbouiCOM.Application, conn As SAPbobsCOM.Company)
        _SBOApplication = app
        _SBOConnection = conn
    End Sub
End Class
End Namespace
