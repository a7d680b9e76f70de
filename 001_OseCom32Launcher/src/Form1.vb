' Runs a single-instance front end for a serial communication program. Main claims a named mutex,
' then either wakes or replaces a target process that is already running, records the file
' argument under HKCU, and finds the target executable through the ".osf" file association before
' it runs the form. Form1_Load starts LaunchCommThread on its own thread. That thread copies the
' config file to a temporary folder, can reset Bluetooth and rewrite the COM port, launches the
' target and polls it every three seconds. The worker updates the form's progress display and
' reports termination through Invoke, and the form's _closed flag decides whether closing the form
' must also stop the target.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' Registry subkey under HKEY_CURRENT_USER. Main creates it with CreateSubKey and reads it back
    ''' with Registry.GetValue through the full HKCU_MY_REGISTORY path.
    ''' </summary>
    Private Const MY_REGISTORY As String = "SOFTWARE\Mivanix\OseComm32Launcher"
    Private Const HKCU_MY_REGISTORY As String = "HKEY_CURRENT_USER\" + MY_REGISTORY
    ''' <summary>
    ''' Value name that holds the file argument of the last launch. Main compares a new argument
    ''' against it to choose between waking the running instance and restarting it.
    ''' </summary>
    Private Const CURRENT_ARG As String = "current_arg"
    ''' <summary>
    ''' Default config file name, appended to the settings folder when the launcher starts without a
    ''' file argument.
    ''' </summary>
    Private Const OSECOMST_CFG As String = "OseComSt.CFG"
    ''' <summary>
    ''' Name of a named event in the Global namespace. RequestRestartBluetooth opens and sets it,
    ''' which only has an effect when another process has already created the event.
    ''' </summary>
    Private Const TRIGGER_RESET As String = "Global\OseComm32_BTHService_TriggerResetBTH"

    ''' <summary>
    ''' Main assigns exePath and exeArg before Application.Run, so both are set by the time
    ''' Form1_Load hands them to the worker.
    ''' </summary>
    Private exePath As String
    Private exeArg As String
    Private worker As Threading.Thread
    ''' <summary>
    ''' Declared WithEvents so that LaunchComm_Terminated receives TerminateEvent, which the worker
    ''' raises on the UI thread through Invoke.
    ''' </summary>
    Private WithEvents LaunchComm As LaunchCommThread

    ''' <summary>
    ''' Set only when the worker reports that the target has ended, so Form1_Closing does not try to
    ''' terminate a process that is already gone.
    ''' </summary>
    Private _closed As Boolean = False

    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function ShowWindowAsync Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Private Declare Function IsIconic Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function IsWindowVisible Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    <DllImport("user32.dll", EntryPoint:="EnumWindows", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsDelegate, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="EnumChildWindows")>
    Private Shared Function EnumChildWindows(ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsDelegate, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowTextLength", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowText", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    ''' <summary>
    ''' Defines a delegate for the EnumWindows Win32 API Call.
    ''' </summary>
    Private Delegate Function EnumWindowsDelegate(ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean

    ''' <summary>
    ''' Index values for GetWindowLong. Only GWL_HWNDPARENT is used, to tell unowned top-level
    ''' windows from owned ones.
    ''' </summary>
    Public Enum GWL As Integer
        GWL_WNDPROC = -4
        GWL_HINSTANCE = -6
        GWL_HWNDPARENT = -8
        GWL_STYLE = -16
        GWL_EXSTYLE = -20
        GWL_USERDATA = -21
        GWL_ID = -12
    End Enum

    ''' <summary>
    ''' Compared case-insensitively with the ClassGuid property of each Win32_PnPEntity instance.
    ''' </summary>
    Private Const Ports_GUID As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
    Private Const SW_RESTORE As Integer = 9
    Private Const SW_SHOW As Integer = 5

    ''' <summary>
    ''' Returns without showing the form in three cases: another launcher holds the mutex but no
    ''' target process is found, the same file is requested again, or the user declines a restart.
    ''' The Finally block still closes the mutex on each of these returns.
    ''' </summary>
    Public Shared Sub Main()
        Dim MutexName As String = "Mutex of OseComm32 launcher"
        ' Created without initial ownership. Ownership is taken below by WaitOne, which lets a
        ' second launcher detect the first.
        Dim myMutex As New Threading.Mutex(False, MutexName)
        Dim hasHandle As Boolean = False
        Dim form As New Form1

        Try
            Const FILE_ARG_INDEX As Integer = 1
            ' Element 0 of GetCommandLineArgs is the executable itself, so index 1 is the first
            ' real argument, such as a config file path. Without it the argument is the empty
            ' string.
            Dim my_args As String() = Environment.GetCommandLineArgs
            Dim my_args1 As String
            If my_args.Count > FILE_ARG_INDEX Then
                my_args1 = my_args(FILE_ARG_INDEX)
            Else
                my_args1 = ""
            End If
            Dim exePath As String
            Try
                ' WaitOne(0) tests ownership without blocking. An abandoned mutex means its
                ' previous owner exited without releasing it, so it is treated as acquired.
                hasHandle = myMutex.WaitOne(0)
            Catch ex As System.Threading.AbandonedMutexException
                hasHandle = True
            End Try
            If Not hasHandle Then
                'Exception Old Version = Mutex exists already
                Dim proc As Process = ProcessClass.GetOseComm_orgProc
                If proc IsNot Nothing Then
                    'Running instance exists
                    Dim current_arg As String = CStr(Microsoft.Win32.Registry.GetValue(HKCU_MY_REGISTORY, CURRENT_ARG, ""))
                    ' An empty argument also counts as a match, so starting the launcher without a
                    ' file only brings the running target forward.
                    If my_args1 = current_arg Or my_args1 = "" Then
                        'the same file is selected to open => wake up running instance
                        WakeupWindow(ProcessClass.GetOseComm_orgWindowHandle(proc))
                        Exit Sub
                    Else
                        'different file is selected to open => ask to terminate running instance
                        Dim warning As String
                        ' Only the exact "ja-JP" UI culture gets the Japanese resource strings;
                        ' every other culture gets the default ones. ShowCheckingMessage uses the
                        ' same rule.
                        If Threading.Thread.CurrentThread.CurrentUICulture.Name = "ja-JP" Then
                            warning = String.Format(My.Resources.CONFIRM_RESTART_jaJP, my_args1)
                        Else
                            warning = String.Format(My.Resources.CONFIRM_RESTART, my_args1)
                        End If
                        Dim result As DialogResult = MessageBox.Show(warning, "OseComm32", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If result = DialogResult.No Then
                            Exit Sub
                        End If
                        'If old process was running in administrator, new process also should launch as administrator.
                        'Otherwise, access denined error is raised at hWnd for Cancel()
                        ProcessClass.TerminateOseComm_org(proc)
                        ' Waits up to 3000 ms for the old launcher to give up the mutex. The old
                        ' launcher releases it once its worker sees the target exit and its form
                        ' closes; if that takes too long, this launcher exits without writing the
                        ' registry.
                        Try
                            hasHandle = myMutex.WaitOne(3000)
                        Catch ex As System.Threading.AbandonedMutexException
                            hasHandle = True
                        End Try
                        If Not hasHandle Then
                            'Abort, if old process is not terminated
                            MessageBox.Show("ERROR: Failed to terminate current instance!", "OseComm32 Launcher")
                            Exit Sub
                        End If
                        'Old process is terminated => launch new process
                    End If
                Else
                    'No running instance
                    Exit Sub
                End If
            End If
            ' The target executable is taken to sit next to the program registered for ".osf"
            ' files. For example, a command path ending in "\OseComm32.exe" becomes
            ' "...\OseComm32_org.exe". Replace is case-sensitive and replaces every occurrence.
            Dim path As String = GetPathFromCommand(FindAssociatedCommand(".osf"))
            exePath = path.Replace("OseComm32.exe", "OseComm32_org.exe")
            ' The argument is recorded only after this launcher owns the mutex, so the stored
            ' value describes the instance that is about to run.
            Dim registory As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MY_REGISTORY)
            registory.SetValue(CURRENT_ARG, my_args1)   'OseCom.exe may not work if USB/BT is swapped.
            registory.Close()

            form.exePath = exePath
            form.exeArg = my_args1
            ' Blocks until the form closes. The mutex stays held for the whole run, which is what
            ' makes a later launcher's WaitOne(0) fail.
            Application.Run(form)
        Finally
            ' ReleaseMutex is only valid on the owning thread, hence the hasHandle guard; Close
            ' runs either way.
            If hasHandle Then myMutex.ReleaseMutex()    'releases the mutex once
            myMutex.Close()
        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Entries written by both the form and the worker go to this log under this source.
        EventLog1.Source = "OseComm32_Launcher"
        EventLog1.Log = "OseComm32"

        LaunchComm = New LaunchCommThread(exePath, exeArg, Me)
        ' The thread is left as a foreground thread, so it keeps the process alive until
        ' OseCommLauncherThread returns.
        worker = New Threading.Thread(AddressOf LaunchComm.OseCommLauncherThread)
        worker.Start()
    End Sub

    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' _closed is False when the user closes the form while the worker is still running, and
        ' then the target is terminated here. When the worker triggered the close itself, the
        ' target has already exited.
        EventLog1.WriteEntry("OseComm32 is closing")
        If Not _closed Then ProcessClass.TerminateOseComm_org(Nothing)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, because the worker raises TerminateEvent through Invoke.
    ''' </summary>
    Private Sub LaunchComm_Terminated() Handles LaunchComm.TerminateEvent
        _closed = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' These delegate types let the worker marshal UI updates onto the form's thread with Invoke,
    ''' which blocks the worker until the update has finished.
    ''' </summary>
    Public Delegate Sub ShowCheckingMessageDelegate(ByRef port As String)
    ''' <summary>
    ''' Shows the progress text and the port being checked. Refresh repaints at once, because the
    ''' worker sleeps for seconds right after invoking this method.
    ''' </summary>
    Public Sub ShowCheckingMessage(ByRef port As String)
        If Threading.Thread.CurrentThread.CurrentUICulture.Name = "ja-JP" Then
            LB_Text.Text = My.Resources.STARTING_jaJP
        Else
            LB_Text.Text = My.Resources.STARTING
        End If
        LB_CurrentPort.Text = port
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Refresh()
    End Sub

    Public Delegate Sub HideCheckingMessageDelegate()
    ''' <summary>
    ''' Minimizes and hides the form while the target runs; ShowCheckingMessage brings it back.
    ''' </summary>
    Public Sub HideCheckingMessage()
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Brings an existing target window forward. A hidden window is sent a custom message through
    ''' SendMessage, a minimized one is restored and focused, and a normal one is only focused. A
    ''' zero handle does nothing.
    ''' </summary>
    Private Shared Sub WakeupWindow(hWnd As IntPtr)
        If hWnd <> IntPtr.Zero Then
            If Not IsWindowVisible(hWnd) Then
                ProcessClass.SendMessage(hWnd, 1025, New IntPtr(1), New IntPtr(513))    'SW_NORMAL to SW_MINIMIZE
            ElseIf IsIconic(hWnd) Then   'SW_MINIMIZE to SW_NORMAL
                ShowWindowAsync(hWnd, SW_RESTORE)   'SW_NORMAL
                SetForegroundWindow(hWnd)           'SW_SHOW
            Else
                SetForegroundWindow(hWnd)           'SW_SHOW
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns value names such as "COM5" from the COM Name Arbiter key. A name is kept only when
    ''' its data contains lower-case "bthenum" (Contains is case-sensitive) and the first "_" part
    ''' of its fifth "&amp;"-separated field is twelve zeros. For example, "000000000000_..."
    ''' qualifies, while "000000000001_D00DFEFD99E6_00" does not.
    ''' </summary>
    Private Shared Function SearchRegisteredBluetoothPorts() As ArrayList
        Dim resultPorts As New ArrayList
        Dim registory As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\COM Name Arbiter\Devices")
        Dim portNames() As String = registory.GetValueNames()
        For Each key As String In portNames
            Dim PortCap As String = CStr(registory.GetValue(key))
            'Bluetooth port is an entry contained 'bthenum'
            If PortCap.Contains("bthenum") Then
                ' The Length check skips entries with fewer than four "&" separators, which would
                ' otherwise fail on param(4).
                Dim param() As String = PortCap.Split("&"c)
                'e.g. param(4) = "000000000001_D00DFEFD99E6_00"
                If param.Length >= 5 AndAlso param(4).Split("_"c)(0) = "000000000000" Then
                    'OseComm32 port is an entry contained '000000000000'
                    resultPorts.Add(key)
                End If
            End If
        Next
        registory.Close()
        Return resultPorts
    End Function

    ''' <summary>
    ''' Lists Bluetooth COM ports by querying WMI Win32_PnPEntity for devices in the Ports class.
    ''' The port name is taken from each device's Name, and its DeviceID is filtered by the same
    ''' twelve-zero rule as SearchRegisteredBluetoothPorts. The worker calls it after a Bluetooth
    ''' reset and on every monitoring cycle to see which ports are active.
    ''' </summary>
    Private Shared Function SearchActiveBluetoothPorts() As ArrayList
        ' Captures the first "COM" followed by digits. For example, "Standard Serial over
        ' Bluetooth link (COM7)" yields "COM7".
        Dim findCOM_regex As New System.Text.RegularExpressions.Regex("(COM\d+)")
        Dim resultPorts As New ArrayList

        Dim res As Management.ManagementClass = New Management.ManagementClass("Win32_PnPEntity")
        Dim col As Management.ManagementObjectCollection = res.GetInstances()
        For Each cur As Management.ManagementObject In col
            Dim class_uid As String = CStr(cur("ClassGuid"))
            If class_uid IsNot Nothing AndAlso class_uid.Equals(Ports_GUID, StringComparison.InvariantCultureIgnoreCase) Then
                'Bluetooth port is to has same ClassGuid as that of "Ports" in DEVMGMT.MSC
                Dim deviceID As String = CStr(cur.Item("DeviceID"))
                Dim hardwareID() As String = CType(cur.Item("HardwareID"), String())
                Dim name As String = ""

                Dim cap As String = CStr(cur.Item("Name"))
                If cap IsNot Nothing Then
                    Dim match As System.Text.RegularExpressions.Match = findCOM_regex.Match(cap)
                    If match.Success Then name = match.Value
                End If

                ' A device qualifies only when it has a COM name, a non-null HardwareID and a
                ' DeviceID that starts with upper-case "BTHENUM".
                If name <> "" And deviceID IsNot Nothing And hardwareID IsNot Nothing AndAlso deviceID.StartsWith("BTHENUM") Then
                    'e.g. param(4) = "000000000001_D00DFEFD99E6_00"
                    Dim param() As String = deviceID.Split("&"c)
                    If param.Length >= 5 AndAlso param(4).Split("_"c)(0) = "000000000000" Then
                        resultPorts.Add(name)
                    End If
                End If
            End If
            ' Each ManagementObject is disposed inside the loop, and the collection and the class
            ' are disposed afterwards.
            cur.Dispose()
        Next
        col.Dispose()
        res.Dispose()
        Return resultPorts
    End Function

    ''' <summary>
    ''' Runs on the worker thread started by Form1_Load. It works from a temporary copy of the
    ''' config file and talks to the form through Invoke. The launched process, the port choice and
    ''' the window-scan results are kept in fields shared by OseCommLauncherThread,
    ''' GetOseComm32Status and EnumWindowCallBack.
    ''' </summary>
    Private Class LaunchCommThread
        Private ReadOnly exePath, exeArg As String
        Private ReadOnly baseForm As Form1
        Private commProc As Process
        ''' <summary>
        ''' selectedPort is the port named in the config file at start and never changes, while
        ''' currentPort follows whichever port was actually found active.
        ''' </summary>
        Private selectedPort As String
        Private activePorts As ArrayList, currentPort As String
        Private registeredPorts As ArrayList
        ''' <summary>
        ''' hWndTop, hWndChild and commStatus are written by EnumWindowCallBack; GetOseComm32Status
        ''' resets them before each scan.
        ''' </summary>
        Private hWndTop As IntPtr
        Private hWndChild As IntPtr
        Private commStatus As String
        ''' <summary>
        ''' Becomes True once the target has shown Polling or Connected while RunAtStart is off. As
        ''' a field it survives restarts of the target, so idle detection stays armed afterwards.
        ''' </summary>
        Private bAfterConnectedOnce As Boolean
        Public Sub New(Path As String, Arg As String, Form As Form1)
            exePath = Path
            exeArg = Arg
            baseForm = Form
        End Sub

        Public Event TerminateEvent()
        Public Sub OseCommLauncherThread()
            Dim bPortActive As Boolean
            Dim filename As String
            Dim shortname As String
            ' Without a file argument, the default config in the settings folder is used and its
            ' copy is named "Untitled.CFG".
            If exeArg = "" Then
                filename = GetOseComm32_SettingsFolder() + OSECOMST_CFG
                shortname = "Untitled.CFG"
            Else
                filename = exeArg
                shortname = IO.Path.GetFileName(filename)
            End If
            ' A fresh random subfolder under the temp path keeps port and RunAtStart edits away
            ' from the user's original file. The target is started with this copy.
            Dim tempFolder As String = IO.Path.GetTempPath() + IO.Path.GetRandomFileName() + "\"
            IO.Directory.CreateDirectory(tempFolder)
            IO.File.Copy(filename, tempFolder + shortname, True)

            ' For example, "COM=5" under [RS232] gives "COM5". When there is no such line the
            ' result is the empty string, which matches no registered port.
            selectedPort = GetPortNameFromConfigFile(tempFolder + shortname)
            baseForm.EventLog1.WriteEntry("OseComm32 is launched with [" + exeArg + "], " + selectedPort)

            ' Each pass launches the target once. A restart jumps to outer_while to begin another
            ' pass, and a normal exit of the target leaves through Exit While.
            While True  'Loop for BT switch case
                registeredPorts = SearchRegisteredBluetoothPorts()
                ' A port missing from the registry list turns off both the Bluetooth reset below
                ' and all monitoring after launch, but the target is still started.
                bPortActive = registeredPorts.Contains(selectedPort)
                currentPort = selectedPort
                ' And evaluates both operands, so the config file is read even when the port is
                ' not registered.
                If bPortActive And GetValueFromConfigFile(tempFolder + shortname, "RunAtStart") Then
                    'RunAtStart is 1 && portName is active
                    If IO.File.Exists(GetOseComm32_Launcher_SettingsFolder() + AUTO_RESET_BLUETOOTH_INI) Then
                        'auto_reset_bluetooth.ini exists
                        baseForm.Invoke(New ShowCheckingMessageDelegate(AddressOf baseForm.ShowCheckingMessage), selectedPort)
                        RequestRestartBluetooth()
                        ' The fixed 3 s pause gives the reset time to take effect before the first
                        ' scan.
                        Threading.Thread.Sleep(3000)

                        ' Tracing the retries: the scans with retry 0 and 1 each fail and request
                        ' another reset, and the scan with retry 2 gives up. That makes at most
                        ' three scans and three reset requests in total.
                        Dim retry As Integer = 0
                        Dim bSuccessPortChange As Boolean = False
                        While True
                            activePorts = SearchActiveBluetoothPorts()
                            If activePorts.Contains(selectedPort) Then
                                'Found a target port => success
                                currentPort = selectedPort
                                ' The selected port was found active, so it is written back into
                                ' the temp config unchanged.
                                ModifyConfigFileToCurrentPort(tempFolder + shortname, currentPort)
                                bSuccessPortChange = True
                                Exit While
                            ElseIf activePorts.Count > 0 Then
                                'Found another port => success
                                currentPort = CStr(activePorts(0))
                                ' Falls back to the first active Bluetooth port in WMI order and
                                ' writes it into the temp config, so the target opens a port that
                                ' exists even though it differs from the file's.
                                ModifyConfigFileToCurrentPort(tempFolder + shortname, currentPort)
                                bSuccessPortChange = True
                                baseForm.EventLog1.WriteEntry("OseComm32: Bluetooth port is changed to " + currentPort, EventLogEntryType.Warning)
                                baseForm.Invoke(New ShowCheckingMessageDelegate(AddressOf baseForm.ShowCheckingMessage), currentPort)
                                Threading.Thread.Sleep(1000)
                                Exit While
                            ElseIf retry >= 2 Then
                                'Retried two times => failure
                                'Intentionally modify port name to selected port for the case that the port is add latest
                                ModifyConfigFileToCurrentPort(tempFolder + shortname, selectedPort)
                                Exit While
                            Else
                                'No active port => retry
                                baseForm.Invoke(New ShowCheckingMessageDelegate(AddressOf baseForm.ShowCheckingMessage), selectedPort)
                                retry += 1
                                RequestRestartBluetooth()
                                Threading.Thread.Sleep(3000)
                            End If
                        End While
                        If Not bSuccessPortChange Then
                            baseForm.EventLog1.WriteEntry("OseComm32: " + selectedPort + " is not active!", EventLogEntryType.Warning)
                        End If
                    Else
                        'auto_reset_bluetooth.ini does not exist => launch OseComm32 with current port
                        currentPort = selectedPort
                    End If
                End If
                ' Hides the form on every pass, including passes where no progress message was
                ' shown.
                baseForm.Invoke(New HideCheckingMessageDelegate(AddressOf baseForm.HideCheckingMessage))

                baseForm.EventLog1.WriteEntry("OseComm32_org is started")
                ' The temp config path is wrapped in quotes so that a path containing spaces
                ' reaches the target as one argument.
                commProc = Diagnostics.Process.Start(exePath, """" + tempFolder + shortname + """")
                ' WaitForExit(3000) returns False on timeout, so the body runs every three seconds
                ' while the target is alive, and the loop ends as soon as the target exits.
                While Not commProc.WaitForExit(3000)    'Monitor every 3 sec.
                    'Terminate old OseComm32_org when multiple instances exist
                    Dim procs As Process() = ProcessClass.GetOseComm_orgProcesses
                    ' When more than one instance exists, every instance except the one started
                    ' here is terminated, which leaves only commProc.
                    If procs IsNot Nothing And procs.Length > 1 Then
                        'Multiple instances exist => terminate other instances
                        For Each p As Process In procs
                            If p.Id <> commProc.Id Then
                                ProcessClass.TerminateOseComm_org(p)
                            End If
                        Next
                    End If

                    If bPortActive Then
                        'processing only when port is active
                        Dim bRestart As Boolean = False
                        ' RunAtStart is re-read every cycle, so a change to the temp config takes
                        ' effect on the next poll.
                        Dim bRunAtStart As Boolean = GetValueFromConfigFile(tempFolder + shortname, "RunAtStart")
                        GetOseComm32Status()

                        'check if current port is inactive under polling or connected
                        If bRunAtStart Or bAfterConnectedOnce Then
                            ' The status is compared with both the Japanese and the English
                            ' labels. Once RunAtStart is on, or after one connection, Idle or
                            ' Waiting triggers a restart, but only when the auto-restart file
                            ' exists.
                            If commStatus = "アイドル" Or commStatus = "Idle" Or commStatus = "待機" Or commStatus = "Waiting" Then
                                If IO.File.Exists(GetOseComm32_Launcher_SettingsFolder() + AUTO_RESTART_INI) Then
                                    baseForm.EventLog1.WriteEntry("Status of OseComm32_org=" + commStatus, EventLogEntryType.Warning)
                                    bRestart = True
                                End If
                            End If
                        Else
                            ' Seeing Polling or Connected while RunAtStart is off arms
                            ' bAfterConnectedOnce, which makes both checks apply from the next
                            ' poll onward.
                            If commStatus = "ポーリング" Or commStatus = "Polling" Or commStatus = "接続" Or commStatus = "Connected" Then
                                bAfterConnectedOnce = True
                            End If
                        End If

                        'check if current port is inactive under bRunAtStart(=1) or status is not idle although status is polling or connected(=bAfterConnectedOnce)
                        If bRunAtStart Or bAfterConnectedOnce Then
                            ' Independently of the status, a restart is also requested when the
                            ' current port has vanished from the active WMI list and the
                            ' auto-restart file exists.
                            activePorts = SearchActiveBluetoothPorts()
                            If Not activePorts.Contains(currentPort) Then
                                If IO.File.Exists(GetOseComm32_Launcher_SettingsFolder() + AUTO_RESTART_INI) Then
                                    baseForm.EventLog1.WriteEntry("OseComm32: " + currentPort + " is not active", EventLogEntryType.Warning)
                                    bRestart = True
                                End If
                            End If
                        End If
                        If bRestart Then
                            ' Before the target is killed, RunAtStart is forced to 1 and
                            ' RunMinimized is set to match the target window's current state. The
                            ' next pass therefore takes the reset-and-port-check branch, and the
                            ' relaunched window keeps its minimized or normal state.
                            ModifyConfigFileToRunAtStart(tempFolder + shortname, commProc.MainWindowHandle)
                            baseForm.EventLog1.WriteEntry("OseComm32: -> Terminate and restart OseComm32_org")
                            ' Both outcomes start another pass; commProc is disposed only when
                            ' termination is reported successful.
                            If Not ProcessClass.TerminateOseComm_org(commProc) Then
                                GoTo outer_while    'roop for BT switch case
                            Else
                                commProc.Dispose()
                                commProc = Nothing
                                GoTo outer_while    'roop for BT switch case
                            End If
                        End If
                    End If
                End While
                ' Reached only when the target exits by itself, which ends the launcher.
                Exit While  'roop for BT switch case
outer_while:
            End While

            ' The temp file and folder are removed after the target has exited. Directory.Delete
            ' throws if anything else remains in the folder.
            baseForm.EventLog1.WriteEntry("OseComm32_org is terminated")
            IO.File.Delete(tempFolder + shortname)
            IO.Directory.Delete(tempFolder)

            ' Raises TerminateEvent on the UI thread, where the handler sets _closed and closes
            ' the form.
            baseForm.Invoke(New delegateTerminateEvent(AddressOf TerminateEventInUiThread))
        End Sub

        ''' <summary>
        ''' Looks for the target's main window, that window's "#32770" dialog child, and the
        ''' dialog's Static text. It tries up to ten times, 300 ms apart (about 3 s), and stops as
        ''' soon as a status string is found. If all tries fail, commStatus stays empty and none of
        ''' the status comparisons match.
        ''' </summary>
        Private Sub GetOseComm32Status()
            commStatus = ""
            For retry As Integer = 0 To 9
                ' Refresh discards cached process information before each scan.
                commProc.Refresh()
                hWndTop = IntPtr.Zero
                hWndChild = IntPtr.Zero
                ' The lParam values 0, 1 and 2 tell EnumWindowCallBack which level it is handling.
                ' Because the callback always returns True, each enumeration visits every window,
                ' and the last match at each level wins.
                If EnumWindows(AddressOf EnumWindowCallBack, IntPtr.Zero) Then 'Call of hWndTop
                    If hWndTop <> IntPtr.Zero AndAlso EnumChildWindows(hWndTop, AddressOf EnumWindowCallBack, New IntPtr(1)) Then   'Call of hWndChild
                        If hWndChild <> IntPtr.Zero AndAlso EnumChildWindows(hWndChild, AddressOf EnumWindowCallBack, New IntPtr(2)) Then    'Call of commStatus
                            If commStatus <> "" Then Exit For
                        End If
                    End If
                End If

                Threading.Thread.Sleep(300)
            Next
            If commStatus = "" Then
                Me.baseForm.EventLog1.WriteEntry("ERROR: Failed to get status of OseComm32_org", EventLogEntryType.Warning)
            End If
        End Sub

        '-------------------------------------------------------------------------------
        'Get OseComm.exe status from bluetooth connection
        'Cited from a article of msdn magazine in VB.net
        '-------------------------------------------------------------------------------
        Private Function EnumWindowCallBack(ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean
            If lparam = IntPtr.Zero Then
                'For hWndTop
                Dim hWndParent As IntPtr = GetWindowLong(hWnd, GWL.GWL_HWNDPARENT)
                ' For a top-level window, GWL_HWNDPARENT yields its owner, so a zero keeps only
                ' unowned windows. Among those, a window of commProc whose title starts with
                ' "OseComm32 -" becomes hWndTop.
                If hWndParent = IntPtr.Zero Then
                    Dim pid As Integer
                    Call GetWindowThreadProcessId(hWnd, pid)

                    If pid = commProc.Id AndAlso GetWindowTextLength(hWnd) > 0 Then
                        Dim windowText As New StringBuilder(256)
                        GetWindowText(hWnd, windowText, windowText.Capacity)
                        If windowText.ToString.StartsWith("OseComm32 -") Then
                            hWndTop = hWnd
                        End If
                    End If
                End If
            ElseIf lparam = New IntPtr(1) Then
                Dim className As New StringBuilder(256)
                GetClassName(hWnd, className, className.Capacity)
                ' "#32770" is the Windows dialog class name; the last dialog child found is the
                ' one used for the status read.
                If className.ToString = "#32770" Then
                    hWndChild = hWnd
                End If
            ElseIf lparam = New IntPtr(2) Then
                ' The choiceText buffer first receives the class name and is then overwritten with
                ' the control's text. The last non-empty Static control enumerated ends up in
                ' commStatus, and text beyond 255 characters is cut off by the 256-character
                ' buffer.
                If GetWindowTextLength(hWnd) > 0 Then
                    Dim choiceText As New StringBuilder(256)
                    GetClassName(hWnd, choiceText, choiceText.Capacity)
                    If choiceText.ToString = "Static" Then
                        GetWindowText(hWnd, choiceText, choiceText.Capacity)
                        commStatus = choiceText.ToString()
                    End If
                End If
            End If
            'Return Value
            ' You must return true to indicate that processing should continue. 
            ' Any False value will cause the enumeration to stop.
            Return True
        End Function

        Private Delegate Sub delegateTerminateEvent()
        ''' <summary>
        ''' Invoked on the UI thread, so handlers of TerminateEvent can touch the form directly.
        ''' </summary>
        Private Sub TerminateEventInUiThread()
            RaiseEvent TerminateEvent()
        End Sub

        ''' <summary>
        ''' Signals the reset event owned by another process. Any failure, such as a missing event
        ''' or denied access, is swallowed, and callers simply go on with their fixed sleep.
        ''' </summary>
        Private Sub RequestRestartBluetooth()
            Try
                'Open the existing trigger event that is led by OseComm32_BTHService
                Dim trg = Threading.EventWaitHandle.OpenExisting(TRIGGER_RESET, Security.AccessControl.EventWaitHandleRights.Modify)
                'Set the trigger event to require BTHService to reset Bluetooth I/F
                trg.Set()
                trg.Close()
            Catch ex As Exception
                'This leads failure, when the existing trigger event is not found.
                Return  '(nothing to do)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the first "COM=" value inside [RS232] with "COM" prefixed, and stops at the next
        ''' line starting with "[". The header must match "[RS232]" exactly. If the section is
        ''' missing, the first loop leaves i at config.Length, the second loop starts past the end,
        ''' and "" is returned.
        ''' </summary>
        Private Function GetPortNameFromConfigFile(filename As String) As String
            Dim name As String = ""
            If IO.File.Exists(filename) Then
                Const RS232_section = "[RS232]"
                Dim config() As String = IO.File.ReadAllLines(filename)
                If config.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To config.Length - 1
                        If config(i) = RS232_section Then
                            Exit For
                        End If
                    Next
                    For i = i + 1 To config.Length - 1
                        If config(i).StartsWith("[") Then
                            Exit For
                        End If
                        If config(i).StartsWith("COM=") Then
                            name = config(i).Substring(4)
                            name = "COM" + name
                            Exit For
                        End If
                    Next
                End If
            End If
            Return name
        End Function

        ''' <summary>
        ''' Rewrites only the first "COM=" line in [RS232] and drops the port's "COM" prefix; for
        ''' example, "COM12" becomes "COM=12". The file is written only when such a line exists, and
        ''' currentPort must be at least three characters long, as the names from both searches are.
        ''' </summary>
        Private Sub ModifyConfigFileToCurrentPort(filename As String, currentPort As String)
            If IO.File.Exists(filename) Then
                Const RS232_section = "[RS232]"
                Dim config() As String = IO.File.ReadAllLines(filename)
                If config.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To config.Length - 1
                        If config(i) = RS232_section Then
                            Exit For
                        End If
                    Next
                    For i = i + 1 To config.Length - 1
                        If config(i).StartsWith("[") Then
                            Exit For
                        End If
                        If config(i).StartsWith("COM=") Then
                            config(i) = "COM=" + currentPort.Substring(3)
                            IO.File.WriteAllLines(filename, config)
                            Exit For
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sets RunAtStart to 1 when it was "0", and makes RunMinimized mirror the window:
        ''' minimized or hidden writes "1", visible and not minimized writes "0". Any other values
        ''' are left alone, and the file is rewritten only when a line actually changed.
        ''' </summary>
        Private Sub ModifyConfigFileToRunAtStart(filename As String, hWnd As IntPtr)
            Dim bModified As Boolean = False
            If IO.File.Exists(filename) Then
                Const OSECOMM_section = "[OSECOMM]"
                Dim config() As String = IO.File.ReadAllLines(filename)
                If config.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To config.Length - 1
                        If config(i) = OSECOMM_section Then
                            Exit For
                        End If
                    Next
                    For i = i + 1 To config.Length - 1
                        If config(i).StartsWith("[") Then
                            Exit For
                        End If
                        If config(i).StartsWith("RunAtStart=") Then
                            ' 11 is the length of "RunAtStart=", and 13 below is the length of
                            ' "RunMinimized=".
                            If config(i).Substring(11) = "0" Then
                                config(i) = "RunAtStart=1"
                                bModified = True
                            End If
                        ElseIf config(i).StartsWith("RunMinimized=") Then
                            Dim sMinimized As String = config(i).Substring(13)
                            If sMinimized = "0" And (Form1.IsIconic(hWnd) Or Not Form1.IsWindowVisible(hWnd)) Then
                                config(i) = "RunMinimized=1"
                                bModified = True
                            ElseIf sMinimized = "1" And Not (Form1.IsIconic(hWnd) Or Not Form1.IsWindowVisible(hWnd)) Then
                                config(i) = "RunMinimized=0"
                                bModified = True
                            End If
                        End If
                    Next
                    If bModified Then
                        IO.File.WriteAllLines(filename, config)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns True only for a line in [OSECOMM] that starts with key and whose text after key
        ''' plus one character is exactly "1", as in "RunAtStart=1". A missing file, section or key,
        ''' or a value such as "RunAtStart=0", yields False.
        ''' </summary>
        Private Function GetValueFromConfigFile(filename As String, key As String) As Boolean
            Dim bValue As Boolean = False
            If IO.File.Exists(filename) Then
                Const OSECOMM_section = "[OSECOMM]"
                Dim config() As String = IO.File.ReadAllLines(filename)
                If config.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To config.Length - 1
                        If config(i) = OSECOMM_section Then
                            Exit For
                        End If
                    Next
                    For i = i + 1 To config.Length - 1
                        If config(i).StartsWith("[") Then
                            Exit For
                        End If
                        If config(i).StartsWith(key) Then
                            If config(i).Substring(key.Length + 1) = "1" Then
                                bValue = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            Return bValue
        End Function
    End Class
End Class
