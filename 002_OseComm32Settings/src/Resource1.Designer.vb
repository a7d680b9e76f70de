'------------------------------------------------------------------------------
' Strongly typed access to Resource1.resx.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.Runtime.CompilerServices.CompilerGenerated()>
    Friend Class Resource1

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("OseComm32_Settings.Resource1", GetType(Resource1).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_NEED_TO_INSTALL_OSECOMM() As String
            Get
                Return ResourceManager.GetString("MSG_NEED_TO_INSTALL_OSECOMM")
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_REINSTALL_OSECOMM() As String
            Get
                Return ResourceManager.GetString("MSG_REINSTALL_OSECOMM")
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_OSECOMM_IS_RUNNING() As String
            Get
                Return ResourceManager.GetString("MSG_OSECOMM_IS_RUNNING")
            End Get
        End Property

        Friend Shared ReadOnly Property TITLE_OSECOMM32_SETTINGS() As String
            Get
                Return ResourceManager.GetString("TITLE_OSECOMM32_SETTINGS")
            End Get
        End Property
    End Class
End Namespace
