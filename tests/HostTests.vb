Imports System.Diagnostics

' The host example as a user runs it: it reads the add-in's manifest, tries the add-in's start (A1), opens the
' sample model and runs the "MasterKey" button's command (R1) by its full class name.
Public Class HostTests

    <Fact>
    Public Sub Host_ReportsWpfBoundaryOfStart_AndRunsCommandToItsFailurePath()
        Dim bin As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "RevitHost", "bin", "Debug", "net48")
        Dim psi As New ProcessStartInfo(Path.Combine(bin, "RevitHost.exe"), """" & Path.Combine(bin, "sample_model.xml") & """ MasterKeyver2_2021.ExtCmd_Show") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim p As Process = Process.Start(psi)
        Dim output As String = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(60000))
        Assert.Equal(0, p.ExitCode)
        Assert.Contains("1. MasterKeyver2_2021.ExtApp could not be started", output)
        Assert.Contains("PresentationFramework is part of WPF", output)
        Assert.Contains("sample_model.xml (document opened and view activated raised)", output)
        Assert.Contains("3. MasterKeyver2_2021.ExtCmd_Show.Execute: Cancelled", output)
        Assert.Contains("4. no add-in application was started", output)
    End Sub

End Class
