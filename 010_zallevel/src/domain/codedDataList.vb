' Holds coded entries as a list and offers named views. Each view selects entries whose code
' matches a fixed pattern and whose assigned date lies within a validity period read from the
' user's saved preferences. From converts a library list and sorts it by date ascending, then by
' code; Earliest and Latest rely on that order to return the first and last entries. The views
' keep that order because Matches walks the list in sequence. LatestPerCode re-sorts a copy by
' code with the newest first and keeps the first entry for each code.
Imports calvovio.library
Imports calvovio.library.domain
Imports calvovio.library.READCode

Namespace domain
Public Class codedDataList
    Inherits List(Of codedData)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal collection As ICollection)
        MyBase.New(collection)
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    ''' <summary>
    ''' Writes one line per entry, taken from each entry's own ToString through Convert.ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As New Text.StringBuilder

        For Each cd As codedData In Me
            result.AppendLine(Convert.ToString(cd))
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' Holds the preferences, loaded at most once per list instance. Lists returned by the views
    ''' are new instances, so they load their own copy if their views are queried in turn.
    ''' </summary>
    Private _prefs As configuration.user

    ''' <summary>
    ''' Creates and loads the preferences on first use, so a list whose views are never read never
    ''' loads them.
    ''' </summary>
    Private Function userPreferences() As configuration.user
        If _prefs Is Nothing Then
            _prefs = New configuration.user
            _prefs.Load()
        End If
        Return _prefs
    End Function

    ''' <summary>
    ''' Returns a new list of the entries whose CodeValue matches any of the given codes under the
    ''' given options, in source order. A zero validityPeriod means no age limit. Otherwise, entries
    ''' dated before today minus the period are dropped, while entries with no assigned date are
    ''' always kept. For example, with a 30-day period, an entry assigned 31 days ago is skipped,
    ''' and one assigned 30 days ago stays because the test is strictly less than.
    ''' </summary>
    Private Function Matches(ByVal codes() As String, ByVal options As READCode.MatchingOptions, ByVal validityPeriod As TimeSpan) As codedDataList
        Dim cutoff As Date

        If validityPeriod = TimeSpan.Zero Then
            cutoff = Date.MinValue
        Else
            ' Date.Today is midnight, so the cutoff falls at the start of that day and any time on
            ' that day still passes.
            cutoff = Date.Today.Subtract(validityPeriod)
        End If

        Dim result As New codedDataList

        For Each cd As codedData In Me
            If READCode.MatchesAny(cd.CodeValue, codes, options) Then
                If cd.AssignedDate.HasValue Then
                    If cd.AssignedDate < cutoff Then
                        Continue For
                    End If
                End If
                result.Add(cd)
            End If
        Next cd

        Return result
    End Function

    ''' <summary>
    ''' Single-code overload that wraps the code in a one-element array and defers to the array
    ''' version.
    ''' </summary>
    Private Function Matches(ByVal code As String, ByVal options As READCode.MatchingOptions, ByVal validityPeriod As TimeSpan) As codedDataList
        Return Matches(New String() {code}, options, validityPeriod)
    End Function

    ''' <summary>
    ''' Returns the first entry, or Nothing when the list is empty. It is the earliest only when the
    ''' list is in ascending date order, as From leaves it.
    ''' </summary>
    Public ReadOnly Property Earliest() As codedData
        Get
            If Count = 0 Then
                Return Nothing
            Else
                Return Item(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same ordering rule as Earliest but takes the last entry, or Nothing when the
    ''' list is empty.
    ''' </summary>
    Public ReadOnly Property Latest() As codedData
        Get
            If Count = 0 Then
                Return Nothing
            Else
                Return Item(Count - 1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Works on a copy so this list keeps its order. After sorting by code and then newest first,
    ''' the first entry in each run of equal codes is the latest for that code. For example, code A
    ''' on day 5 and day 1 plus code B on day 2 give A day 5, then B day 2. Undated entries sort
    ''' after dated ones here, so one is chosen only when its code has no dated entry.
    ''' </summary>
    Public ReadOnly Property LatestPerCode() As codedDataList
        Get
            Dim descending As New codedDataList(Me)
            descending.Sort(New codedDate_compareCodeValueThenAssignedDate With {.DateSequence = misc.SortDirection.descending})

            Dim lastCode As String = String.Empty
            Dim result As New codedDataList

            For Each cd As codedData In descending
                If cd.CodeValue <> lastCode Then
                    result.Add(cd)
                    lastCode = cd.CodeValue
                End If
            Next

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Each view is a single Matches call with a code pattern, a matching option and one preference
    ''' period. This one uses the full test report period; the measurement views that follow use the
    ''' observations period.
    ''' </summary>
    Public ReadOnly Property AllTests() As codedDataList
        Get
            Return Matches("4....", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForFullTestReport)
        End Get
    End Property

    Public ReadOnly Property Height() As codedDataList
        Get
            Return Matches("229..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property Weight() As codedDataList
        Get
            Return Matches("22A..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property WaistCircumference() As codedDataList
        Get
            Return Matches("22N0.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property BMI() As codedDataList
        Get
            Return Matches("22K..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property BP() As codedDataList
        Get
            ' This view is the only one that passes Partial; every other view passes exact.
            Return Matches("246..", READCode.MatchingOptions.Partial, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property AlcoholConsumption() As codedDataList
        Get
            Return Matches("136..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property SmokingStatus() As codedDataList
        Get
            ' Accepts any of three codes, so the result can mix entries of all three in list
            ' order.
            Return Matches(New String() {"137R.", "137S.", "1371."}, READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property LMP() As codedDataList
        Get
            Return Matches("1513.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    Public ReadOnly Property EDD() As codedDataList
        Get
            Return Matches("1514.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForObservations)
        End Get
    End Property

    ''' <summary>
    ''' From this view down to the end of the list, the tests validity period is used instead of the
    ''' observations one.
    ''' </summary>
    Public ReadOnly Property FEV1() As codedDataList
        Get
            Return Matches("339S.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FVC() As codedDataList
        Get
            Return Matches("33962", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FEV1toFVCRatio() As codedDataList
        Get
            Return Matches("339M.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property PeakFlow() As codedDataList
        Get
            Return Matches("3395.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property HbA1c() As codedDataList
        Get
            Return Matches("44TB.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property GFR() As codedDataList
        Get
            Return Matches("451F.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property TotalCholesterol() As codedDataList
        Get
            Return Matches("44PJ.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FastingGlucose() As codedDataList
        Get
            Return Matches("44TK.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property RandomGlucose() As codedDataList
        Get
            Return Matches("44T1.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FBC() As codedDataList
        Get
            Return Matches("424..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property LFT() As codedDataList
        Get
            Return Matches("44D..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property TSH() As codedDataList
        Get
            Return Matches("442..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FSH() As codedDataList
        Get
            Return Matches("4434.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property LH() As codedDataList
        Get
            Return Matches("4433.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property Prolactin() As codedDataList
        Get
            Return Matches("4435.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property SHBG() As codedDataList
        Get
            Return Matches("44CD.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FAI() As codedDataList
        Get
            Return Matches("4474.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property SerumTestosterone() As codedDataList
        Get
            Return Matches("4473.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property FRAXX() As codedDataList
        Get
            Return Matches("38DC.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property QRISK() As codedDataList
        Get
            Return Matches("38GR.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property PHQ9() As codedDataList
        Get
            Return Matches("388f.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property Progesterone() As codedDataList
        Get
            Return Matches("4463.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property ChlamydiaTest() As codedDataList
        Get
            Return Matches("43U..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property HighVaginalSwab() As codedDataList
        Get
            Return Matches("4JK2.", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    Public ReadOnly Property CervicalCytology() As codedDataList
        Get
            Return Matches("4K2..", READCode.MatchingOptions.exact, userPreferences.ValidityPeriodForTests)
        End Get
    End Property

    ''' <summary>
    ''' Sizes the new list from the source's Capacity and copies each library entry into a
    ''' codedData. It then sorts by assigned date ascending with the code as tie-breaker. Undated
    ''' entries come first because Nullable.Compare ranks a missing value below any date.
    ''' </summary>
    Public Shared Function From(ByVal source As coded_data_list) As codedDataList
        Dim result As New codedDataList(source.Capacity)
        For Each cd As coded_data In source
            result.Add(New codedData(cd))
        Next
        result.Sort(New codedData_compareAssignedDateThenCodeValue With {.DateSequence = misc.SortDirection.ascending})
        Return result
    End Function

End Class

''' <summary>
''' Orders by assigned date in the chosen direction, then by CodeValue using invariant culture when
''' the dates are equal or both missing.
''' </summary>
Friend Class codedData_compareAssignedDateThenCodeValue
    Implements IComparer(Of codedData)

    Private _dateSequence As misc.SortDirection = misc.SortDirection.ascending

    Property DateSequence() As misc.SortDirection
        Get
            Return _dateSequence
        End Get
        Set(value As misc.SortDirection)
            _dateSequence = value
        End Set
    End Property

    Public Function Compare(x As codedData, y As codedData) As Integer Implements IComparer(Of codedData).Compare
        Dim result As Integer

        ' A direction other than ascending or descending leaves result at zero, so only the code
        ' decides the order.
        Select Case _dateSequence
            Case misc.SortDirection.ascending
                result = Nullable.Compare(Of Date)(x.AssignedDate, y.AssignedDate)
            Case misc.SortDirection.descending
                result = Nullable.Compare(Of Date)(y.AssignedDate, x.AssignedDate)
        End Select

        If result = 0 Then
            result = String.Compare(x.CodeValue, y.CodeValue, StringComparison.InvariantCulture)
        End If

        Return result
    End Function
End Class

''' <summary>
''' Orders by CodeValue first and only then by date in the chosen direction. LatestPerCode uses it
''' descending to bring each code's newest entry to the front of its group.
''' </summary>
Friend Class codedDate_compareCodeValueThenAssignedDate
    Implements IComparer(Of codedData)

    Private _dateSequence As misc.SortDirection = misc.SortDirection.ascending

    Public Property DateSequence() As misc.SortDirection
        Get
            Return _dateSequence
        End Get
        Set(ByVal value As misc.SortDirection)
            _dateSequence = value
        End Set
    End Property

    Public Function Compare(ByVal x As codedData, ByVal y As codedData) As Integer Implements IComparer(Of codedData).Compare
        Dim result As Integer = String.Compare(x.CodeValue, y.CodeValue, StringComparison.InvariantCulture)
        If result = 0 Then
            Select Case _dateSequence
                Case misc.SortDirection.ascending
                    result = Nullable.Compare(Of Date)(x.AssignedDate, y.AssignedDate)
                Case misc.SortDirection.descending
                    result = Nullable.Compare(Of Date)(y.AssignedDate, x.AssignedDate)
            End Select
        End If
        Return result
    End Function
End Class
End Namespace
