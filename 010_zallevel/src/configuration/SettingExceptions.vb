Namespace configuration
  ''' <summary>
  ''' An exception which indicates that a setting has been found which isn't expected in the form that it is presented
  ''' </summary>
  Friend Class SettingFormatException
    Inherits Exception

    Public Property InFile As abstract_settings_file
    Public Property SettingName As String
    Public Property Value As String

    Public Overrides ReadOnly Property Message As String
      Get
        Return $"Unexpected value ({Value}) for {SettingName} in {InFile}"
      End Get
    End Property

    ''' <summary>
    ''' Construct the exception
    ''' </summary>
    ''' <param name="inFile">encapsulating file</param>
    ''' <param name="settingName">name which is wrong</param>
    ''' <param name="value">unexpected parameter</param>
    Sub New(inFile As abstract_settings_file, settingName As String, value As String)
      If inFile Is Nothing Then Throw New ArgumentNullException("inFile")
      If String.IsNullOrEmpty(settingName) Then
        Throw New ArgumentNullException("settingName")
      End If
      If value Is Nothing Then Throw New ArgumentNullException("value")
      _inFile = inFile
      Me.SettingName = settingName
      Me.Value = value
    End Sub

  End Class

  ''' <summary>
  ''' An exception which indicates that a required setting is missing
  ''' </summary>
  Friend Class SettingMissingException
    Inherits Exception

    Public Property InFile As abstract_settings_file
    Public Property SettingName As String

    Public Overrides ReadOnly Property Message As String
      Get
        Return $"Setting ({SettingName}) missing from {InFile}"
      End Get
    End Property

    Sub New(inFile As abstract_settings_file, settingName As String)
      If inFile Is Nothing Then Throw New ArgumentNullException("inFile")
      If String.IsNullOrEmpty(settingName) Then
        Throw New ArgumentNullException("settingName")
      End If

      _inFile = inFile
      Me.SettingName = settingName
    End Sub

  End Class

  ''' <summary>
  ''' An exception which indicates that a required setting is outside of the expected range of values
  ''' </summary>
  Friend Class SettingOutOfRangeException
    Inherits Exception

    Public Property InFile As abstract_settings_file
    Public Property SettingName As String
    Public Property Value As String
    Public Property ValidRange As String

    Public Overrides ReadOnly Property Message As String
      Get
        Dim msg As String = $"Unexpected value ({_value}) for {SettingName} in {InFile}"
        If Not String.IsNullOrEmpty(ValidRange) Then msg &= $". Valid values are {ValidRange}"
        Return msg
      End Get
    End Property

    Sub New(inFile As abstract_settings_file, settingName As String, value As String, validRange As String)
      If inFile Is Nothing Then Throw New ArgumentNullException("inFile")
      If String.IsNullOrEmpty(settingName) Then
        Throw New ArgumentNullException("settingName")
      End If
      If value Is Nothing Then Throw New ArgumentNullException("value")
      _inFile = inFile
      Me.SettingName = settingName
      Me.Value = value
      Me.ValidRange = validRange
    End Sub

  End Class

End Namespace
