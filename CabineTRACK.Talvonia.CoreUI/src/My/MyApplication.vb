' Adjusts the Visual Basic application framework so that no splash screen is made and any
' unhandled exception is shown to the user before the framework's own handling runs.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Left empty so that no splash screen form is created at startup.
        ''' </summary>
        Protected Overrides Sub OnCreateSplashScreen()
        End Sub

        Protected Overrides Function OnStartup(eventArgs As StartupEventArgs) As Boolean
            Return MyBase.OnStartup(eventArgs)
        End Function

        Protected Overrides Function OnUnhandledException(e As ApplicationServices.UnhandledExceptionEventArgs) As Boolean
            ' ToString gives the full exception text with its stack trace. The modal box blocks
            ' until dismissed, so the base handling below runs only afterwards.
            System.Windows.Forms.MessageBox.Show("Exception Message: " & vbCrLf & e.Exception.ToString, "Unhandled Exception Occured", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return MyBase.OnUnhandledException(e)
        End Function

    End Class
End Namespace
