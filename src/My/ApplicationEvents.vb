Namespace My

    Partial Friend Class MyApplication

        ' Unhandled exceptions on the UI thread are logged and shown by clsExceptionHandler.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf New clsExceptionHandler().OnThreadException
        End Sub

    End Class

End Namespace
