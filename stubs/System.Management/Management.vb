' Stand-in for WMI's System.Management (Windows only; Mono's throws NotImplementedException).
' It answers Win32_PnPEntity from the registry's Plug and Play tree,
' HKLM\SYSTEM\CurrentControlSet\Enum\<enumerator>\<device>\<instance>, as Windows keeps it:
' a device is present while its instance key is there.
Imports Microsoft.Win32

Namespace System.Management

    Public Class ManagementClass
        Inherits ComponentModel.Component
        Private Const ENUM_KEY As String = "SYSTEM\CurrentControlSet\Enum"
        Private ReadOnly className As String

        Public Sub New(path As String)
            className = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            If className <> "Win32_PnPEntity" Then
                ' Any class name but Win32_PnPEntity throws NotSupportedException in this stub,
                ' whereas the real ManagementClass queries whichever WMI class its path names.
                Throw New NotSupportedException(className)
            End If
            Dim result As New List(Of ManagementObject)
            Using enumKey As RegistryKey = Registry.LocalMachine.OpenSubKey(ENUM_KEY)
                If enumKey IsNot Nothing Then
                    For Each enumerator As String In enumKey.GetSubKeyNames()
                        Using enumeratorKey As RegistryKey = enumKey.OpenSubKey(enumerator)
                            For Each device As String In enumeratorKey.GetSubKeyNames()
                                Using deviceKey As RegistryKey = enumeratorKey.OpenSubKey(device)
                                    For Each instance As String In deviceKey.GetSubKeyNames()
                                        Using instanceKey As RegistryKey = deviceKey.OpenSubKey(instance)
                                            result.Add(New ManagementObject(
                                                (enumerator & "\" & device & "\" & instance).ToUpperInvariant(), instanceKey))
                                        End Using
                                    Next
                                End Using
                            Next
                        End Using
                    Next
                End If
            End Using
            Return New ManagementObjectCollection(result)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly items As List(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            items = objects
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

        ' The registry keys are closed once read, so there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Inherits ComponentModel.Component
        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(deviceID As String, instanceKey As RegistryKey)
            properties("DeviceID") = deviceID
            properties("ClassGuid") = instanceKey.GetValue("ClassGUID")
            properties("HardwareID") = instanceKey.GetValue("HardwareID")
            properties("Name") = instanceKey.GetValue("FriendlyName")
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                ' An unknown property name throws KeyNotFoundException from the dictionary here,
                ' while the real indexer throws ManagementException; only DeviceID, ClassGuid,
                ' HardwareID and Name exist in this stub.
                Return properties(propertyName)
            End Get
        End Property
    End Class

End Namespace
