' Extends the library coded data record with text renderings: a full description line, a value
' string that merges measurement units, and date-with-value variants built on that value.
' Instances are filled from a library record through its Clone, either by the constructors or by
' the shared From factories. The constructors and factories reject a null source.
Imports calvovio.library.domain
Imports calvovio.library.READCode
Imports System.Runtime.InteropServices

Namespace domain
''' <summary>
''' ComVisible exposes this type to COM clients.
''' </summary>
<ComVisible(True)> _
Public Class codedData
    Inherits coded_data
    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Dim result As New Text.StringBuilder(255)

        If Me.AssignedDate.HasValue Then
            ' The time is shown only when it is not exactly midnight, so date-only entries print
            ' without a time.
            If Me.AssignedDate.Value.TimeOfDay.TotalSeconds > 0 Then
                result.AppendFormat("@{0} {1},", Me.AssignedDate.Value.ToShortDateString, Me.AssignedDate.Value.ToShortTimeString)
            Else
                result.AppendFormat("@{0},", Me.AssignedDate.Value.ToShortDateString)
            End If
        Else
            result.Append("@?,")
        End If

        result.AppendFormat(" {0} ({1}:{2}:{3})", Me.CodeTerm, Me.CodeScheme, Me.CodeValue, If(String.IsNullOrEmpty(Me.CodeDescriptionId), "?", Me.CodeDescriptionId))

        If Not String.IsNullOrEmpty(Me.Extension) Then
            result.AppendFormat(", {0}", Me.Extension)
        End If

        For Each cdv As coded_data_value In Me.CodedDataValues
            result.Append(", ")

            If Not String.IsNullOrEmpty(cdv.Description) Then
                result.AppendFormat("{0}: ", cdv.Description)
            End If

            If String.IsNullOrEmpty(cdv.Value) Then
                result.Append("?")
            Else
                result.Append(cdv.Value)
            End If

            If Not String.IsNullOrEmpty(cdv.UOM) Then
                result.Append(cdv.UOM)
            End If
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' When all values share one unit, that unit is written once at the end: 120 and 80 in mmHg
    ''' give '120/80mmHg'. When units differ, or DistinctUOMs returns Nothing, each value carries
    ''' its own unit, as in '5kg/3cm'. With no unit at all, the values are just joined by '/'.
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Dim result As New Text.StringBuilder(255)
            Dim uoms As String() = Me.CodedDataValues.DistinctUOMs

            If uoms Is Nothing OrElse uoms.Length > 1 Then

                For Each cdv As coded_data_value In Me.CodedDataValues
                    If result.Length > 0 Then
                        result.Append("/"c)
                    End If
                    result.Append(cdv.Value)
                    result.Append(cdv.UOM)
                Next cdv

            Else

                For Each cdv As coded_data_value In Me.CodedDataValues
                    If result.Length > 0 Then
                        result.Append("/"c)
                    End If
                    result.Append(cdv.Value)
                Next cdv

                If uoms.Length > 0 Then
                    result.Append(uoms(0))
                End If
            End If

            Return result.ToString
        End Get
    End Property

    Public ReadOnly Property DateAndValue As String
        Get
            Dim result As New Text.StringBuilder

            If Me.AssignedDate.HasValue Then
                ' The date comes before the value and is omitted when unassigned; ValueAndDate
                ' below puts it after the value instead.
                result.AppendFormat("{0:dd MMM yyyy} ", Me.AssignedDate.Value)
            End If

            result.Append(Me.Value)

            Return result.ToString
        End Get
    End Property

    Public ReadOnly Property ValueAndDate As String
        Get
            Dim result As New Text.StringBuilder(Me.Value)

            If Me.AssignedDate.HasValue Then
                result.AppendFormat(" {0:dd MMM yyyy}", Me.AssignedDate.Value)
            End If

            Return result.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Which fields carry over is decided by the source's Clone, which writes into this new
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal source As coded_data)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        source.Clone(Me)
    End Sub

    Public Shared Function From(ByVal source As coded_data)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Return New codedData(source)
    End Function

    Public Sub New(ByVal source As codedDataWithValue)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        source.Clone(Me)
    End Sub

    Public Shared Function From(ByVal source As codedDataWithValue)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Return New codedData(source)
    End Function

End Class
End Namespace
