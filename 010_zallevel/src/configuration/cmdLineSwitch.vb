Imports System.Collections.Specialized
Imports System.IO
Imports System.Windows.Forms

Namespace configuration
  ''' <summary>
  ''' Access to our application's command line switches
  ''' </summary>
  Friend Class cmdLineSwitch

    ''' <summary>
    ''' Enable all development aids
    ''' </summary>
    Public Const SWITCHNAME_DEVAIDS As String = "devaids"

    ''' <summary>
    ''' Why hello there...
    ''' </summary>
    Public Const SWITCHNAME_HELP As String = "help"

    ''' <summary>
    ''' ...Ny
    ''' </summary>
    Public Const SWITCHNAME_HELPBRIEF As String = "?"

    ''' <summary>
    ''' A swich to indicate we've been restarted after an automated update
    ''' </summary>
    Public Const SWITCHNAME_RESTARTEDAFTERUPDATE As String = "restartedafterupdate"

    ''<summary>
    ''This collection holds the switches and their values on the command line.
    ''</summary>
    Private Shared _params As StringDictionary

    ''' <summary>
    ''' Return text which explains what form the command line should take
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ExpectedSyntax() As String
      Return String.Format("{1} -{2}=true|false [URL]{0}{0}Examples:{0}{1} https://www.sample-clinic.example{0}{1} -{2}=true www.sample-clinic.example{0}",
                           vbCrLf,
                           Path.GetFileName(Process.GetCurrentProcess().MainModule.FileName),
                           SWITCHNAME_DEVAIDS)
    End Function

    ''' <summary>
    ''' Static constructor
    ''' </summary>
    Shared Sub New()
      Initialise()
    End Sub

    ''' <summary>
    ''' Initializer
    ''' </summary>
    Private Shared Sub Initialise()

      _params = New StringDictionary()
      Dim args As String() = Environment.GetCommandLineArgs

      '1 + remaining args
      For ix As Integer = 1 To args.Length - 1
        ' look for args which start with - or /
        If args(ix).StartsWith("/") OrElse args(ix).StartsWith("-") Then
          ' have to split and cope with a switch  which looks like this -switchvalue=1
          Dim a As String() = args(ix).Split("="c)
          Dim switch As String = a(0)
          Dim val As String = Nothing
          If a.Length > 1 Then
            val = a(1)
          End If
          Do While switch.StartsWith("-") OrElse switch.StartsWith("/")
            switch = switch.Substring(1)
          Loop
          ' OK - we have a switch (giving us a name) and optionally a value, so store
          If Not String.IsNullOrEmpty(switch) Then _params(switch) = val
        Else
          _params("startat") = args(ix).Trim()
        End If
      Next

    End Sub

    ''' <summary>
    ''' Establish if the syntax should be shown
    ''' </summary>
    Public Shared ReadOnly Property ShowSyntax As Boolean
      Get
        If _params.ContainsKey("?") Then Return True
        If _params.ContainsKey(SWITCHNAME_HELP) Then Return True
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Return nullable (do we know?) to report if we are in development
    ''' </summary>
    Public Shared ReadOnly Property DevAids As Boolean?
      Get
        '1 the switch actually shows up in the param list
        If Not _params.ContainsKey(SWITCHNAME_DEVAIDS) Then Return Nothing
        Dim s As String = _params(SWITCHNAME_DEVAIDS)

        '2 the switch exists but without a parameter, assume that most programs work in "on" so assume true
        If String.IsNullOrEmpty(s) Then Return True

        '3 Anything else, try to parse as a boolean
        Return Boolean.Parse(s)
      End Get
    End Property

    ''' <summary>
    ''' Return nullable (do we know?) to indicate if we've been restarted after an update
    ''' </summary>
    Public Shared ReadOnly Property RestartedAfterUpgrade As Boolean?
      Get
        '1 the switch actually shows up in the param list
        If Not _params.ContainsKey(SWITCHNAME_RESTARTEDAFTERUPDATE) Then Return Nothing
        Dim s As String = _params(SWITCHNAME_RESTARTEDAFTERUPDATE)

        '2 the switch exists but without a parameter, assume that most programs work in "on" so assume true
        If String.IsNullOrEmpty(s) Then Return True

        '3 Anything else, try to parse as a boolean
        Return Boolean.Parse(s)
      End Get
    End Property
    Public Shared ReadOnly Property StartAt As String
      Get
        Return _params("startat")
      End Get
    End Property
  End Class
End Namespace
