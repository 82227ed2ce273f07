Namespace My

    ''' <summary>
    ''' My.Settings: the shared MySettings instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Each call returns MySettings.Default rather than a new object, so changes made through
        ''' My.Settings are seen by every later reader.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.OGLmain.My.MySettings
            Get
                Return Global.OGLmain.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
