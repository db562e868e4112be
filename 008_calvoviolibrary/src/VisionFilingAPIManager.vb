' Serializes access to one late-bound COM object through a process-wide singleton, creating it on
' first use and replacing it after a fixed number of calls.
Namespace calvovio.library

    Public Class VisionFilingAPIManager

        Private Shared _instance As New VisionFilingAPIManager()
        Const RecycleEvery As Integer = 100
        Dim _objVFiling As Object
        Dim _usageCounter As Integer = 0
        Private ReadOnly [lock] As New Object()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Counts calls; on call 101 the counter resets to 1 and True is returned, so each instance
        ''' of the object serves 100 calls.
        ''' </summary>
        Private Function TimeToRecycle() As Boolean
            _usageCounter += 1
            If _usageCounter > RecycleEvery Then
                _usageCounter = 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Function File(ByVal xmlInput As String, ByRef xmlOutput As String) As Integer
            SyncLock [lock]
                ' Dropping the reference before CreateObject makes the next line create a fresh
                ' object; the SyncLock keeps two threads from sharing or replacing the object at
                ' the same time.
                If TimeToRecycle() Then _objVFiling = Nothing
                If _objVFiling Is Nothing Then _objVFiling = CreateObject("VVFILING.VisionFilingObject")
                Return _objVFiling.File(xmlInput, xmlOutput)
            End SyncLock
        End Function

        Public Shared Function Instance() As VisionFilingAPIManager
            Return _instance
        End Function

    End Class

End Namespace
