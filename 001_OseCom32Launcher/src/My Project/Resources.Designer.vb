'------------------------------------------------------------------------------
' Strongly typed access to My Project\Resources.resx.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.Runtime.CompilerServices.CompilerGenerated(),
     Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("OseCom32_Launcher.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property OseCom32Icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OseCom32Icon"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property STARTING() As String
            Get
                Return ResourceManager.GetString("STARTING")
            End Get
        End Property

        Friend ReadOnly Property STARTING_jaJP() As String
            Get
                Return ResourceManager.GetString("STARTING_jaJP")
            End Get
        End Property

        Friend ReadOnly Property CONFIRM_RESTART() As String
            Get
                Return ResourceManager.GetString("CONFIRM_RESTART")
            End Get
        End Property

        Friend ReadOnly Property CONFIRM_RESTART_jaJP() As String
            Get
                Return ResourceManager.GetString("CONFIRM_RESTART_jaJP")
            End Get
        End Property
    End Module
End Namespace
