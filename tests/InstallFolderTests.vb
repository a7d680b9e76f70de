Imports LauncherModule = OseCom32_Launcher.Module1
Imports SettingsModule = OseComm32_Settings.Module1

''' <summary>
''' Both programs find the install folder through the .osf association (Module1).
''' </summary>
Public Class InstallFolderTests

    <Fact>
    Public Sub OsfCommandIsReadFromTheExtensionOrItsFileType()
        Using box As New Sandbox
            ' The unquoted command sits on the extension's own shell key; both modules take the
            ' executable's folder, dropping the file name and the %1 argument.
            box.SetOsfCommand("/opt/osecomm/OseComm32.exe %1")
            Assert.Equal("/opt/osecomm", SettingsModule.GetOseComm32Folder())
            Assert.Equal("/opt/osecomm", LauncherModule.GetOseComm32Folder())

            ' In the second form the extension's default value names the file type osffile, and
            ' that type's shell key holds a quoted path with spaces.
            box.SetOsfCommand("""/opt/Ose Comm 32/OseComm32.exe"" ""%1""", "osffile")
            Assert.Equal("/opt/Ose Comm 32", SettingsModule.GetOseComm32Folder())
            Assert.Equal("/opt/Ose Comm 32/OseComm32.exe", LauncherModule.GetPathFromCommand(LauncherModule.FindAssociatedCommand(".osf")))
        End Using
    End Sub

    <Fact>
    Public Sub NoAssociationGivesNothing()
        Using box As New Sandbox
            Assert.Null(SettingsModule.GetOseComm32Folder())
            Assert.Null(LauncherModule.GetOseComm32Folder())

            ' The extension now names a file type that has no open command, and that still gives
            ' Nothing.
            Sandbox.SetValue(Registry.ClassesRoot, ".osf", "", "osffile")
            Assert.Null(SettingsModule.GetOseComm32Folder())
        End Using
    End Sub
End Class
