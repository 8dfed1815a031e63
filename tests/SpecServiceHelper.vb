Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the specification service replacement in-process on a free loopback port, from a
''' temporary copy of its sample specifications, and keeps a copy of the connector SelneTix.exe
''' whose config points at that port. Use one per test class (IClassFixture).
''' </summary>
Public Class SpecServiceFixture
    Implements IDisposable

    Public Const SpecA As String = "6f1c2d3e-4b5a-4c7d-8e9f-0a1b2c3d4e01"
    Public Const SpecB As String = "6f1c2d3e-4b5a-4c7d-8e9f-0a1b2c3d4e02"

    Public ReadOnly Port As Integer
    Public ReadOnly DataFolder As String
    Public ReadOnly ConnectorFolder As String
    Public ReadOnly Service As SpecService

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        DataFolder = NewTempFolder()
        For Each f In Directory.GetFiles(Path.Combine(bin, "specs"))
            File.Copy(f, Path.Combine(DataFolder, Path.GetFileName(f)))
        Next
        Service = SpecService.Start(Port, DataFolder)
        ConnectorFolder = NewTempFolder()
        For Each f In {"SelneTix.exe", "RevitAPI.dll"}
            File.Copy(Path.Combine(bin, f), Path.Combine(ConnectorFolder, f))
        Next
        WriteConnectorConfig(Path.Combine(bin, "SelneTix.exe.config"), Path.Combine(ConnectorFolder, "SelneTix.exe.config"), Port)
    End Sub

    ''' <summary>Copies the connector's config with its endpoint address pointed at 127.0.0.1:port.</summary>
    Public Shared Sub WriteConnectorConfig(source As String, target As String, port As Integer)
        Dim cfg = XDocument.Load(source)
        cfg.Descendants("endpoint").Single().SetAttributeValue("address", "http://127.0.0.1:" & port & "/MasterKey2.svc")
        cfg.Save(target)
    End Sub

    Public Shared Function NewTempFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "mk_test_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Runs `mono SelneTix.exe args` and returns its exit code. When dialogTitle is given, the
    ''' window of that title is awaited and closed, as a user closing it would.
    ''' </summary>
    Public Function RunConnector(args As String, Optional dialogTitle As String = Nothing) As Integer
        Dim psi As New ProcessStartInfo("mono", "SelneTix.exe " & args)
        psi.WorkingDirectory = ConnectorFolder
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            If dialogTitle IsNot Nothing Then
                Assert.True(ConnectorDialog.CloseWindow(dialogTitle, 20000), "no window titled " & dialogTitle)
            End If
            If Not p.WaitForExit(30000) Then
                p.Kill()
                Throw New TimeoutException("SelneTix.exe " & args)
            End If
            Return p.ExitCode
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        Directory.Delete(ConnectorFolder, True)
        Directory.Delete(DataFolder, True)
    End Sub

End Class
