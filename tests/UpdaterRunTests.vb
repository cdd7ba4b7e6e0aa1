Imports System.IO
Imports Xunit

' Runs a copy of the built updater as a user does: mono under Xvfb, MONO_IOMAP=all, the stand-ins of stubs/ on PATH.
' Every run shares the PCMonitor folder, so they all stay in this class and go one at a time.
Public Class UpdaterRunTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random temporary
    ''' folder holding a fresh updater copy and service state.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly services As String = Path.Combine(dir, "services")
    ''' <summary>
    ''' The stubs folder is found four levels above the test output directory.
    ''' </summary>
    Private ReadOnly stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    Private Const installUtil As String = "C:/Windows/Microsoft.NET/Framework/v4.0.30319/InstallUtil.exe"

    Public Sub New()
        Directory.CreateDirectory(dir)
        Dim built = GetType(Form1).Assembly.Location
        File.Copy(built, Path.Combine(dir, "PCMonitorUpdater.exe"))
        File.Copy(built & ".config", Path.Combine(dir, "PCMonitorUpdater.exe.config"))
    End Sub

    Private Function RunUpdater(args As String) As String
        Dim p As New Process()
        p.StartInfo.FileName = "xvfb-run"
        p.StartInfo.Arguments = "-a mono " & Path.Combine(dir, "PCMonitorUpdater.exe") & " " & args
        p.StartInfo.UseShellExecute = False
        p.StartInfo.RedirectStandardOutput = True
        ' The test folder comes before stubs on PATH, so a tool placed in the folder shadows the
        ' stub of the same name.
        p.StartInfo.EnvironmentVariables("PATH") = dir & ":" & stubs & ":" & Environment.GetEnvironmentVariable("PATH")
        p.StartInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The stubs keep service state under this folder: one file per service, with the
        ' executable path on its first line and the state on its second.
        p.StartInfo.EnvironmentVariables("SERVICE_STUB_STATE") = services
        p.Start()
        ' Standard output is read asynchronously before waiting, so a child that fills the pipe
        ' cannot block while the test waits for it to exit.
        Dim output = p.StandardOutput.ReadToEndAsync()
        Assert.True(p.WaitForExit(60000), "the updater hangs")
        Assert.Equal(0, p.ExitCode)
        Return output.Result
    End Function

    ' The PCMonitor folder holds exactly the new PCMonitorService.exe, installed from there and running.
    Private Sub AssertUpdatedTo(bytes As Byte())
        Dim service = File.ReadAllLines(Path.Combine(services, "PCMonitorService"))
        Assert.Equal("running", service(1))
        ' The folder of the installed executable must contain that one file and nothing else.
        Assert.Equal({service(0)}, Directory.GetFiles(Path.GetDirectoryName(service(0))))
        Assert.Equal(bytes, File.ReadAllBytes(service(0)))
    End Sub

    <Fact>
    Public Sub LocalUpdateInstallsAndStartsTheCopyBesideTheUpdater()
        ' An installer that writes more than a pipe holds before it does the stand-in's work.
        Dim tool = Path.Combine(dir, installUtil)
        Directory.CreateDirectory(Path.GetDirectoryName(tool))
        ' The script prints 20000 lines, then replaces itself with the stub InstallUtil, passing
        ' on the same arguments.
        File.WriteAllText(tool, "#!/bin/sh" & vbLf & "seq 20000" & vbLf & "exec '" & Path.Combine(stubs, installUtil) & "' ""$@""" & vbLf)
        ' A second copy is placed under the backslash spelling of the path, so the tool is found
        ' whichever separator the updater uses.
        File.Copy(tool, Path.Combine(dir, installUtil.Replace("/", "\")))
        Process.Start("chmod", "-R +x " & dir).WaitForExit()
        ' Random bytes mark this run's copy, so a match cannot come from an earlier one.
        Dim bytes = Guid.NewGuid().ToByteArray()
        File.WriteAllBytes(Path.Combine(dir, "PCMonitorService.exe"), bytes)
        RunUpdater("/local")
        AssertUpdatedTo(bytes)
    End Sub

    <Fact>
    Public Sub UpdateDownloadsFromTheUpdateUrl()
        Dim bytes = Guid.NewGuid().ToByteArray()
        ' Binding to port 0 picks a free port, which is then released for HttpListener.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        Dim server As New Net.HttpListener()
        server.Prefixes.Add(url)
        server.Start()
        ' Only one request is answered, with the test bytes.
        server.GetContextAsync().ContinueWith(Sub(t) t.Result.Response.Close(bytes, False))
        Dim config = Path.Combine(dir, "PCMonitorUpdater.exe.config")
        ' This relies on the config containing exactly this update URL.
        File.WriteAllText(config, File.ReadAllText(config).Replace("https://updates.example/PCMonitorService.exe", url & "PCMonitorService.exe"))
        RunUpdater("")
        server.Stop()
        AssertUpdatedTo(bytes)
    End Sub

    <Fact>
    Public Sub LocalUpdateWithoutACopyLogsTheFailuresAndCloses()
        Dim bytes = Guid.NewGuid().ToByteArray()
        Dim copy = Path.Combine(dir, "PCMonitorService.exe")
        File.WriteAllBytes(copy, bytes)
        RunUpdater("/local")
        ' The first run installed the copy; without it, the second run fails and restores the old
        ' service.
        File.Delete(copy)
        Assert.Contains("FileNotFoundException", RunUpdater("/local"))
        AssertUpdatedTo(bytes) 'the old service is installed again and runs
        ' Deleting the installed folder leaves nothing to restore, so the third run ends with no
        ' service registered.
        Directory.Delete(Path.GetDirectoryName(File.ReadAllLines(Path.Combine(services, "PCMonitorService"))(0)), True)
        Dim output = RunUpdater("/local")
        Assert.Contains("FileNotFoundException", output)
        Assert.Contains("Install failed", output)
        Assert.Contains("is not installed", output)
        Assert.False(File.Exists(Path.Combine(services, "PCMonitorService")))
    End Sub
End Class
