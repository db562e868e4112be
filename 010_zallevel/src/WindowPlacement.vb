' Captures a form's position, size and window state so they can be saved as text and restored
' later. From reads a form, taking the restore bounds when it is minimized or maximized so the
' stored rectangle is the normal one; ApplyTo writes the three values back, setting the state
' last. IsOnScreen measures how much of the stored rectangle lies within the screens' working
' areas, letting a caller detect a placement that falls mostly off the current displays. The
' TypeConverter attribute ties the class to WindowPlacementConverter, which turns it into and out
' of a location|size|state string.
Imports System.ComponentModel
Imports System.Globalization

' ------------------------------------------------------------------------------------------
<TypeConverter(GetType(WindowPlacementConverter))>
Public Class WindowPlacement
  ' ------------------------------------------------------------------------------------------
  Public Property Location As Point
  Public Property Size As Size
  Public Property State As FormWindowState

  ' ------------------------------------------------------------------------------------------
  Public Shared Function From(f As Form) As WindowPlacement

    If f Is Nothing Then Throw New ArgumentNullException(NameOf(f))

    Dim wp As New WindowPlacement()
    ' State is copied in every case; the branch below only chooses which rectangle to record.
    wp.State = f.WindowState

    If f.WindowState = FormWindowState.Normal Then

      ' Normal (restored) window
      wp.Location = f.Location
      wp.Size = f.Size

    Else

      ' Minimized/maximized window: store restored position/size here
      wp.Location = f.RestoreBounds.Location
      wp.Size = f.RestoreBounds.Size

    End If

    Return wp

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Sub ApplyTo(f As Form)
    ' ----------------------------------------------------------------------------------------
    If f Is Nothing Then Throw New ArgumentNullException(NameOf(f))

    f.Location = Me.Location
    f.Size = Me.Size
    ' State is applied after location and size, so a maximized form has its normal bounds set
    ' first and returns to them when restored.
    f.WindowState = Me.State

  End Sub

  ' ------------------------------------------------------------------------------------------
  Private Shared Function ProportionOnScreen(topLeft As Point, size As Size) As Double
    ' ----------------------------------------------------------------------------------------
    Dim surroundingArea = 0
    ' Sums the overlap with each screen's working area and divides by the window's own area; e.g.
    ' a 200x100 window with a 50x100 strip inside one screen gives 5000 / 20000 = 0.25. A window
    ' of zero area gives 0 / 0, which is NaN.
    Dim win As New Rectangle(topLeft, size)

    For Each s In Screen.AllScreens

      Dim overlap = Rectangle.Intersect(win, s.WorkingArea)
      surroundingArea += (overlap.Width * overlap.Height)

    Next

    Return CDbl(surroundingArea) / (win.Width * win.Height)

  End Function


  ' ------------------------------------------------------------------------------------------
  Public Function IsOnScreen(Optional minProportion As Double = 0.20) As Boolean
    ' ----------------------------------------------------------------------------------------
    If minProportion < 0 OrElse minProportion > 1 Then Throw New ArgumentException("Number between 0 and 1 (incl) expected", NameOf(minProportion))

    ' With the default 0.20 at least a fifth of the rectangle must be visible; a NaN proportion
    ' compares as False, so a zero-area placement counts as off screen.
    Return ProportionOnScreen(Location, Size) >= minProportion

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function Equals(obj As Object) As Boolean
    ' ----------------------------------------------------------------------------------------
    If obj Is Nothing Then

      Return False

    ElseIf ReferenceEquals(Me, obj) Then

      Return True

    Else

      ' Two placements are equal when location, size and state all match.
      Dim wp = TryCast(obj, WindowPlacement)

      If wp Is Nothing Then
        Return False
      Else
        Return (wp.Location = Me.Location AndAlso wp.Size = Me.Size AndAlso wp.State = Me.State)
      End If

    End If

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function GetHashCode() As Integer
    ' ----------------------------------------------------------------------------------------
    Return MyBase.GetHashCode()
  End Function

End Class

' ------------------------------------------------------------------------------------------
Public Class WindowPlacementConverter
  Inherits TypeConverter

  ''' <summary>
  ''' Separates the location, size and state parts of the serialized string.
  ''' </summary>
  Private Const SEP_CHAR As Char = "|"c

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    ' ----------------------------------------------------------------------------------------
    If sourceType.Equals(GetType(String)) Then

      Return True

    Else

      Return MyBase.CanConvertFrom(context, sourceType)

    End If

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    ' ----------------------------------------------------------------------------------------
    If destinationType.Equals(GetType(String)) Then

      Return True

    Else

      Return MyBase.CanConvertTo(context, destinationType)

    End If

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
    ' ----------------------------------------------------------------------------------------
    If TypeOf value Is String Then

      Dim s = CStr(value)
      Dim ss = s.Split(SEP_CHAR)

      ' At least three parts are required; any parts after the third are ignored.
      If ss.Length < 3 Then Throw New InvalidCastException()

      ' Location and size are parsed with the same standard converters that ConvertTo uses to
      ' write them, so a string produced by ConvertTo reads back.
      Dim pc = TypeDescriptor.GetConverter(GetType(Point))
      Dim sc = TypeDescriptor.GetConverter(GetType(Size))

      Dim wp As New WindowPlacement() With {
        .Location = CType(pc.ConvertFromString(ss(0)), Point),
        .Size = CType(sc.ConvertFromString(ss(1)), Size)
      }

      ' TryParse accepts the state name written by ConvertTo as well as numeric text; a failed
      ' parse raises the same exception as a too-short string.
      If Not [Enum].TryParse(ss(2), wp.State) Then Throw New InvalidCastException()

      Return wp

    Else

      Return MyBase.ConvertFrom(context, culture, value)

    End If

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    ' ----------------------------------------------------------------------------------------
    If destinationType.Equals(GetType(String)) Then

      Dim pc = TypeDescriptor.GetConverter(GetType(Point))
      Dim sc = TypeDescriptor.GetConverter(GetType(Size))

      Dim wp = CType(value, WindowPlacement)

      ' Builds location|size|state, the layout ConvertFrom splits on SEP_CHAR.
      Dim sb = New Text.StringBuilder()
      sb.Append(pc.ConvertToString(wp.Location))
      sb.Append(SEP_CHAR)
      sb.Append(sc.ConvertToString(wp.Size))
      sb.Append(SEP_CHAR)
      ' The state is written by name, e.g. Maximized, not by number.
      sb.Append(wp.State.ToString())

      Return sb.ToString()

    Else

      Return MyBase.ConvertTo(context, culture, value, destinationType)

    End If

  End Function

  ' ------------------------------------------------------------------------------------------
  Public Overrides Function CreateInstance(context As ITypeDescriptorContext, propertyValues As IDictionary) As Object
    ' ----------------------------------------------------------------------------------------
    Return MyBase.CreateInstance(context, propertyValues)
  End Function

End Class
