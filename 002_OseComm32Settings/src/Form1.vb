' Presents a settings dialog that switches an installed program between multiple-instance and
' single-instance mode and toggles two launcher options. Load finds the install folder through the
' file association, checks the executables, and stores the starting state in form fields. OK
' compares those stored values with the controls and only changes on disk what the user altered.
' Single-instance mode puts a launcher under the main executable's name and keeps the real one as
' OseComm32_org.exe. Each option is stored only as the presence of an empty marker file in the
' launcher settings folder.
Imports System.IO
Imports System.Security.AccessControl

Public Class Form1
    ''' <summary>
    ''' Install folder from GetOseComm32Folder, with no trailing separator, so every path is built
    ''' by appending a backslash and a file name.
    ''' </summary>
    Dim exeFolder As String = ""
    ''' <summary>
    ''' Mode found at load; OK compares it with RB_Multiple so files are swapped only when the user
    ''' changed the mode.
    ''' </summary>
    Dim isMultipleInstancesOnStart As Boolean
    ''' <summary>
    ''' Option states read from marker-file presence at load, kept so OK can tell whether either
    ''' checkbox changed.
    ''' </summary>
    Dim org_autoRestart As Boolean = False
    Dim org_autoResetBlt As Boolean = False
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        exeFolder = GetOseComm32Folder()
        ' With no registered command for .osf there is nothing to configure, so the dialog closes
        ' before any control is filled.
        If exeFolder Is Nothing Then
            MessageBox.Show(My.Resources.Resource1.MSG_NEED_TO_INSTALL_OSECOMM, My.Resources.Resource1.TITLE_OSECOMM32_SETTINGS, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Close()
            Exit Sub
        End If

        If IsOseComm32ExeFilesValid(exeFolder) = False Then
            MessageBox.Show(My.Resources.Resource1.MSG_REINSTALL_OSECOMM, My.Resources.Resource1.TITLE_OSECOMM32_SETTINGS, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Close()
            Exit Sub
        End If

        ' The mode is inferred from which executable sits under the main name, not from the mode
        ' marker file.
        If IsSingleInstanceMode(exeFolder) = True Then
            isMultipleInstancesOnStart = False
            RB_Single.Checked = True
        Else
            isMultipleInstancesOnStart = True
            RB_Multiple.Checked = True
        End If

        If File.Exists(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESTART_INI) Then
            org_autoRestart = True
        End If
        CB_Restart.Checked = org_autoRestart

        If File.Exists(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESET_BLUETOOTH_INI) Then
            org_autoResetBlt = True
        End If
        CB_ResetBlt.Checked = org_autoResetBlt
    End Sub

    ''' <summary>
    ''' The recovery options only affect the launcher, so the group is usable only while single mode
    ''' is chosen; setting RB_Single during load also raises this event.
    ''' </summary>
    Private Sub RB_Single_CheckedChanged(sender As Object, e As EventArgs) Handles RB_Single.CheckedChanged
        GB_BLTRecovery.Enabled = RB_Single.Checked
    End Sub

    Private Sub BT_OK_Click(sender As Object, e As EventArgs) Handles BT_OK.Click

        ' Renaming or replacing the executable while it runs would fail or disturb it, so the
        ' change is refused and the dialog stays open for another try.
        If isMultipleInstancesOnStart <> RB_Multiple.Checked Then
            If IsOseCommRunning() = True Then
                MessageBox.Show(My.Resources.Resource1.MSG_OSECOMM_IS_RUNNING, My.Resources.Resource1.TITLE_OSECOMM32_SETTINGS, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If

            ' Multiple mode removes the launcher, restores the original executable under the main
            ' name, then drops the mode marker.
            If RB_Multiple.Checked Then
                File.Delete(exeFolder & "\OseComm32.exe")
                File.Move(exeFolder & "\OseComm32_org.exe", exeFolder & "\OseComm32.exe")
                ' The launcher settings folder is created with the access rules copied from the
                ' main settings folder; if it already exists, the call leaves it in place.
                Directory.CreateDirectory(GetOseComm32_Launcher_SettingsFolder, New DirectorySecurity(GetOseComm32_SettingsFolder, AccessControlSections.All))
                File.Delete(GetOseComm32_Launcher_SettingsFolder() & SINGLE_INSTANCE_MODE_INI)
            Else
                ' Single mode deletes any stale original first, because File.Move throws when the
                ' target exists, then moves the original aside and copies the launcher in.
                File.Delete(exeFolder & "\OseComm32_org.exe")
                File.Move(exeFolder & "\OseComm32.exe", exeFolder & "\OseComm32_org.exe")
                ' The launcher ships beside this program, whatever the working directory.
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OseComm32.exe"), exeFolder & "\OseComm32.exe")
                Directory.CreateDirectory(GetOseComm32_Launcher_SettingsFolder, New DirectorySecurity(GetOseComm32_SettingsFolder, AccessControlSections.All))
                File.WriteAllText(GetOseComm32_Launcher_SettingsFolder() & SINGLE_INSTANCE_MODE_INI, "")
            End If
        End If

        ' Options are written only when one differs from its load state; if the mode block already
        ' swapped files and the program is then found running, the mode change stays but the
        ' option change is dropped.
        If (org_autoRestart <> CB_Restart.Checked) Or
            (org_autoResetBlt <> CB_ResetBlt.Checked) Then
            If IsOseCommRunning() = True Then
                MessageBox.Show(My.Resources.Resource1.MSG_OSECOMM_IS_RUNNING, My.Resources.Resource1.TITLE_OSECOMM32_SETTINGS, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If

            Directory.CreateDirectory(GetOseComm32_Launcher_SettingsFolder, New DirectorySecurity(GetOseComm32_SettingsFolder, AccessControlSections.All))

            If CB_Restart.Checked = True Then
                File.WriteAllText(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESTART_INI, "")
            Else
                ' File.Delete does not throw for a missing file, so clearing an option that was
                ' never set needs no existence check.
                File.Delete(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESTART_INI)
            End If

            If CB_ResetBlt.Checked = True Then
                File.WriteAllText(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESET_BLUETOOTH_INI, "")
            Else
                File.Delete(GetOseComm32_Launcher_SettingsFolder() & AUTO_RESET_BLUETOOTH_INI)
            End If
        End If
        Me.Close()
    End Sub

    Private Sub BT_Cancel_Click(sender As Object, e As EventArgs) Handles BT_Cancel.Click
        Me.Close()
    End Sub


End Class
