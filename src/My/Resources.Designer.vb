Namespace My.Resources

    '''<summary>
    '''  The strings and sounds of Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EvleNex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property dong() As Byte()
            Get
                Return CType(ResourceManager.GetObject("dong"), Byte())
            End Get
        End Property

        Friend ReadOnly Property LeftMenu_JavaScript() As String
            Get
                Return ResourceManager.GetString("LeftMenu_JavaScript")
            End Get
        End Property

        Friend ReadOnly Property LeftMenu_MenuItem() As String
            Get
                Return ResourceManager.GetString("LeftMenu_MenuItem")
            End Get
        End Property

        Friend ReadOnly Property LeftMenu_XamlCode() As String
            Get
                Return ResourceManager.GetString("LeftMenu_XamlCode")
            End Get
        End Property

        Friend ReadOnly Property Pop_up() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Pop_up"), Byte())
            End Get
        End Property

    End Module

End Namespace
