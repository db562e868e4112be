' Specializes cls_Synergy_FB only by reporting API_Synergy, 6, as its API_ID, and passes its
' constructor arguments straight to the base class.
Namespace calvovio.library
Public Class cls_Synergy_FB_v2
  Inherits cls_Synergy_FB

  Public Const API_Synergy As Int32 = 6

  Protected Overrides ReadOnly Property API_ID() As Integer
    Get
      Return API_Synergy
    End Get
  End Property

  ''' <summary>
  ''' Friend scope means only code in this assembly can create instances.
  ''' </summary>
  Friend Sub New(ByVal logger As XMLLogFile, ByVal tempPath As String, ByVal cachePath As String)
    MyBase.New(logger, tempPath, cachePath)
  End Sub

End Class
End Namespace
