'------------------------------------------------------------------------------
' Strongly typed access to My Project\Resources.resx.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.Runtime.CompilerServices.CompilerGenerated(),
     Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("OseCom32_Launcher.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property OseCom32Icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OseCom32Icon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property STARTING() As String
            Get
                Return ResourceManager.GetString("STARTING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property STARTING_jaJP() As String
            Get
                Return ResourceManager.GetString("STARTING_jaJP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CONFIRM_RESTART() As String
            Get
                Return ResourceManager.GetString("CONFIRM_RESTART", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CONFIRM_RESTART_jaJP() As String
            Get
                Return ResourceManager.GetString("CONFIRM_RESTART_jaJP", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
