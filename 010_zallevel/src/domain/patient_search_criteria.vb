' Brings the library's search criteria into this program's domain namespace without adding
' anything.
Imports calvovio.library.domain

Namespace domain
Public Class patient_search_criteria
    Inherits calvovio.library.domain.patient_search_criteria
End Class
End Namespace
