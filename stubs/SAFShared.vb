' Stand-in for the host program's library Mellaria.SAF.SAFShared: settings kept between runs.
Namespace SAFShared

    Public Class SAFSettings

        Private Const AppName As String = "Mellaria.SAF"
        Private Const SectionName As String = "Settings"

        ''' <summary>A stored setting; an unknown key gives "". The plug-ins pass Nothing as the
        ''' second argument, and the stand-in does not use it.</summary>
        Public Property SettingsValue(Key As String, Reserved As Object) As Object
            Get
                Return GetSetting(AppName, SectionName, Key, "")
            End Get
            Set(newValue As Object)
                SaveSetting(AppName, SectionName, Key, CStr(newValue))
            End Set
        End Property

    End Class

End Namespace
