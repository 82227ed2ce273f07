Namespace My.Resources

    ''' <summary>
    ''' The project's resources from My/Resources.resx, built as the manifest resource
    ''' "OGLmain.Resources".
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("OGLmain.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' A new copy of the bitmap on every call, so a caller may draw on it.
        ''' </summary>
        Friend ReadOnly Property Text() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Text"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
