Imports SettingsForm = OseComm32_Settings.Form1
Imports SettingsModule = OseComm32_Settings.Module1

''' <summary>
''' The settings dialog (S1, S4) and the rules under it in its Module1.
''' </summary>
Public Class SettingsDialogTests

    ''' <summary>
    ''' Only two layouts pass: the tool alone as OseComm32.exe, or the launcher as OseComm32.exe
    ''' with the tool as OseComm32_org.exe.
    ''' </summary>
    <Fact>
    Public Sub ExeFilesAreValidInEitherLayoutOnly()
        Using box As New Sandbox
            ' Install rewrites both names on each call, so each case below holds exactly the files
            ' it names.
            box.Install(Sandbox.ToolExe, Nothing)
            Assert.True(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))
            Assert.False(SettingsModule.IsSingleInstanceMode(box.InstallFolder))

            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            Assert.True(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))
            Assert.True(SettingsModule.IsSingleInstanceMode(box.InstallFolder))

            box.Install(Sandbox.LauncherExe, Nothing)
            Assert.False(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))

            ' Both names exist here, yet the wrong program as OseComm32_org.exe fails, so having
            ' both file names is not enough to pass.
            box.Install(Sandbox.LauncherExe, Sandbox.SettingsExe)
            Assert.False(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))

            ' Likewise with the wrong program as OseComm32.exe, which is not reported as single
            ' mode either.
            box.Install(Sandbox.SettingsExe, Sandbox.ToolExe)
            Assert.False(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))
            Assert.False(SettingsModule.IsSingleInstanceMode(box.InstallFolder))

            ' A lone OseComm32_org.exe is invalid.
            box.Install(Nothing, Sandbox.ToolExe)
            Assert.False(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheModeAndTheRecoveryOptions()
        Using box As New Sandbox
            box.Install(Sandbox.ToolExe, Nothing)
            Sandbox.SetMarker("auto_restart.ini", True)
            ' The dialog reads the layout and markers when shown: in the tool-alone layout the
            ' recovery group is disabled, yet CB_Restart still follows the auto_restart marker.
            Using dialog As New SettingsForm
                dialog.Show()
                Assert.True(dialog.RB_Multiple.Checked)
                Assert.False(dialog.RB_Single.Checked)
                Assert.False(dialog.GB_BLTRecovery.Enabled)
                Assert.True(dialog.CB_Restart.Checked)
                Assert.False(dialog.CB_ResetBlt.Checked)
            End Using

            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            Sandbox.SetMarker("auto_restart.ini", False)
            Sandbox.SetMarker("auto_reset_bluetooth.ini", True)
            ' In the two-file layout single mode is selected, the recovery group is enabled and
            ' each box follows its marker.
            Using dialog As New SettingsForm
                dialog.Show()
                Assert.True(dialog.RB_Single.Checked)
                Assert.True(dialog.GB_BLTRecovery.Enabled)
                Assert.False(dialog.CB_Restart.Checked)
                Assert.True(dialog.CB_ResetBlt.Checked)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SwitchToSingleModeTakesTheLauncherBesideTheDialog()
        Using box As New Sandbox
            box.Install(Sandbox.ToolExe, Nothing)
            ' The working directory is process-wide, so it is put back in Finally even when an
            ' assertion fails.
            Dim workingDirectory As String = Environment.CurrentDirectory
            ' Started from a shortcut that starts it in another folder.
            Environment.CurrentDirectory = Path.GetTempPath()
            Try
                Using dialog As New SettingsForm
                    dialog.Show()
                    ' The dialog must find the launcher beside its own executable, not in the
                    ' working directory, to build the single layout.
                    dialog.RB_Single.Checked = True
                    ' Mono has no DirectorySecurity: the switch stops after the file swap.
                    Assert.Throws(Of PlatformNotSupportedException)(Sub() dialog.BT_OK.PerformClick())
                End Using
            Finally
                Environment.CurrentDirectory = workingDirectory
            End Try
            ' The file swap happened before the exception, so the folder now holds the valid
            ' single layout.
            Assert.True(SettingsModule.IsOseComm32ExeFilesValid(box.InstallFolder))
            Assert.True(SettingsModule.IsSingleInstanceMode(box.InstallFolder))
        End Using
    End Sub

    <Fact>
    Public Sub CancelClosesWithoutAChange()
        Using box As New Sandbox
            box.Install(Sandbox.LauncherExe, Sandbox.ToolExe)
            Sandbox.SetMarker("auto_restart.ini", True)
            Using dialog As New SettingsForm
                dialog.Show()
                ' Every control is changed away from its starting state before Cancel.
                dialog.RB_Multiple.Checked = True
                dialog.CB_Restart.Checked = False
                dialog.CB_ResetBlt.Checked = True
                dialog.BT_Cancel.PerformClick()
                ' Cancel hides the dialog; the checks below show that the layout and both markers
                ' stayed as they were.
                Assert.False(dialog.Visible)
            End Using
            Assert.True(SettingsModule.IsSingleInstanceMode(box.InstallFolder))
            Assert.True(File.Exists(Path.Combine(box.InstallFolder, "OseComm32_org.exe")))
            Assert.True(File.Exists(Path.Combine(Sandbox.MarkerFolder, "auto_restart.ini")))
            Assert.False(File.Exists(Path.Combine(Sandbox.MarkerFolder, "auto_reset_bluetooth.ini")))
        End Using
    End Sub
End Class
