Namespace My.Resources
    'Strongly typed access to the project's resources (My Project\Resources.resx).
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JK_OPT2ZENTRADA.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property PIORUN() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PIORUN"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
