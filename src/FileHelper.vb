Public Class FileHelper

    ''' <summary>
    ''' Opens the URL in the given browser or, when browser is Nothing, in the system's default
    ''' handler: the shell on Windows, xdg-open elsewhere.
    ''' </summary>
    Public Shared Sub OpenUrl(url As String, browser As String)
        If browser Is Nothing AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(url)
        Else
            Process.Start(New ProcessStartInfo(If(browser, "xdg-open"), url) With {.UseShellExecute = False})
        End If
    End Sub
End Class
