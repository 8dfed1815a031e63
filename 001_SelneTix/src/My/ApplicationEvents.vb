Namespace My

    Partial Friend Class MyApplication

        ' Under Mono, a WCF call made on the UI thread (all of Form1_Load) can hand its completion
        ' to that same, waiting thread through the WinForms synchronization context and hang.
        ' Without the context, the calls complete on the thread pool.
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            WindowsFormsSynchronizationContext.AutoInstall = False
        End Sub

    End Class

End Namespace
