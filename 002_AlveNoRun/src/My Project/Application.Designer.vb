Namespace My

    ''' <summary>
    ''' Starts the program with AppStarter as the main form; AppStarter closes itself and sets
    ''' Environment.ExitCode.
    ''' </summary>
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            ' The texts of the registered installation and the INI language, once, before any
            ' text is shown.
            vbML.setDefaults()
            Me.MainForm = Global.AlveNo.Run.AppStarter
        End Sub
    End Class
End Namespace
