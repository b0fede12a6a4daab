Namespace My.Resources

    ''' <summary>
    ''' The part's resources: SYSATIX_Layer_Handles is the layer mapping table, one row per layer
    ''' (old name, old handle, new handle, new name, master drawing, year).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RALVOTIA.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SYSATIX_Layer_Handles() As String
            Get
                Return ResourceManager.GetString("SYSATIX_Layer_Handles")
            End Get
        End Property
    End Module
End Namespace
