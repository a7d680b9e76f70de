Imports System.Diagnostics
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests set up as a user or an installer would: an install folder, settings files, the
''' registry keys and the marker files that the two programs read. Dispose puts back every key
''' and marker file as it was, ends the processes started here and deletes its folders.
''' </summary>
Friend NotInheritable Class Sandbox
    Implements IDisposable

    ''' <summary>
    ''' Written as ClassGUID on each active port's instance key, where the WMI stub reads it back as
    ''' ClassGuid.
    ''' </summary>
    Private Const PORTS_GUID As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
    ''' <summary>
    ''' Holds one value per port, named COMn, whose data is the port's device path; AddBluetoothPort
    ''' writes it for both active and inactive ports.
    ''' </summary>
    Private Const ARBITER_KEY As String = "SYSTEM\CurrentControlSet\Control\COM Name Arbiter\Devices"
    Private Const BTHENUM_KEY As String = "SYSTEM\CurrentControlSet\Enum\BTHENUM"
    Private Const SPP_DEVICE As String = "{00001101-0000-1000-8000-00805f9b34fb}_LOCALMFG&0002"

    ''' <summary>
    ''' The launcher and the tool share the name OseComm32.exe in different build folders; Install
    ''' gives the tool its OseComm32_org.exe name in the install folder.
    ''' </summary>
    Private Shared ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Friend Shared ReadOnly LauncherExe As String = Path.Combine(BinFolder, "OseComm32.exe")
    Friend Shared ReadOnly ToolExe As String = Path.Combine(BinFolder, "tool", "OseComm32.exe")
    Friend Shared ReadOnly SettingsExe As String = Path.Combine(BinFolder, "OseComm32Settings.exe")
    ''' <summary>
    ''' Common application data is shared by the whole machine, not by one sandbox, so the
    ''' constructor records each marker and Dispose puts it back.
    ''' </summary>
    Friend Shared ReadOnly MarkerFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Mivanix", "OseComm32_Launcher")

    ''' <summary>
    ''' The constructor saves these keys and Dispose restores them by index, so savedKeyCopies must
    ''' stay in the same order as this array.
    ''' </summary>
    Private Shared ReadOnly SavedKeys As Tuple(Of RegistryKey, String)() = {
        Tuple.Create(Registry.ClassesRoot, ".osf"), Tuple.Create(Registry.ClassesRoot, "osffile"),
        Tuple.Create(Registry.LocalMachine, ARBITER_KEY), Tuple.Create(Registry.LocalMachine, BTHENUM_KEY),
        Tuple.Create(Registry.CurrentUser, "SOFTWARE\Mivanix\OseComm32Launcher")}
    Private Shared ReadOnly Markers As String() = {"auto_restart.ini", "auto_reset_bluetooth.ini"}

    ''' <summary>
    ''' Holds Nothing for a key that did not exist, so Dispose leaves that key deleted.
    ''' </summary>
    Private ReadOnly savedKeyCopies As New List(Of KeyCopy)
    Private ReadOnly savedMarkers As New Dictionary(Of String, Boolean)
    Private ReadOnly launchers As New List(Of Process)
    ''' <summary>
    ''' A fresh 32-hex-digit name per sandbox keeps the settings files, install folders and event
    ''' logs of different tests apart.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "osecomm-test-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly InstallFolder As String = Path.Combine(Folder, "Ose Comm")
    Private ReadOnly EventLogFolder As String = Path.Combine(Folder, "eventlog")

    ''' <summary>
    ''' A recursive snapshot of a key: its values with their kinds, and each subkey under its name.
    ''' </summary>
    Private Class KeyCopy
        Public Values As New List(Of Tuple(Of String, Object, RegistryValueKind))
        Public SubKeys As New Dictionary(Of String, KeyCopy)
    End Class

    ''' <summary>
    ''' Each test starts with no .osf association, no ports or Plug and Play devices, no launcher
    ''' key and no markers, whatever the machine had before.
    ''' </summary>
    Friend Sub New()
        Directory.CreateDirectory(InstallFolder)
        For Each saved In SavedKeys
            savedKeyCopies.Add(CopyKey(saved.Item1.OpenSubKey(saved.Item2)))
            ' False makes a missing key no error.
            saved.Item1.DeleteSubKeyTree(saved.Item2, False)
        Next
        ' Recreated empty and closed at once, so the launcher finds the arbiter key even before
        ' any port is added.
        Registry.LocalMachine.CreateSubKey(ARBITER_KEY).Close()
        For Each marker In Markers
            savedMarkers(marker) = File.Exists(Path.Combine(MarkerFolder, marker))
            SetMarker(marker, False)
        Next
    End Sub

    ''' <summary>
    ''' Launchers are ended first so none can start a tool again while the tools are being killed.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        For Each launcher In launchers
            If Not launcher.HasExited Then launcher.Kill()
        Next
        For Each tool In ToolProcesses()
            tool.Item1.Kill()
            ' Each tool's settings copy lives in its own folder under the temp folder, outside
            ' Folder, so that folder is deleted here.
            Dim copy As String = Path.GetDirectoryName(tool.Item2)
            If Directory.Exists(copy) Then Directory.Delete(copy, True)
        Next
        For i As Integer = 0 To SavedKeys.Length - 1
            ' Whatever the test wrote is deleted before the saved tree is written back, so none of
            ' it survives.
            SavedKeys(i).Item1.DeleteSubKeyTree(SavedKeys(i).Item2, False)
            ' The key returned by CreateSubKey is closed by WriteKey's Using.
            If savedKeyCopies(i) IsNot Nothing Then WriteKey(SavedKeys(i).Item1.CreateSubKey(SavedKeys(i).Item2), savedKeyCopies(i))
        Next
        For Each marker In savedMarkers
            SetMarker(marker.Key, marker.Value)
        Next
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Takes ownership of the key and closes it; Nothing, for a missing key, gives Nothing.
    ''' </summary>
    Private Shared Function CopyKey(key As RegistryKey) As KeyCopy
        If key Is Nothing Then Return Nothing
        Using key
            Dim result As New KeyCopy
            For Each name In key.GetValueNames()
                ' The kind is kept so values such as the MultiString HardwareID come back with the
                ' same type.
                result.Values.Add(Tuple.Create(name, key.GetValue(name), key.GetValueKind(name)))
            Next
            For Each name In key.GetSubKeyNames()
                result.SubKeys(name) = CopyKey(key.OpenSubKey(name))
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Closes the given key when done, and each created subkey in its own recursive call, so Mono
    ''' writes all of them to disk.
    ''' </summary>
    Private Shared Sub WriteKey(key As RegistryKey, saved As KeyCopy)
        Using key
            For Each value In saved.Values
                key.SetValue(value.Item1, value.Item2, value.Item3)
            Next
            For Each subKey In saved.SubKeys
                WriteKey(key.CreateSubKey(subKey.Key), subKey.Value)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Registers the .osf open command, on the extension's own shell key or, given a file type,
    ''' on that type's key with the extension naming it.
    ''' </summary>
    Friend Sub SetOsfCommand(command As String, Optional fileType As String = Nothing)
        ' Both forms are cleared first, so switching forms leaves no stale command; e.g.
        ' SetOsfCommand(c, "osffile") leaves .osf naming osffile and osffile\shell\open\command
        ' holding c.
        Registry.ClassesRoot.DeleteSubKeyTree(".osf", False)
        Registry.ClassesRoot.DeleteSubKeyTree("osffile", False)
        If fileType IsNot Nothing Then
            SetValue(Registry.ClassesRoot, ".osf", "", fileType)
        End If
        ' The two-argument If gives fileType unless it is Nothing, so the command goes under
        ' osffile or under .osf.
        SetValue(Registry.ClassesRoot, If(fileType, ".osf") & "\shell\open\command", "", command)
    End Sub

    ''' <summary>
    ''' Mono writes a key to disk, where the programs started here read it, when it is closed.
    ''' </summary>
    Friend Shared Sub SetValue(root As RegistryKey, keyPath As String, name As String, value As Object)
        Using key = root.CreateSubKey(keyPath)
            ' An empty name sets the key's default value.
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' Installs OseComm32.exe and OseComm32_org.exe from the given files (Nothing: none) and
    ''' associates .osf with the install folder's OseComm32.exe, as the installer does.
    ''' </summary>
    Friend Sub Install(oseComm32 As String, oseComm32Org As String)
        ' Nothing deletes the target, so each call fixes both files; otherwise the file is
        ' overwritten.
        For Each file In {Tuple.Create(oseComm32, "OseComm32.exe"), Tuple.Create(oseComm32Org, "OseComm32_org.exe")}
            Dim target As String = Path.Combine(InstallFolder, file.Item2)
            If file.Item1 Is Nothing Then
                IO.File.Delete(target)
            Else
                IO.File.Copy(file.Item1, target, True)
            End If
        Next
        ' Quoted path and quoted %1, so the space in the "Ose Comm" folder does not split the
        ' command.
        SetOsfCommand("""" & Path.Combine(InstallFolder, "OseComm32.exe") & """ ""%1""")
    End Sub

    Friend Shared Sub SetMarker(name As String, present As Boolean)
        If present Then
            Directory.CreateDirectory(MarkerFolder)
            ' Only the file's presence matters, so it is left empty.
            File.WriteAllText(Path.Combine(MarkerFolder, name), "")
        Else
            File.Delete(Path.Combine(MarkerFolder, name))
        End If
    End Sub

    ''' <summary>
    ''' Every call writes the same path in Folder, so a second call replaces the first file; e.g.
    ''' WriteSettings(5, 1) gives RunAtStart=1 and COM=5.
    ''' </summary>
    Friend Function WriteSettings(comNumber As Integer, runAtStart As Integer) As String
        Dim settings As String = Path.Combine(Folder, "My Port.osf")
        File.WriteAllLines(settings, {"[OSECOMM]", "RunAtStart=" & runAtStart, "RunMinimized=0",
                                      "[RS232]", "COM=" & comNumber, "Baud=9600"})
        Return settings
    End Function

    ''' <summary>
    ''' Registers a Bluetooth serial port as Windows' Bluetooth stack does; active also adds its
    ''' Plug and Play key, which stays while the device is there.
    ''' </summary>
    Friend Sub AddBluetoothPort(comNumber As Integer, active As Boolean)
        ' The COM number is built into the instance name, e.g. 5 gives
        ' 7&1A2B3C45&0&000000000000_00000000, and RemoveBluetoothDevice must build it the same
        ' way.
        Dim instance As String = "7&1A2B3C4" & comNumber & "&0&000000000000_00000000"
        ' The arbiter data is this instance's device path in lower case; an inactive port gets
        ' only this entry.
        SetValue(Registry.LocalMachine, ARBITER_KEY, "COM" & comNumber,
                          "\\?\bthenum#" & SPP_DEVICE.ToLowerInvariant() & "#" & instance.ToLowerInvariant() & "#{86e0d1e0-8089-11d0-9ce4-08003e301f73}")
        If active Then
            ' The WMI stub lists this key with DeviceID BTHENUM\<device>\<instance> in upper case
            ' and the values below as ClassGuid, HardwareID and Name.
            Using key = Registry.LocalMachine.CreateSubKey(BTHENUM_KEY & "\" & SPP_DEVICE & "\" & instance)
                key.SetValue("ClassGUID", PORTS_GUID)
                key.SetValue("HardwareID", {"BTHENUM\" & SPP_DEVICE}, RegistryValueKind.MultiString)
                key.SetValue("FriendlyName", "Standard Serial over Bluetooth link (COM" & comNumber & ")")
            End Using
        End If
    End Sub

    Friend Sub RemoveBluetoothDevice(comNumber As Integer)
        ' Only the instance key goes; the arbiter entry stays, so the port remains registered
        ' while its device is gone.
        Registry.LocalMachine.DeleteSubKeyTree(BTHENUM_KEY & "\" & SPP_DEVICE & "\7&1A2B3C4" & comNumber & "&0&000000000000_00000000")
    End Sub

    ''' <summary>
    ''' Starts the launcher as the .osf association does, with the settings file's path.
    ''' </summary>
    Friend Function StartLauncher(settings As String) As Process
        ' Started through mono with both paths quoted, so spaces in them survive.
        Dim start As New ProcessStartInfo("mono", """" & LauncherExe & """ """ & settings & """") With {.UseShellExecute = False}
        ' MONO_IOMAP lets Mono resolve the Windows-style paths the programs use;
        ' MONO_EVENTLOG_TYPE sends event log entries to files under EventLogFolder, which
        ' EventLogText reads.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & EventLogFolder
        Dim launcher As Process = Process.Start(start)
        ' Kept so Dispose can kill any launcher still running.
        launchers.Add(launcher)
        Return launcher
    End Function

    ''' <summary>
    ''' The running tools of this install folder, each with the settings file it was started on,
    ''' read from their command lines.
    ''' </summary>
    Friend Function ToolProcesses() As List(Of Tuple(Of Process, String))
        Dim tools As New List(Of Tuple(Of Process, String))
        Dim toolPath As String = Path.Combine(InstallFolder, "OseComm32_org.exe")
        ' Each process's command line is read from /proc, where its arguments are separated by NUL
        ' characters.
        For Each proc In Directory.GetDirectories("/proc")
            Dim args As String()
            Try
                args = File.ReadAllText(proc & "/cmdline").Split(ChrW(0))
            Catch ex As IOException
                ' Directories without a readable cmdline, or processes that ended meanwhile, are
                ' skipped.
                Continue For
            End Try
            ' The argument after the exact path of the installed tool is taken as its settings
            ' file, with backslashes turned into slashes so it compares with Linux paths.
            Dim i As Integer = Array.IndexOf(args, toolPath)
            If i >= 0 AndAlso i + 1 < args.Length Then
                ' The process ID is the directory's name under /proc.
                tools.Add(Tuple.Create(Process.GetProcessById(CInt(Path.GetFileName(proc))), args(i + 1).Replace("\"c, "/"c)))
            End If
        Next
        Return tools
    End Function

    Friend Function EventLogText() As String
        ' Every file in the OseComm32 folder under EventLogFolder is read and joined with line
        ' feeds; before anything is logged the text is empty.
        Dim logFolder As String = Path.Combine(EventLogFolder, "OseComm32")
        If Not Directory.Exists(logFolder) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(logFolder).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Checks the condition first and then every 200 ms, returning True as soon as it holds and
    ''' False once the deadline has passed; e.g. 30 gives about 150 checks.
    ''' </summary>
    Friend Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function
End Class
