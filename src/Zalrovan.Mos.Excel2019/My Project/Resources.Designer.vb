Namespace My.Resources

  ''' <summary>
  ''' 埋め込みリソース (My Project\Resources.resx) の文字列
  ''' </summary>
  Friend Module Resources

    Private _resourceManager As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        If _resourceManager Is Nothing Then
          _resourceManager = New Global.System.Resources.ResourceManager("Zalrovan.Mos.Excel2019.Resources", GetType(Resources).Assembly)
        End If
        Return _resourceManager
      End Get
    End Property

    ''' <summary>二重起動のメッセージ</summary>
    Friend ReadOnly Property MessageDoubleBoot() As String
      Get
        Return ResourceManager.GetString("MessageDoubleBoot")
      End Get
    End Property

    ''' <summary>コースで扱うファイルの拡張子 (カンマ区切り)</summary>
    Friend ReadOnly Property CourseApplicationExtension() As String
      Get
        Return ResourceManager.GetString("CourseApplicationExtension")
      End Get
    End Property

    ''' <summary>Office アプリケーションが無いときのメッセージ</summary>
    Friend ReadOnly Property MessageIsNotInstalledOfficeApplication() As String
      Get
        Return ResourceManager.GetString("MessageIsNotInstalledOfficeApplication")
      End Get
    End Property

  End Module

End Namespace
