Imports System.Collections.Specialized
Imports System.IO
Imports System.Xml.XPath
Imports calvovio.library

Namespace configuration
    ''' <summary>
    ''' The current user's settings: the clinical system chosen in SettingsForm with its connection
    ''' parameters, the values the clinical API asks to keep between runs (Store), the video
    ''' window's pin and placement, and how far back coded data still counts. The file is user.xml
    ''' in MyFolders.UserApplicationData with root element &lt;user&gt;; a new instance reads it
    ''' when it exists.
    ''' </summary>
    Friend Class user
        Inherits abstract_settings_file
        Implements IPersistableSettings

        ''' <summary>
        ''' The layout this class writes. A file written before meta_version was kept reads as 0.
        ''' </summary>
        Public Const CurrentMetaVersion As Integer = 1

        Private _connectionParameters As New StringDictionary()
        Private _store As New StringDictionary()

        Public Sub New()
            If Exists() Then
                Load()
            End If
        End Sub

        Public Overrides Function FullPath() As String
            Return Path.Combine(MyFolders.UserApplicationData, "user.xml")
        End Function

        Public Property MetaVersion As Integer = CurrentMetaVersion

        Public Property API As ClinicalAPI.identifiers

        Public ReadOnly Property ConnectionParameters As StringDictionary
            Get
                Return _connectionParameters
            End Get
        End Property

        Public ReadOnly Property Store As StringDictionary
            Get
                Return _store
            End Get
        End Property

        Public Property videoFormPinned As Boolean

        Public Property videoFormState As WindowPlacement

        ''' <summary>
        ''' TimeSpan.Zero means no limit.
        ''' </summary>
        Public Property ValidityPeriodForTests As TimeSpan
        Public Property ValidityPeriodForObservations As TimeSpan
        Public Property ValidityPeriodForFullTestReport As TimeSpan

        ''' <summary>
        ''' Brings a file of an older layout up to CurrentMetaVersion and saves it. Returns whether
        ''' it did.
        ''' </summary>
        Public Function Migrate() As Boolean
            If MetaVersion >= CurrentMetaVersion Then
                Return False
            End If
            MetaVersion = CurrentMetaVersion
            Persist()
            Return True
        End Function

        Public Overloads Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
            MetaVersion = FetchInt(nav, "meta_version", 0)
            API = CType(FetchEnum(nav, "api", GetType(ClinicalAPI.identifiers), CType(Nothing, ClinicalAPI.identifiers)), ClinicalAPI.identifiers)
            _connectionParameters = FetchStringDictionary(nav, "connection_parameter", New StringDictionary())
            _store = FetchStringDictionary(nav, "store", New StringDictionary())
            videoFormPinned = FetchBoolean(nav, "video_form_pinned", False)
            videoFormState = FetchWindowState(nav, "video_form_state", Nothing)
            ValidityPeriodForTests = FetchTimespan(nav, "validity_period_for_tests", TimeSpan.Zero)
            ValidityPeriodForObservations = FetchTimespan(nav, "validity_period_for_observations", TimeSpan.Zero)
            ValidityPeriodForFullTestReport = FetchTimespan(nav, "validity_period_for_full_test_report", TimeSpan.Zero)
        End Sub

        Public Overloads Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
            Put(nav, "meta_version", MetaVersion.ToString())
            Put(nav, "api", API)
            Put(nav, "connection_parameter", ConnectionParameters)
            Put(nav, "store", Store)
            Put(nav, "video_form_pinned", videoFormPinned.ToString())
            Put(nav, "video_form_state", videoFormState)
            Put(nav, "validity_period_for_tests", ValidityPeriodForTests)
            Put(nav, "validity_period_for_observations", ValidityPeriodForObservations)
            Put(nav, "validity_period_for_full_test_report", ValidityPeriodForFullTestReport)
        End Sub

    End Class

End Namespace
