''' <summary>
''' Returns the shared default application settings object.
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCode(), Global.Microsoft.VisualBasic.HideModuleName()> _
Friend Module SettingsAccessor
    Friend Function GetSettings() As My.MySettings
        Return My.MySettings.Default
    End Function
End Module
