' Shuts down the "_org" process. It first finds that process's top-level window by enumerating all
' desktop windows through user32, matching the owning process id and a title prefix. It then posts
' WM_CLOSE, waits, and falls back to Kill. The shared fields hWndTop and commProc carry the target
' and the result between GetOseComm_orgWindowHandle and the EnumWindows callback, so each window
' search must finish before another starts. A failed shutdown is recorded as a warning in the
' event log.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Public Class ProcessClass

    Public Const WM_CLOSE As Integer = &H10

    Private Declare Auto Function EnumWindows Lib "user32.dll" _
            (ByVal lpEnumFunc As EnumWindowsDelegate, _
            ByVal lParam As IntPtr) As Boolean

    ''' <summary>
    ''' With GWL_HWNDPARENT this returns the owner window; zero means an unowned top-level window.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As IntPtr
    End Function

    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" _
            (ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

    Private Declare Auto Function GetWindowTextLength Lib "user32.dll" _
            (ByVal hWnd As IntPtr) As Integer

    Private Declare Auto Function GetWindowText Lib "user32.dll" _
            (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, _
            ByVal nMaxCount As Integer) As Integer

    Public Declare Auto Function PostMessage Lib "user32.dll" _
            (ByVal hWnd As IntPtr, ByVal Msg As UInt32, _
            ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Declare Auto Function SendMessage Lib "user32.dll" (
        ByVal hWnd As IntPtr,
        ByVal Msg As UInt32,
        ByVal wParam As IntPtr,
        ByVal lParam As IntPtr
    ) As Boolean

    ''' <summary>
    ''' Returning True from the callback tells EnumWindows to continue with the next window.
    ''' </summary>
    Private Delegate Function EnumWindowsDelegate( _
        ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean

    ''' <summary>
    ''' hWndTop is written by the callback as its result, and commProc is read by the callback to
    ''' get the target process id.
    ''' </summary>
    Private Shared hWndTop As IntPtr
    Private Shared commProc As Process

    Private Enum GWL As Integer
        GWL_WNDPROC = (-4)
        GWL_HINSTANCE = (-6)
        GWL_HWNDPARENT = (-8)
        GWL_STYLE = (-16)
        GWL_EXSTYLE = (-20)
        GWL_USERDATA = (-21)
        GWL_ID = (-12)
    End Enum


    ''' <summary>
    ''' Returns True only if the process exits within 5 s of WM_CLOSE or within 5 s of Kill. An
    ''' exception from Kill is swallowed, which leaves the result False.
    ''' </summary>
    Public Shared Function TerminateOseComm_org(ByVal proc As Process) As Boolean
        Using ele As EventLog = New EventLog("OseComm32", ".", "OseComm32_Launcher")
            Dim ret As Boolean = False

            If proc Is Nothing Then
                proc = GetOseComm_orgProc()
            End If

            If Not proc Is Nothing Then
                Dim hWnd As IntPtr = GetOseComm_orgWindowHandle(proc)

                ' Without a matching window neither a close nor a kill is attempted, so the result
                ' stays False.
                If Not hWnd = IntPtr.Zero Then
                    PostMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
                    If proc.WaitForExit(5000) Then
                        ret = True
                    Else
                        Try
                            proc.Kill()
                            If proc.WaitForExit(5000) Then
                                ret = True
                            End If
                        Catch ex As Exception

                        End Try

                    End If

                End If
            End If

            If ret = False Then
                ele.WriteEntry("TerminateOseComm_org: ERROR: Failed to terminate OseComm32_org, or OseComm32_org process is not found.", EventLogEntryType.Warning)
            End If

            Return ret
        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when there are no matching processes or when there are several, so that a
    ''' single target is never picked arbitrarily.
    ''' </summary>
    Public Shared Function GetOseComm_orgProc() As Process
        Dim retProc As Process = Nothing
        Dim procs As Process() = Process.GetProcessesByName("OseComm32_org")

        If procs.Count() = 1 Then
            retProc = procs(0)
        End If

        Return retProc
    End Function

    Public Shared Function GetOseComm_orgProcesses() As Process()
        Return Process.GetProcessesByName("OseComm32_org")
    End Function


    ''' <summary>
    ''' Polls up to 10 times with 300 ms pauses, about 3 s in all, for a window that may not exist
    ''' yet. The counter i runs 0..9 and the loop exits once it reaches 10.
    ''' </summary>
    Public Shared Function GetOseComm_orgWindowHandle(ByVal proc As Process) As IntPtr
        Dim retHandle As IntPtr = IntPtr.Zero
        If proc Is Nothing Then
            proc = GetOseComm_orgProc()
        End If
        commProc = proc
        If Not commProc Is Nothing Then
            Dim i As Integer = 0
            Do While True
                commProc.Refresh()
                ' Cleared before each pass so that a handle found in an earlier pass is not
                ' reported again.
                hWndTop = IntPtr.Zero
                ' The callback always returns True, so EnumWindows completes the enumeration and
                ' reports True unless the call itself fails.
                If EnumWindows(AddressOf EnumWindowCallBack, IntPtr.Zero) Then
                    If Not hWndTop = IntPtr.Zero Then
                        retHandle = hWndTop
                        Exit Do
                    End If
                End If
                Threading.Thread.Sleep(300)
                i += 1
                If i > 9 Then Exit Do
            Loop
        End If
        Return retHandle
    End Function

    ''' <summary>
    ''' Keeps scanning after a match, so if several windows qualify, the last one enumerated is
    ''' kept.
    ''' </summary>
    Private Shared Function EnumWindowCallBack(ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean
        If GetWindowLong(hWnd, GWL.GWL_HWNDPARENT) = IntPtr.Zero Then
            Dim pid As Integer
            GetWindowThreadProcessId(hWnd, pid)
            If pid = commProc.Id Then
                If GetWindowTextLength(hWnd) > 0 Then
                    Dim sb As System.Text.StringBuilder =
                        New StringBuilder(256)
                    ' Titles longer than 255 characters are cut off, which does not affect the
                    ' prefix test.
                    GetWindowText(hWnd, sb, sb.Capacity)

                    If sb.ToString.StartsWith("OseComm32 -") Then
                        hWndTop = hWnd
                    End If

                End If
            End If
        End If

        Return True
    End Function

End Class
