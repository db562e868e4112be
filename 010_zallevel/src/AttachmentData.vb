''' <summary>
''' One file a page sends to AttachToClinical: its name and its content as base64 text.
''' </summary>
Public Class AttachmentData
    Public Property Name As String
    Public Property Data As String
End Class
