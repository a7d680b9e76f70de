' Stand-in for OseComm32, the serial communication tool that the launcher starts as
' OseComm32_org.exe. It talks to no port: it shows the settings file's name in its title and a
' status ("Polling" or "Idle") that its button switches, in the window layout that the launcher
' reads through user32: a dialog of class "#32770" holding a label of class "Static".
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ToolForm
    Inherits Form

    Private ReadOnly dialog As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly statusLabel As New Label With {.Location = New Point(20, 20), .AutoSize = True}
    Private WithEvents PollButton As New Button With {.Location = New Point(20, 50), .Size = New Size(140, 25), .Text = "Start / stop polling"}

    Public Shared Sub Main(args As String())
        Application.Run(New ToolForm(args(0)))
    End Sub

    Public Sub New(settingsFile As String)
        Text = "OseComm32 - " & settingsFile.Split("\"c, "/"c).Last()
        ClientSize = New Size(300, 100)
        statusLabel.Text = If(IsRunAtStart(settingsFile), "Polling", "Idle")
        dialog.Controls.Add(statusLabel)
        dialog.Controls.Add(PollButton)
        Controls.Add(dialog)
    End Sub

    ''' <summary>
    ''' True when the [OSECOMM] section sets RunAtStart=1.
    ''' </summary>
    Private Shared Function IsRunAtStart(settingsFile As String) As Boolean
        Dim section As String = ""
        For Each line As String In File.ReadAllLines(settingsFile)
            If line.StartsWith("[") Then
                section = line
            ElseIf section = "[OSECOMM]" AndAlso line.Trim() = "RunAtStart=1" Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub PollButton_Click(sender As Object, e As EventArgs) Handles PollButton.Click
        statusLabel.Text = If(statusLabel.Text = "Polling", "Idle", "Polling")
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            SetX11Class(dialog, "#32770")
            SetX11Class(statusLabel, "Static")
        End If
    End Sub

    ' Under Mono each control is an X window; its text (WM_NAME) sits on the parent of Handle,
    ' so the class goes there too.
    Private Structure XClassHint
        Public resName As IntPtr
        Public resClass As IntPtr
    End Structure

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(display As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XQueryTree(display As IntPtr, window As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XFree(data As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSetClassHint(display As IntPtr, window As IntPtr, ByRef hint As XClassHint) As Integer
    End Function

    Private Shared Sub SetX11Class(control As Control, className As String)
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim root, parent, children As IntPtr
        Dim count As Integer
        XQueryTree(display, control.Handle, root, parent, children, count)
        If children <> IntPtr.Zero Then XFree(children)
        Dim hint As New XClassHint With {.resName = Marshal.StringToHGlobalAnsi(className), .resClass = Marshal.StringToHGlobalAnsi(className)}
        XSetClassHint(display, parent, hint)
        XCloseDisplay(display)
        Marshal.FreeHGlobal(hint.resName)
        Marshal.FreeHGlobal(hint.resClass)
    End Sub
End Class
