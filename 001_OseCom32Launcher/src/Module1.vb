' Finds the folder of the program registered to open ".osf" files by reading the shell command
' from HKEY_CLASSES_ROOT and keeping the first token of that command. It also builds machine-wide
' settings folder paths under CommonApplicationData. It checks the executables in a folder by the
' FileDescription in their version resources. A folder counts as valid in two cases: the main exe
' carries the protocol description, or the main exe carries the launcher description and a
' companion "_org" exe carries the protocol description. The launcher description alone is what
' marks single-instance mode.
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module Module1

    ''' <summary>
    ''' These are appended straight onto the CommonApplicationData path, so they need the leading
    ''' backslash, and the results keep a trailing separator.
    ''' </summary>
    Private Const SETTINGS_FOLDER_OSECOM32 As String = "\Mivanix\OseComm32\"
    Private Const SETTINGS_FOLDER_OSECOM32_LAUNCHER As String = "\Mivanix\OseComm32_Launcher\"

    Friend Const SINGLE_INSTANCE_MODE_INI As String = "single_instance_mode.ini"
    Friend Const AUTO_RESTART_INI As String = "auto_restart.ini"
    Friend Const AUTO_RESET_BLUETOOTH_INI As String = "auto_reset_bluetooth.ini"

    Public Function GetOseComm32_SettingsFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & SETTINGS_FOLDER_OSECOM32
    End Function
    Public Function GetOseComm32_Launcher_SettingsFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & SETTINGS_FOLDER_OSECOM32_LAUNCHER
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty string, when no command is registered. For example, the
    ''' command "C:\Prog Files\App\OseComm32.exe" "%1" yields the first field C:\Prog
    ''' Files\App\OseComm32.exe and then the directory C:\Prog Files\App.
    ''' </summary>
    Public Function GetOseComm32Folder() As String
        Dim osfCmd As String = FindAssociatedCommand(".osf")

        If osfCmd = "" Then
            Return Nothing
        Else
            Return Path.GetDirectoryName(GetPathFromCommand(osfCmd))
        End If
    End Function
    ''' <summary>
    ''' If the main exe is the launcher, validity depends on the _org exe beside it. A missing file
    ''' or any other description gives False.
    ''' </summary>
    Public Function IsOseComm32ExeFilesValid(exeFolder As String) As Boolean
        If File.Exists(exeFolder & "\OseComm32.exe") Then
            If GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseComm32 communication protocol" Then
                Return True
            ElseIf GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseCom32_Launcher" Then
                If File.Exists(exeFolder & "\OseComm32_org.exe") Then
                    If GetProgramDescription(exeFolder & "\OseComm32_org.exe") = "OseComm32 communication protocol" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The existence of the file is not checked here, and FileVersionInfo.GetVersionInfo throws
    ''' FileNotFoundException for a missing file, so call IsOseComm32ExeFilesValid first.
    ''' </summary>
    Public Function IsSingleInstanceMode(exeFolder As String) As Boolean
        If GetProgramDescription(exeFolder & "\OseComm32.exe") = "OseCom32_Launcher" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' FileDescription is Nothing when the file has no version resource, so the string comparisons
    ''' made by callers come out False.
    ''' </summary>
    Private Function GetProgramDescription(filePath As String) As String
        Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(filePath)
        Return fileVersion.FileDescription
    End Function

    ''' <summary>
    ''' Matches by process name without the ".exe" extension, so an instance started from any folder
    ''' counts.
    ''' </summary>
    Public Function IsOseCommRunning() As Boolean
        If Process.GetProcessesByName("OseComm32").Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The command is turned into UTF-16 bytes and read back through a stream so that
    ''' TextFieldParser can split it on spaces while keeping quoted paths whole. For example, "C:\A
    ''' B\x.exe" /p gives the fields C:\A B\x.exe and /p.
    ''' </summary>
    Friend Function GetPathFromCommand(ByVal command As String) As String
        ' to support space contained long file name.
        Dim array() As Byte = Encoding.Unicode.GetBytes(command)
        Using ms As New MemoryStream(array, False)
            Using sr As New StreamReader(ms, Encoding.Unicode)
                Dim retfields As String()
                Using csv = New Microsoft.VisualBasic.FileIO.TextFieldParser(sr) With
                    {
                    .Delimiters = {" "},
                    .HasFieldsEnclosedInQuotes = True
                    }
                    retfields = csv.ReadFields()
                End Using
                Return retfields(0)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The verb defaults to "open".
    ''' </summary>
    Friend Function FindAssociatedCommand(ByVal extName As String) As String
        Return FindAssociatedCommand(extName, "open")
    End Function

    ''' <summary>
    ''' If the extension key has its own shell subkey, the command is read there. Otherwise the
    ''' key's default value names a file type whose shell key is used, e.g. .osf → TypeName →
    ''' TypeName\shell\open\command.
    ''' </summary>
    Private Function FindAssociatedCommand(ByVal extName As String, ByVal verb As String) As String
        If ExistClassesRootKey(extName & "\shell") Then
            Return GetShellCommandFromClassesRoot(extName, verb)
        Else
            Dim fileType As String = GetDefaultValueFromClassesRoot(extName)
            If fileType.Length = 0 Then
                Return String.Empty
            End If
            Return GetShellCommandFromClassesRoot(fileType, verb)
        End If
    End Function

    ''' <summary>
    ''' Only tests for presence; the key is opened read-only and closed at once.
    ''' </summary>
    Private Function ExistClassesRootKey(ByVal keyName As String) As Boolean
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName)
        If reg Is Nothing Then
            Return False
        End If
        reg.Close()
        Return True
    End Function

    ''' <summary>
    ''' Both a missing key and a missing default value give String.Empty, which callers treat as
    ''' "not found".
    ''' </summary>
    Private Function GetDefaultValueFromClassesRoot(ByVal keyName As String) As String
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName)
        If reg Is Nothing Then
            Return String.Empty
        End If
        Dim ret As String = CStr(reg.GetValue(String.Empty, String.Empty))
        reg.Close()
        Return ret
    End Function

    Private Function GetShellCommandFromClassesRoot(ByVal fileType As String, ByVal verb As String) As String
        If verb.Length = 0 Then
            verb = GetDefaultValueFromClassesRoot(fileType & "shell").Split(","c)(0)
            If verb.Length = 0 Then
                verb = "open"
            End If
        End If
        ' The default value of ...\shell\<verb>\command is the full command line, usually the exe
        ' path followed by arguments such as "%1".
        Return GetDefaultValueFromClassesRoot(String.Format("{0}\shell\{1}\command", fileType, verb))
    End Function

End Module
