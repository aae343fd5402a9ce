Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Sets the program up before its main form; it ends here when the license is not agreed.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            e.Cancel = Not core.start()
        End Sub

        ''' <summary>
        ''' Starting the program again while it runs opens Settings.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            library.sharedContext.open_settings()
        End Sub

    End Class

End Namespace
