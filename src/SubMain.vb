Imports SAPbobsCOM
Imports SAPbouiCOM

Module SubMain

    ''' <summary>
    ''' Declared WithEvents so the AppEvent handler below is wired to whatever application object
    ''' Main assigns here.
    ''' </summary>
    Private WithEvents _SBOApplication As SAPbouiCOM.Application
    Public ReadOnly Property SBOApplication As SAPbouiCOM.Application
        Get
            Return _SBOApplication
        End Get
    End Property
    Private _SBOConnection As SAPbobsCOM.Company
    ''' <summary>
    ''' Returns True only when a debugger is attached. Any failure while checking leaves False. Main
    ''' passes the result to the adapter's UnderDevelopment setting.
    ''' </summary>
    Private Function GetUnderDev() As Boolean
        Dim rv As Boolean = False

        Try
            rv = Debugger.IsAttached
        Catch

        End Try

        Return rv
    End Function
#Region "Main"
    ''' <summary>
    ''' Only the lifecycle handler sets this to True. OnAddonExit reads it to tell a requested
    ''' shutdown from an exit caused by the error path in Main.
    ''' </summary>
    Public _SBOShutDown As Boolean = False


    <STAThread()>
    Sub Main()
        Try


            ' The adapter settings are assigned before the application and company objects are
            ' requested from the adapter.
            B1.Forms.Adapters.ApplicationAdapter.UnderDevelopment = GetUnderDev()
            B1.Forms.Adapters.ApplicationAdapter.DeveloperStringConnection =
             "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056"
            B1.Forms.Adapters.ApplicationAdapter.AddOnNamespace = "QUARIREX"

            _SBOApplication = B1.Forms.Adapters.ApplicationAdapter.GetApplication

            _SBOConnection = B1.Forms.Adapters.ApplicationAdapter.GetCompany

            ' Every call to Application.Exit, whether from the catch below or from the lifecycle
            ' handler, ends in OnAddonExit.
            AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnAddonExit

            ' The timer is created before Application.Run, because that message loop is what
            ' raises its Tick events.
            ConfigTimer()

            Dim doc As SysForms.DocForms
            doc = New SysForms.DocForms(_SBOApplication, _SBOConnection)

            Dim msgFm As SysForms.MsgForms
            msgFm = New SysForms.MsgForms(_SBOApplication, _SBOConnection)

            ' Blocks here, pumping messages until Application.Exit is called.
            System.Windows.Forms.Application.Run()
        Catch ex As Exception
            ' The application is still Nothing if GetApplication itself failed, so the message is
            ' shown only when the application was obtained.
            If _SBOApplication IsNot Nothing Then
                _SBOApplication.MessageBox(ex.Message)
            End If
            System.Windows.Forms.Application.Exit()
        End Try
    End Sub

    Public ReadOnly Property SBOShutDown As Boolean
        Get
            Return _SBOShutDown
        End Get
    End Property

    ''' <summary>
    ''' Shutdown, language change and server termination all set the flag and leave the message
    ''' loop. Company change has an empty case, so it does nothing.
    ''' </summary>
    Private Sub _SBOApplication_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles _SBOApplication.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                '//Exit Add-On
                _SBOShutDown = True
                System.Windows.Forms.Application.Exit()

            Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
            Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged
                _SBOShutDown = True
                System.Windows.Forms.Application.Exit()

            Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                _SBOShutDown = True
                System.Windows.Forms.Application.Exit()

        End Select
    End Sub

    ''' <summary>
    ''' When the flag is set, the adapter is disposed and End stops the process at once. Otherwise
    ''' the exit came from the catch in Main, and the user is asked to restart.
    ''' </summary>
    Public Sub OnAddonExit(ByVal sender As Object, ByVal e As EventArgs)
        If SBOShutDown Then
            B1.Forms.Adapters.ApplicationAdapter.Dispose()
            End
        Else
            _SBOApplication.MessageBox("Ocorreu um erro no add-on Welvinex, favor reiniciar o add-on.")
        End If
    End Sub


    Public Property LastSoundFromSBOApplication As DateTime = Now

    Private Sub EnforceEndAppDisconnectedFromSap()
        Try
            ' Ends the process once twelve or more hours separate LastSoundFromSBOApplication from
            ' now. Errors are swallowed, so a failed check never breaks the timer.
            If DateDiff(DateInterval.Hour, LastSoundFromSBOApplication, Now) >= 12 Then
                B1.Forms.Adapters.ApplicationAdapter.Dispose()
                End
            End If
        Catch

        End Try
    End Sub

    Private WithEvents _Timer As System.Windows.Forms.Timer

    Private Sub ConfigTimer()
        _Timer = New System.Windows.Forms.Timer()
        ' At 5000 ms, both checks in the Tick handler run about every five seconds on the UI
        ' thread.
        _Timer.Interval = 5000
        _Timer.Enabled = True
    End Sub

    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        RemoveWindowsMessage(_SBOApplication)
        EnforceEndAppDisconnectedFromSap()
    End Sub

    ''' <summary>
    ''' Takes the application as Object, so the call is late-bound. Any failure, including a Nothing
    ''' application, is swallowed.
    ''' </summary>
    Private Sub RemoveWindowsMessage(ByRef SBOApplication As Object)
        Try
            SBOApplication.RemoveWindowsMessage(275, True)
        Catch : End Try
    End Sub
#End Region
End Module
