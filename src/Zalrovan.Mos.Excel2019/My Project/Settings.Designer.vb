Namespace My

  ''' <summary>
  ''' 利用者ごとの設定 (ユーザースコープ)
  ''' </summary>
  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared _defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        Return _defaultInstance
      End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
    Public Property SettingsButton_Visible() As Boolean
      Get
        Return CType(Me("SettingsButton_Visible"), Boolean)
      End Get
      Set(value As Boolean)
        Me("SettingsButton_Visible") = value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property ResultDatSavePath() As String
      Get
        Return CType(Me("ResultDatSavePath"), String)
      End Get
      Set(value As String)
        Me("ResultDatSavePath") = value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property UserName() As String
      Get
        Return CType(Me("UserName"), String)
      End Get
      Set(value As String)
        Me("UserName") = value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property LastUpdateVersion() As String
      Get
        Return CType(Me("LastUpdateVersion"), String)
      End Get
      Set(value As String)
        Me("LastUpdateVersion") = value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property UseStoreApp() As Boolean
      Get
        Return CType(Me("UseStoreApp"), Boolean)
      End Get
      Set(value As Boolean)
        Me("UseStoreApp") = value
      End Set
    End Property

  End Class

  Friend Module MySettingsProperty

    Friend ReadOnly Property Settings() As Global.Zalrovan.Mos.Excel2019.My.MySettings
      Get
        Return Global.Zalrovan.Mos.Excel2019.My.MySettings.Default
      End Get
    End Property

  End Module

End Namespace
