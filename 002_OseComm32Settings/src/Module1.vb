' Provides shared helpers for the settings dialog: folder paths under the common application data
' folder, discovery of the install folder from the registry, checks of the executables by their
' version-info description, and a running-process test. Install discovery feeds
' FindAssociatedCommand, which reads the open command registered for .osf under HKEY_CLASSES_ROOT,
' into GetPathFromCommand, which takes the first token of that command line. The description
' strings tell the real program apart from the launcher that replaces it in single-instance mode.
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Module Module1
    ''' <summary>
    ''' Each folder name starts and ends with a backslash, so callers append a file name directly to
    ''' the returned path.
    ''' </summary>
    Const SETTINGS_FOLDER_OSECOM32 = "\Mivanix\OseComm32\"
    Const SETTINGS_FOLDER_OSECOM32_LAUNCHER = "\Mivanix\OseComm32_Launcher\"
    Friend Const SINGLE_INSTANCE_MODE_INI = "single_instance_mode.ini"
    Friend Const AUTO_RESTART_INI = "auto_restart.ini"
    Friend Const AUTO_RESET_BLUETOOTH_INI = "auto_reset_bluetooth.ini"

    Public Function GetOseComm32_SettingsFolder() As String
        GetOseComm32_SettingsFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & SETTINGS_FOLDER_OSECOM32
    End Function

    Public Function GetOseComm32_Launcher_SettingsFolder() As String
        GetOseComm32_Launcher_SettingsFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & SETTINGS_FOLDER_OSECOM32_LAUNCHER
    End Function


    ''' <summary>
    ''' For an open command "C:\Apps\X\app.exe" "%1" this yields the path C:\Apps\X\app.exe and
    ''' returns the folder C:\Apps\X; it returns Nothing when no command is registered.
    ''' </summary>
    Public Function GetOseComm32Folder() As String
        Dim openCommand = FindAssociatedCommand(".osf")
        If openCommand = "" Then
            Return Nothing
        End If

        Dim exePath As String = GetPathFromCommand(openCommand)
        Return Path.GetDirectoryName(exePath)
    End Function

    ''' <summary>
    ''' Valid means either the real program sits under the main name, or the launcher does and the
    ''' real program sits beside it as OseComm32_org.exe; any other mix, such as a launcher with no
    ''' original, returns False.
    ''' </summary>
    Public Function IsOseComm32ExeFilesValid(ByVal exeFolder As String) As Boolean
        If File.Exists(exeFolder & "\OseComm32.exe") = False Then
            Return False
        End If

        If GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseComm32 communication protocol" Then
            Return True
        End If

        If GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseCom32_Launcher" Then
            If File.Exists(exeFolder & "\OseComm32_org.exe") = False Then
                Return False
            End If

            If GetProgramDescription(exeFolder & "\OseComm32_org.exe") = "OseComm32 communication protocol" Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Relies on IsOseComm32ExeFilesValid having passed; only the file under the main name is
    ''' inspected.
    ''' </summary>
    Public Function IsSingleInstanceMode(ByVal exeFolder As String) As Boolean
        If GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseCom32_Launcher" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the FileDescription field of the file's version resource; the comparisons above depend
    ''' on its exact text.
    ''' </summary>
    Private Function GetProgramDescription(ByVal filePath As String) As String
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(filePath)
        Return info.FileDescription
    End Function

    ''' <summary>
    ''' Matches by process name without extension, so a running launcher also counts, since it
    ''' carries the same file name.
    ''' </summary>
    Public Function IsOseCommRunning() As Boolean
        Dim procs() As Process = Process.GetProcessesByName("OseComm32")

        If procs.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#Region "COPY METHODS in Microsoft.Build.Utilities.Utilities"

    Friend Function GetPathFromCommand(ByVal command As String) As String
        ' TextFieldParser can treat quotations and spaces nicely.
        Dim bytes = Encoding.Unicode.GetBytes(command)
        Using stream = New MemoryStream(bytes, False)
            Using reader = New StreamReader(stream, Encoding.Unicode)
                Using parser = New Microsoft.VisualBasic.FileIO.TextFieldParser(reader)
                    parser.Delimiters = {" "}
                    parser.HasFieldsEnclosedInQuotes = True
                    Dim field = parser.ReadFields()
                    Return field(0)
                End Using
            End Using
        End Using
    End Function

    Friend Function FindAssociatedCommand(ByVal extName As String) As String
        Return FindAssociatedCommand(extName, "open")
    End Function

    ''' <summary>
    ''' When the extension key has its own shell subkey, the command is read there; otherwise its
    ''' default value names a file type whose shell\verb\command default holds the command, and the
    ''' result is empty when neither exists.
    ''' </summary>
    Private Function FindAssociatedCommand(ByVal extName As String, ByVal verb As String) As String
        If ExistClassesRootKey(extName & "\shell") Then
            Return GetShellCommandFromClassesRoot(extName, verb)
        End If

        Dim fileType = GetDefaultValueFromClassesRoot(extName)
        If fileType.Length = 0 Then
            Return String.Empty
        End If

        Return GetShellCommandFromClassesRoot(fileType, verb)
    End Function

    Private Function ExistClassesRootKey(ByVal keyName As String) As Boolean
        Dim key = Registry.ClassesRoot.OpenSubKey(keyName)
        If key Is Nothing Then
            Return False
        End If

        key.Close()
        Return True
    End Function

    Private Function GetDefaultValueFromClassesRoot(ByVal keyName As String) As String
        Dim key = Registry.ClassesRoot.OpenSubKey(keyName)
        If key Is Nothing Then Return String.Empty

        ' Falls back to an empty string, so callers test Length rather than Nothing.
        Dim value As String = key.GetValue(String.Empty, String.Empty)
        key.Close()
        Return value
    End Function

    ''' <summary>
    ''' An empty verb falls back to the first comma-separated entry of the shell key's default
    ''' value, then to open; FindAssociatedCommand always passes open.
    ''' </summary>
    Private Function GetShellCommandFromClassesRoot(ByVal fileType As String, ByVal verb As String) As String
        If verb.Length = 0 Then
            verb = GetDefaultValueFromClassesRoot(fileType & "shell").Split(","c)(0)
            If verb.Length = 0 Then
                verb = "open"
            End If
        End If

        Return GetDefaultValueFromClassesRoot(String.Format(
            "{0}\shell\{1}\command", fileType, verb))
    End Function
#End Region

End Module
