Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace configuration

    ''' <summary>
    ''' Reads application options from a NameValueCollection that SetAppSettings installs in one
    ''' shared instance; callers reach it through GetInstance.
    ''' </summary>
    Public Class application

        Private _certificateWhiteList As String()

        ''' <summary>
        ''' A value from the command-line switch takes precedence. Otherwise the "devaids" entry is
        ''' read, where a missing or empty entry means False and text other than true or false in
        ''' any letter case makes Boolean.Parse throw FormatException.
        ''' </summary>
        ReadOnly Property DevAids As Boolean
            Get
                If cmdLineSwitch.DevAids.HasValue Then
                    Return cmdLineSwitch.DevAids.Value
                End If
                Dim fl As String = appSettings("devaids")
                If String.IsNullOrEmpty(fl) Then
                    Return False
                End If
                Return Boolean.Parse(fl)
            End Get
        End Property
        ''' <summary>
        ''' Built on first use and cached for the life of this instance. Entries are split on
        ''' semicolons, trimmed, and dropped when empty, so " CN=a ; ;CN=b" gives {"CN=a", "CN=b"}.
        ''' A missing or empty setting uses the built-in list instead.
        ''' </summary>
        ReadOnly Property CertificateWhiteList As String()
            Get
                If _certificateWhiteList Is Nothing Then
                    Dim fl As String = appSettings("CertificateWhiteList")
                    If String.IsNullOrEmpty(fl) Then
                        fl = "CN=*.service-one.example;CN=*.service-two.example;CN=*.portal.example"
                    End If
                    Dim l = New List(Of String)()
                    If fl IsNot Nothing Then
                        For Each x In fl.Split(";"c)
                            x = x.Trim()
                            If x.Length > 0 Then
                                l.Add(x)
                            End If
                        Next
                    End If
                    _certificateWhiteList = l.ToArray()
                End If
                Return _certificateWhiteList
            End Get
        End Property

        ''' <summary>
        ''' Stays False unless the entry holds a Boolean text, and text that does not parse makes
        ''' Boolean.Parse throw.
        ''' </summary>
        ReadOnly Property AllowInsecurePageToAccessAPI As Boolean
            Get
                Dim fl As String = appSettings("AllowInsecurePageToAccessAPI")
                If String.IsNullOrEmpty(fl) Then
                    Return False
                End If
                Return Boolean.Parse(fl)
            End Get
        End Property

        ''' <summary>
        ''' Returns the configured entry, or the built-in start address when the entry is missing or
        ''' empty.
        ''' </summary>
        ReadOnly Property StartAt As String
            Get
                Dim fl As String = appSettings("StartAt")
                Return If(String.IsNullOrEmpty(fl), "https://start.portal.example", fl)
            End Get
        End Property

        Private ReadOnly appSettings As NameValueCollection

        ''' <summary>
        ''' The argument must be a NameValueCollection or Nothing; any other type throws
        ''' InvalidCastException.
        ''' </summary>
        Private Sub New(_appSettings As Object)
            Me.appSettings = DirectCast(_appSettings, NameValueCollection)
        End Sub
        Private Shared _instance As application = Nothing
        ''' <summary>
        ''' Throws until SetAppSettings has been called at least once.
        ''' </summary>
        Public Shared Function GetInstance() As application
            If _instance Is Nothing Then
                Throw New Exception("No instance")
            End If
            Return _instance
        End Function

        ''' <summary>
        ''' Replaces any previous instance, so cached values such as the whitelist are rebuilt from
        ''' the new collection, while references obtained earlier keep the old one.
        ''' </summary>
        Public Shared Sub SetAppSettings(appSettings As NameValueCollection)
            _instance = New application(appSettings)
        End Sub

    End Class

End Namespace
