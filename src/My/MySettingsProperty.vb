Namespace My

    ''' <summary>
    ''' My.Settings hands out the single settings instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Because the module hides its name, callers reach this property as My.Settings rather
        ''' than MySettingsProperty.Settings.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.VelmeNex.ZennoRia.MySettings
            Get
                ' There is no setter, so callers can change setting values but cannot replace the
                ' object itself.
                Return Global.VelmeNex.ZennoRia.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
