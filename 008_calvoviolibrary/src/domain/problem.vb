' Holds one patient problem. It can write itself as a <problem> XML element and copy itself field
' by field into another instance, carrying its coded_data along in both cases.
Imports System.Xml

Namespace calvovio.library.domain
Public Class problem
	Public Property Id() As String
	Public Property PatientId() As String
	Public Property Title() As String
	Public Property Onset() As Date
	Public Property EndDate() As Date?
	Public Property ClinicianId() As String
	Public Property Text() As String
	Public Property Status() As IClinicalAPI.ProblemStatus
	Public Property Significance() As IClinicalAPI.ProblemSignificance
	Public Property Coding() As coded_data

	''' <summary>
	''' Dates are written as "yyyy-MM-dd HH:mm:ss", and end_date is left out when EndDate has no
	''' value. The text passes through CleanText, status and significance are written as their enum
	''' names, and coding is nested only when set.
	''' </summary>
	Public Sub ToXML(writer As XmlWriter)
		If writer Is Nothing Then
			Throw New ArgumentNullException("writer")
		End If
		With writer

			.WriteStartElement("problem")

			.WriteElementString("id", _id)
			.WriteElementString("patient_id", _patientId)

			.WriteElementString("title", _title)
			.WriteElementString("onset", _onset.ToString("yyyy-MM-dd HH:mm:ss"))
			If _endDate.HasValue Then
				.WriteElementString("end_date", _endDate.Value.ToString("yyyy-MM-dd HH:mm:ss"))
			End If
			.WriteElementString("clinician_id", _clinicianId)

			.WriteElementString("text", CleanText(_text))
			.WriteElementString("status", _status.ToString())
			.WriteElementString("significance", _significance.ToString())

			If Not _coding Is Nothing Then
				_coding.ToXML(writer)
			End If

			.WriteEndElement() 'problem

		End With

	End Sub

	''' <summary>
	''' Copies every property into target. Coding is not shared; it is copied into a new coded_data
	''' through Coding.Clone, and a Nothing coding clears the target's coding.
	''' </summary>
	Public Sub Clone(target As problem)
		If target Is Nothing Then
			Throw New ArgumentNullException("target")
		End If
		target.Id = Id
		target.PatientId = PatientId
		target.Title = Title
		target.Onset = Onset
		target.EndDate = EndDate
		target.ClinicianId = ClinicianId
		target.Text = Text
		target.Status = Status
		target.Significance = Significance
		If Coding Is Nothing Then
			target.Coding = Nothing
		Else
			target.Coding = New coded_data()
			Coding.Clone(target.Coding)
		End If
	End Sub
End Class
End Namespace
