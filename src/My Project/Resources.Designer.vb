Namespace My.Resources

    'Strongly typed access to My Project\Resources.resx.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ElroBex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' Text of a new map's .his file: {0} is the yard name and {1} the user name.
        ''' </summary>
        Friend ReadOnly Property EmptyHisFile() As String
            Get
                Return ResourceManager.GetString("EmptyHisFile")
            End Get
        End Property

    End Module

End Namespace
