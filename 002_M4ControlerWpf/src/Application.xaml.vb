Partial Friend Class Application

    ' The program's start: AppControler shows the splash window, builds the main window and
    ' chooses the first screen.
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        AppControler.StartApplication()
    End Sub

End Class
