Namespace My.Resources

    ''' <summary>Strongly typed access to the project's resources in My Project\Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("LoadReductionTool.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property transparent177x121() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("transparent177x121"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
