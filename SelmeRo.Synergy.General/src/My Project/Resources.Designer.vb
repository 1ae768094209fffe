Namespace My.Resources

    ''' <summary>The part's embedded resources (My Project/Resources.resx).</summary>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("SelmeRo.Synergy.General.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Version As String
            Get
                Return ResourceManager.GetString("Version")
            End Get
        End Property
    End Module
End Namespace
