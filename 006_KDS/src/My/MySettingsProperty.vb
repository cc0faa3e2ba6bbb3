Namespace My

    ' My.Settings, which MySettings.Designer.vb saves on shutdown.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        ''' <summary>
        ''' Each call returns MySettings.Default, so all code using My.Settings works on that one
        ''' shared settings instance.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.KDS.My.MySettings
            Get
                Return Global.KDS.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
