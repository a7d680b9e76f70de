''' <summary>
''' Jobs L1 to L3: the built launcher started as the .osf association starts it, on the tool, user32
''' and WMI stand-ins.
''' </summary>
Public Class LauncherJobTests

    <Fact>
    Public Sub LaunchesTheToolOnACopyAndCleansUp()
        Using box As New Sandbox
            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            ' Settings for COM3 with RunAtStart=0; no port or marker is set, so the launcher only
            ' copies the file and starts the tool.
            Dim settings As String = box.WriteSettings(3, 0)
            Dim launcher = box.StartLauncher(settings)

            Assert.True(Sandbox.WaitFor(Function() box.ToolProcesses().Count = 1, 30))
            Dim copy As String = box.ToolProcesses()(0).Item2
            ' The copy sits in its own folder directly under the temp folder; GetTempPath ends in
            ' a slash here while GetDirectoryName drops it, so one is appended to compare.
            Assert.Equal(Path.GetTempPath(), Path.GetDirectoryName(Path.GetDirectoryName(copy)) & "/")
            Assert.Equal("My Port.osf", Path.GetFileName(copy))
            Assert.Equal(File.ReadAllText(settings), File.ReadAllText(copy))
            ' The launcher records the original settings path, not the copy, under current_arg.
            Assert.Equal(settings, Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Mivanix\OseComm32Launcher", "current_arg", Nothing))

            box.ToolProcesses()(0).Item1.Kill()
            ' Killing the tool ends the launcher, which then deletes the copy's folder.
            Assert.True(launcher.WaitForExit(20000))
            Assert.False(Directory.Exists(Path.GetDirectoryName(copy)))
        End Using
    End Sub

    <Fact>
    Public Sub MovesToTheActiveBluetoothPortBeforeTheStart()
        Using box As New Sandbox
            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            ' COM5 gets only its arbiter entry and so counts as inactive; COM7 also gets its Plug
            ' and Play key.
            box.AddBluetoothPort(5, active:=False)
            box.AddBluetoothPort(7, active:=True)
            Sandbox.SetMarker("auto_reset_bluetooth.ini", True)
            ' The settings name COM5 with RunAtStart=1; with the reset marker set, the copy must
            ' come up on COM=7 instead.
            box.StartLauncher(box.WriteSettings(5, 1))

            Assert.True(Sandbox.WaitFor(Function() box.ToolProcesses().Count = 1, 40))
            Assert.Contains("COM=7", File.ReadAllLines(box.ToolProcesses()(0).Item2))
            Assert.Contains("Bluetooth port is changed to COM7", box.EventLogText())
        End Using
    End Sub

    <Fact>
    Public Sub RestartsTheToolWhenItsPortIsGone()
        Using box As New Sandbox
            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            box.AddBluetoothPort(5, active:=True)
            Sandbox.SetMarker("auto_restart.ini", True)
            box.StartLauncher(box.WriteSettings(5, 1))

            Assert.True(Sandbox.WaitFor(Function() box.ToolProcesses().Count = 1, 30))
            Dim first = box.ToolProcesses()(0)
            ' While COM5's device key stays, the tool is left running for these 4 s.
            Threading.Thread.Sleep(4000)
            Assert.False(first.Item1.HasExited)

            ' Deleting the instance key leaves the arbiter entry, so COM5 is still known but no
            ' longer present.
            box.RemoveBluetoothDevice(5)
            Assert.True(Sandbox.WaitFor(Function() box.EventLogText().Contains("Terminate and restart"), 30))
            ' Closed through its window: a kill would come only after 5 s.
            Assert.True(Sandbox.WaitFor(Function() first.Item1.HasExited, 4))
            Assert.True(Sandbox.WaitFor(Function() box.ToolProcesses().Any(Function(t) t.Item1.Id <> first.Item1.Id), 30))
            Assert.Contains("OseComm32: COM5 is not active", box.EventLogText())
            Assert.DoesNotContain("Failed to terminate", box.EventLogText())
            ' The restarted tool reuses the same copy path, and that copy has RunAtStart=1, so the
            ' new tool starts polling.
            Assert.Equal(first.Item2, box.ToolProcesses()(0).Item2)
            Assert.Contains("RunAtStart=1", File.ReadAllLines(first.Item2))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsAToolThatTheUserSetPollingOnItsActivePort()
        Using box As New Sandbox
            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            box.AddBluetoothPort(5, active:=True)
            Sandbox.SetMarker("auto_restart.ini", True)
            box.StartLauncher(box.WriteSettings(5, 0))

            Assert.True(Sandbox.WaitFor(Function() box.ToolProcesses().Count = 1, 30))
            Dim tool As Process = box.ToolProcesses()(0).Item1
            ' The tool starts idle; its button sets it polling.
            Dim click As New ProcessStartInfo("xdotool", "search --name ""^OseComm32 - My Port.osf$"" mousemove --window %1 60 62 click 1") With {.UseShellExecute = False}
            ' xdotool fails until a window with exactly that title exists, so the click is
            ' retried; 60,62 aims at the button placed at 20,50 with size 140 by 25.
            Assert.True(Sandbox.WaitFor(Function()
                                            Using xdotool As Process = Process.Start(click)
                                                xdotool.WaitForExit()
                                                Return xdotool.ExitCode = 0
                                            End Using
                                        End Function, 20))
            ' Eight seconds with the port present and the tool polling must pass without a
            ' restart.
            Threading.Thread.Sleep(8000)
            Assert.False(tool.HasExited)
            Assert.DoesNotContain("Terminate and restart", box.EventLogText())
        End Using
    End Sub
End Class
