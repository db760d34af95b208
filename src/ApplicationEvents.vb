Namespace My
    Partial Friend Class MyApplication
        ' An error in a button's work is shown, and the window stays open for the next try.
        Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            MsgBox(e.Exception.Message)
            e.ExitApplication = False
        End Sub
    End Class
End Namespace
