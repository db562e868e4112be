' Wraps a library search result by copying its outcome and each matched patient into this
' instance's matches, and offers an Empty result marked as having insufficient criteria.
Imports calvovio.library.domain

Namespace domain
Public Class patient_search_results
    Inherits calvovio.library.domain.patient_search_results

    ''' <summary>
    ''' Private so outside callers must supply a source; Empty uses it.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(ByVal source As calvovio.library.domain.patient_search_results)
        MyBase.New()

        If source Is Nothing Then Throw New ArgumentNullException("source")

        Me.outcome = source.outcome
        For Each p As calvovio.library.domain.patient In source.matches
            Me.matches.Add(p)
        Next
    End Sub

    Friend Shared Function Empty() As patient_search_results
        Return New patient_search_results With {.outcome = Outcomes.InsufficientCriteria}
    End Function
End Class
End Namespace
