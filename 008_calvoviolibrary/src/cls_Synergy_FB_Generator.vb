Imports System.Data.Odbc
Namespace calvovio.library
Public Class cls_Synergy_FB_Generator

  Private _generatorName As String
  Private _incrementSize As Integer
  Private _ceiling As Integer = 0
  Private _lastIdGiven As Integer

  Private Function Depleted() As Boolean

    ' Ceiling 0 means no batch has been fetched yet; otherwise the batch is spent when the last ID
    ' reaches the ceiling.
    Return _ceiling = 0 OrElse _lastIdGiven = _ceiling

  End Function

  Private Sub NextBatch(dbConnection As OdbcConnection)

    Using cmd As New OdbcCommand(String.Format("SELECT GEN_ID( {0}, {1} ) FROM RDB$DATABASE",
                                               _generatorName, _incrementSize),
                                 dbConnection)

      _ceiling = CInt(cmd.ExecuteScalar())
      ' If GEN_ID returns 110 with an increment of 10, this instance hands out 101 through 110
      ' before asking the database again.
      _lastIdGiven = _ceiling - _incrementSize

    End Using

  End Sub

  ' *******************************************************
  ' Public.
  ' *******************************************************

  ''' <summary>
  ''' Create a new instance of a cls_Synergy_FB_Generator.
  ''' </summary>
  Public Sub New(generatorName As String,
                   incrementSize As Integer)

    If String.IsNullOrEmpty(generatorName) Then

      Throw New ArgumentNullException("generatorName")

    End If

    If incrementSize < 1 Then

      Throw New ArgumentOutOfRangeException("incrementSize",
                                            incrementSize,
                                            "Value > 0 required")

    End If

    _generatorName = generatorName
    _incrementSize = incrementSize

  End Sub

  ''' <summary>
  ''' Returns the next available ID from the source
  ''' database generator.
  ''' </summary>
  Public Function NextId(dbConnection As OdbcConnection) As Integer

    If (dbConnection Is Nothing) Then

      Throw New ArgumentNullException("dbConnection")

    End If

    Dim RetVal As Integer

    ' Check, fetch and increment stay under one lock so two callers never get the same ID.
    SyncLock Me

      If Depleted() Then NextBatch(dbConnection)

      _lastIdGiven += 1
      RetVal = _lastIdGiven

    End SyncLock

    Return RetVal

  End Function

End Class
End Namespace
