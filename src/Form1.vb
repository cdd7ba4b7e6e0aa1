''' <summary>
''' Updates the PCMonitorService Windows service when the form is shown: it stops the service,
''' uninstalls it, replaces its executable, then reinstalls and restarts it, moving the progress bar
''' between steps. The service is stopped and uninstalled before its executable is replaced. Each
''' step catches and logs its own exceptions, so a failed step does not halt the later ones. The
''' /local argument copies the update from the program's own folder instead of downloading it.
''' </summary>
Public Class Form1
    Dim local As Boolean = False
    ''' <summary>
    ''' Resolves to two levels above the per-application common data folder; the service executable
    ''' lives here.
    ''' </summary>
    Dim exepath = Application.CommonAppDataPath & "\..\..\PCMonitor"

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try

            local = Environment.GetCommandLineArgs().Contains("/local")

            ' Shown before the blocking steps so the form is painted at all.
            Me.Show()
            setProgress(10)
            ' Passing True stops the service before it is uninstalled and its file is replaced.
            startService(True)
            setProgress(20)
            installService(True)
            setProgress(30)
            downloadUpdate()
            setProgress(50)
            installService(False)
            setProgress(90)
            startService(False)
            setProgress(100) 'is complete
            Me.Close()
        Catch ex As Exception
            log(ex.ToString)
        End Try
        Me.Close()

    End Sub
    Private Sub setProgress(value As Double)
        ProgressBar1.Value = value
        ' Repaints now, since the busy UI thread handles no paint messages between steps.
        Me.Refresh()
    End Sub

    Private Function downloadUpdate()
        Try
            If Not IO.Directory.Exists(exepath) Then IO.Directory.CreateDirectory(exepath)


            Dim destpath = exepath & "\PCMonitorService.exe"
            Dim newpath = destpath & ".new" 'the old one stays until the new one is here
            If local Then  'local is for testing
                IO.File.Copy(IO.Path.GetDirectoryName(Application.ExecutablePath) & "\PCMonitorService.exe", newpath, True)
            Else
                Dim wc As New WebClientCustom(5000)
                wc.DownloadFile(My.Settings.UpdateUrl, newpath)
            End If
            ' File.Move fails when the target exists, so the old executable is deleted first.
            If IO.File.Exists(destpath) Then
                IO.File.Delete(destpath)
                Threading.Thread.Sleep(500)
            End If
            IO.File.Move(newpath, destpath)

            Return True
        Catch ex As Exception
            log(ex.ToString)
        End Try
        Return False


    End Function

    Public Sub installService(Optional uninstall As Boolean = False)
        Try
            Dim p As New Process()
            p.StartInfo.FileName = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
            p.StartInfo.Arguments = IIf(uninstall, "/u ", "") & """" & exepath & "\PCMonitorService.exe"""
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.Start()
            ' Reading output before waiting keeps a full output buffer from stalling the child
            ' process.
            log(p.StandardOutput.ReadToEnd())
            p.WaitForExit()
        Catch ex As Exception
            log(ex.ToString)
        End Try
    End Sub
    Public Sub startService(Optional stopservice As Boolean = False)
        Try
            Dim p As New Process()
            p.StartInfo.FileName = "net"
            p.StartInfo.Arguments = IIf(stopservice, "stop", "start") & " PCMonitorService"
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.Start()
            log(p.StandardOutput.ReadToEnd())
            p.WaitForExit()
        Catch ex As Exception
            log(ex.ToString)
        End Try
    End Sub
    Sub log(msg As String)
        Console.WriteLine(msg)
    End Sub

End Class
