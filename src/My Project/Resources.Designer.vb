'------------------------------------------------------------------------------
' Strongly typed access to Resources.resx (My.Resources), written as the designer would.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MagDesktopCover.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property MagDesktopCover() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("MagDesktopCover"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
