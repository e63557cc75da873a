Namespace My

  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        Return defaultInstance
      End Get
    End Property

    ' The mapping database beside the program (SQLite reads |DataDirectory| as the program's folder).
    <Global.System.Configuration.ApplicationScopedSettingAttribute(),
     Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),
     Global.System.Configuration.DefaultSettingValueAttribute("data source=|DataDirectory|mappings.db")>
    Public ReadOnly Property mappingsConnectionString() As String
      Get
        Return CType(Me("mappingsConnectionString"), String)
      End Get
    End Property
  End Class

End Namespace
