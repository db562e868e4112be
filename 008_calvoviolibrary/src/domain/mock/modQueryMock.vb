' Builds repeatable sample records for one patient. Each ForPatient takes the absolute hash of the
' patient ID and uses it to pick a record count and a start date between January 1980 and December
' 2013. It then loops i = 1..count and fills each field by i Mod n, so values cycle through fixed
' tables. The same ID therefore gives the same output as long as String.GetHashCode returns the
' same value. The medication class supplies the drug table that the allergy, issue and
' prescription builders index into. Staff, code and location tables come from their All members,
' and some of their slots are set to Nothing so that records with missing links appear. Each mock
' class has the same name as the domain list it returns, so return types are written as
' domain.<name>.
Namespace calvovio.library.domain.mock
Public Class allergy_list
    ''' <summary>
    ''' Ten texts picked by i Mod 10. Slots 1, 2, 4, 6 and 8 are Nothing and slots 3 and 9 are
    ''' empty, so i = 1 gives an allergy with no text.
    ''' </summary>
    Private Shared _allergyTexts() As String = {"Ulysses, Ulysses - Soaring through all the galaxies. In search of Earth, flying in to the night. Ulysses, Ulysses - Fighting evil and tyranny, with all his power, and with all of his might. Ulysses - no-one else can do the things you do. Ulysses - like a bolt of thunder from the blue. Ulysses - always fighting all the evil forces bringing peace and justice to all.", Nothing, Nothing, String.Empty, Nothing, "Children of the sun, see your time has just begun, searching for your ways, through adventures every day. Every day and night, with the condor in flight, with all your friends in tow, you search for the Cities of Gold. Ah-ah-ah-ah-ah... wishing for The Cities of Gold. Ah-ah-ah-ah-ah... some day we will find The Cities of Gold. Do-do-do-do ah-ah-ah, do-do-do-do, Cities of Gold. Do-do-do-do, Cities of Gold. Ah-ah-ah-ah-ah... some day we will find The Cities of Gold.", Nothing, "Knight Rider, a shadowy flight into the dangerous world of a man who does not exist. Michael Knight, a young loner on a crusade to champion the cause of the innocent, the helpless in a world of criminals who operate above the law.", Nothing, String.Empty}

    Public Shared Function ForPatient(ByVal patient As patient) As domain.allergy_list
        ' Math.Abs throws OverflowException when the hash is Integer.MinValue, and a Nothing ID
        ' throws before that.
        Dim hash As Integer = Math.Abs(patient.ID.GetHashCode)
        ' Mod binds tighter than +, so the year is 1980..2013 and the month 1..12. Example: hash
        ' 100 gives 100 Mod 34 = 32 and 100 Mod 12 = 4, which is 2012-05-01.
        Dim offset As Date = New Date(1980 + hash Mod 34, (hash Mod 12) + 1, 1)
        Dim _staff As domain.staff() = staff.All
        ' Blanking slot 2 means allergies whose i Mod staff length is 2 get no ClinicianId.
        ' staff.All must return at least three entries or this assignment throws.
        _staff(2) = Nothing
        Dim _allergyCodes As domain.coded_data() = coded_data.All
        ' Slots 12, 18, 19 and 22 are blanked, so some allergies carry no Coding or Reaction, and
        ' allergy.ToXML then leaves those elements out. The array needs at least 23 entries.
        _allergyCodes(12) = Nothing
        _allergyCodes(18) = Nothing
        _allergyCodes(19) = Nothing
        _allergyCodes(22) = Nothing
        Dim _medications As domain.medication() = medication.All
        ' The count runs from 0 to the code count minus 1, and a hash that is a multiple of the
        ' length gives an empty list. Example: with 23 codes, hash 100 gives 100 Mod 23 = 8
        ' allergies.
        Dim count As Integer = hash Mod _allergyCodes.Length
        Dim output As New domain.allergy_list
        For i As Integer = 1 To count
            Dim allergy As New allergy
            ' Example: i = 3 for patient ID P1 gives Ax-3/P1.
            allergy.Id = String.Format("Ax-{0}/{1}", i, patient.ID)
            allergy.PatientId = patient.ID
            If _staff(i Mod _staff.Length) IsNot Nothing Then allergy.ClinicianId = _staff(i Mod _staff.Length).ID
            ' Uses AddDays(i), so the first allergy falls the day after the offset date.
            allergy.Recorded = offset.AddDays(i)
            allergy.Text = _allergyTexts(i Mod _allergyTexts.Length)
            ' CType from Integer to an enum does not check the value. Numbers the enum does not
            ' define are stored as they are, and ToString later writes them as digits. The ranges
            ' are Certainty 0..6, ReactionType 0..3 and Severity 0..5.
            allergy.Certainty = CType((i Mod 7), IClinicalAPI.Certainty)
            allergy.ReactionType = CType((i Mod 4), IClinicalAPI.ReactionType)
            allergy.Severity = CType((i Mod 6), IClinicalAPI.AllergySeverity)
            allergy.Coding = _allergyCodes(i Mod _allergyCodes.Length)
            ' Every fourth allergy (i = 4, 8, ...) is tied to a drug. For i = 4 that means
            ' medication index 4 and the reaction code at index 5.
            If i Mod 4 = 0 Then
                allergy.ToDrug = _medications(i Mod _medications.Length)
                allergy.Reaction = _allergyCodes((i + 1) Mod _allergyCodes.Length)
            End If
            output.Add(allergy)
        Next i
        Return output
    End Function
End Class
Public Class consultation_list
    ''' <summary>
    ''' Eighteen types picked by i Mod 18. Slot 5 is Nothing and slot 6 is empty.
    ''' </summary>
    Private Shared _consultationTypes() As String = {"Clinic", "Surgery consultation", "Telephone call from a patient", "Acute visit", "Discharge details", Nothing, String.Empty, "Letter from Outpatients", "Follow-up/routine visit", "Mail from patient", "Night visit, Local rota", "Children's Home Visit", "Walk-in Centre", "Co-op Telephone advice", "Co-op Surgery Consultation", "Co-op Home Visit", "Data Transferred from other system", "GP to GP communication transaction"}

    Public Shared Function ForPatient(ByVal patient As patient) As domain.consultation_list
        Dim hash As Integer = Math.Abs(patient.ID.GetHashCode)
        ' Gives between 0 and 31 consultations.
        Dim count As Integer = hash Mod 32
        Dim startDate As Date = New Date(1980 + hash Mod 34, (hash Mod 12) + 1, 1)
        Dim _locations As domain.location() = location.All
        ' Consultations landing on slot 4 get neither a location ID nor a location name.
        ' location.All must return at least five entries.
        _locations(4) = Nothing
        Dim _staff As domain.staff() = staff.All
        _staff(3) = Nothing
        Dim output As New domain.consultation_list
        For i As Integer = 1 To count
            Dim current As domain.consultation = New consultation
            current.Id = String.Format("Cx-{0}-{1}", i, patient.ID)
            current.Type = _consultationTypes(i Mod _consultationTypes.Length)
            current.PatientId = patient.ID
            ' Uses AddDays(i - 1), so the first consultation falls on the start date itself, with
            ' one per day after that.
            current.On = startDate.AddDays(i - 1)
            Dim local As domain.location = _locations(i Mod _locations.Length)
            If local IsNot Nothing Then
                current.AtLocationId = local.ID
                current.AtLocationName = local.Name
            End If
            ' Slot 3 was blanked above, so those consultations have no ByClinicianId.
            If _staff(i Mod _staff.Length) IsNot Nothing Then current.ByClinicianId = _staff(i Mod _staff.Length).ID
            output.Add(current)
        Next i
        Return output
    End Function
End Class
''' <summary>
''' Friend, so only this assembly sees it. Its name shadows domain.medication inside this namespace,
''' which is why the result types are qualified.
''' </summary>
Friend Class medication
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Packs its arguments into a new domain.medication. Any argument may be Nothing and is stored
    ''' as it is.
    ''' </summary>
    Private Shared Function make(ByVal drugid As String, ByVal drugname As String, ByVal dosage As String, _
                                 ByVal dosageabbreviation As String, ByVal quantity As String, ByVal uom As String) As domain.medication
        Return New domain.medication With { _
            .DrugId = drugid, _
            .DrugName = drugname, _
            .Dosage = dosage, _
            .DosageAbbreviation = dosageabbreviation, _
            .Quantity = quantity, _
            .UOM = uom _
        }
    End Function
    ''' <summary>
    ''' Builds a fresh 22-entry array from new objects on each call, so a caller that blanks or
    ''' edits entries does not affect other callers. The order matters: builders pick by i Mod 22,
    ''' so inserting a drug shifts every later pick.
    ''' </summary>
    Public Shared ReadOnly Property All() As domain.medication()
        Get
            Dim __builtinDrugs As New Generic.List(Of domain.medication)
            __builtinDrugs.Add(MS0QPU())
            __builtinDrugs.Add(MRCnQm())
            __builtinDrugs.Add(MbcBaA())
            __builtinDrugs.Add(M1PBJx())
            __builtinDrugs.Add(M92Eo4())
            __builtinDrugs.Add(M34Snv())
            __builtinDrugs.Add(MmAuvg())
            __builtinDrugs.Add(MlMpkT())
            __builtinDrugs.Add(MAW6vm())
            __builtinDrugs.Add(MWM7k9())
            __builtinDrugs.Add(Mu8t9D())
            __builtinDrugs.Add(MXlvOA())
            __builtinDrugs.Add(MkAqQs())
            __builtinDrugs.Add(MpCjYE())
            __builtinDrugs.Add(M3QbX1())
            __builtinDrugs.Add(MCTe9r())
            __builtinDrugs.Add(MuZRCm())
            __builtinDrugs.Add(M35005())
            __builtinDrugs.Add(M14001())
            __builtinDrugs.Add(M40003())
            __builtinDrugs.Add(M34xl6())
            __builtinDrugs.Add(MGGoHj())
            Return __builtinDrugs.ToArray
        End Get
    End Property
    ''' <summary>
    ''' Each factory returns a new instance whose DrugId equals the function name.
    ''' </summary>
    Public Shared Function MS0QPU() As domain.medication
        Return make("MS0QPU", "Benzoyl Peroxide And Clindamycin Gel 5% + 1%", "Apply OD", Nothing, "25", Nothing)
    End Function
    Public Shared Function MRCnQm() As domain.medication
        Return make("MRCnQm", "Flucloxacillin Capsules 250 mg", "1 QDS", Nothing, "28", Nothing)
    End Function
    Public Shared Function MbcBaA() As domain.medication
        Return make("MbcBaA", "Benzydamine Hydrochloride  Spray Sugar Free 0.15%", "3-4 SPRAYS TO THROAT", Nothing, "1 spray", "OP")
    End Function
    Public Shared Function M1PBJx() As domain.medication
        Return make("M1PBJx", "Revaxis Injection 0.5ml pre-filled syringe", "BY INTRA MUSCULAR INJECTION", Nothing, "1 pre-filled syringe(s)", Nothing)
    End Function
    Public Shared Function M92Eo4() As domain.medication
        Return make("M92Eo4", "Fusidic Acid Cream 2%", "apply qds for 5 days", Nothing, "1x15 gram(s)", Nothing)
    End Function
    Public Shared Function M34Snv() As domain.medication
        Return make("M34Snv", "Salycylic Acid Ointment 50%", "apply daily", Nothing, "1x6 gram(s)", Nothing)
    End Function
    Public Shared Function MmAuvg() As domain.medication
        Return make("MmAuvg", "Typherix Injection 25 micrograms/0.5 ml pre-filled syringe", "use as directed", Nothing, "1 x1 0.5ml pre-fill", Nothing)
    End Function
    Public Shared Function MlMpkT() As domain.medication
        Return make("MlMpkT", "Havrix Junior Monodose Vaccine 0.5 ml pre-filled syringe", "use as directed", Nothing, "1 x1 0.5ml syringe", Nothing)
    End Function
    Public Shared Function MAW6vm() As domain.medication
        Return make("MAW6vm", "Aciclovir Tablets 200mg", "Take one five times daily", Nothing, "25 tablet(s)", Nothing)
    End Function
    Public Shared Function MWM7k9() As domain.medication
        ' Dosage is Nothing while the abbreviation is set, the reverse of most entries.
        Return make("MWM7k9", "Aspirin Tablets 300mg", Nothing, "a/d", "23", Nothing)
    End Function
    Public Shared Function Mu8t9D() As domain.medication
        Return make("Mu8t9D", "Perindopril Erbumine Tablets 4 mg", "TAKE ONE DAILY", "1/d", "56 tablets", Nothing)
    End Function
    Public Shared Function MXlvOA() As domain.medication
        Return make("MXlvOA", "Finasteride Tablets 5mg", "take one daily", Nothing, "28", Nothing)
    End Function
    Public Shared Function MkAqQs() As domain.medication
        Return make("MkAqQs", "Flomaxtra xl modified release tablet 400micrograms", "take one daily", Nothing, "30", Nothing)
    End Function
    Public Shared Function MpCjYE() As domain.medication
        Return make("MpCjYE", "Digoxin tables 125micrograms", "AS/DIREC", Nothing, "60", Nothing)
    End Function
    Public Shared Function M3QbX1() As domain.medication
        Return make("M3QbX1", "Ibuprofen sugar-free suspension 100mg/5ml", "Take five ml tds", Nothing, "150", Nothing)
    End Function
    Public Shared Function MCTe9r() As domain.medication
        Return make("MCTe9r", "Amoxycillin sugar free syrup 125mg/5ml", "1x5ml spoon three times a day", Nothing, "150", Nothing)
    End Function
    Public Shared Function MuZRCm() As domain.medication
        ' Quantity is Nothing here, so the serialised quantity comes from CleanText(Nothing).
        Return make("MuZRCm", "Lignocaine injection 1%", "use as directed", "a/d", Nothing, Nothing)
    End Function
    Public Shared Function M35005() As domain.medication
        Return make("M35005", "Mep Ult vapour-per + abs pad adh fil dre 6cmx7cm [MOLNLYCKE]", "use as directed", Nothing, "1", Nothing)
    End Function
    Public Shared Function M14001() As domain.medication
        Return make("M14001", "Salbutamol aerosol inhaler 100mcg/inhalation", "AS/DIREC", Nothing, "2", "OP")
    End Function
    Public Shared Function M40003() As domain.medication
        Return make("M40003", "Beclometasone aerosol inhaler 100micrograms/actuation", "inhale two doses twice daily", Nothing, "1", "OP")
    End Function
    Public Shared Function M34xl6() As domain.medication
        Return make("M34xl6", "Cow & Gate Pepti-Junior Powder", "AS DIR'D", Nothing, "1", "bottle")
    End Function
    Public Shared Function MGGoHj() As domain.medication
        ' Only the name and UOM are set besides the ID. Dosage, abbreviation and quantity are
        ' Nothing.
        Return make("MGGoHj", "Salt's Healthcare Koenig Rutzen Wp Mb Black Rubber Bag", Nothing, Nothing, Nothing, "1 bag")
    End Function
End Class
Public Class medication_issue_list
    Public Shared Function ForPatient(ByVal patient As patient) As domain.medication_issue_list
        Dim hash As Integer = Math.Abs(patient.ID.GetHashCode)
        ' Gives between 0 and 63 issues, one per day from the start date.
        Dim count As Integer = hash Mod 64
        Dim startDate As Date = New Date(1980 + hash Mod 34, (hash Mod 12) + 1, 1)
        Dim medications As domain.medication() = medication.All
        Dim output As New domain.medication_issue_list
        For i As Integer = 1 To count
            Dim current As New medication_issue
            current.Id = String.Format("MI-{0}-{1}", i, patient.ID)
            current.PatientId = patient.ID
            current.IssueDate = startDate.AddDays(i - 1)
            ' The issuer is always the patient's UsualGPId, Nothing if that is unset.
            current.IssuedById = patient.UsualGPId
            ' Issues i and i + 22 in the same list reference the same medication object, so
            ' editing one changes the other.
            current.Medication = medications(i Mod medications.Length)

            output.Add(current)
        Next i
        Return output
    End Function
End Class
Public Class medication_prescription_list
    Public Shared Function ForPatient(ByVal patient As patient) As domain.medication_prescription_list
        Dim hash As Integer = Math.Abs(patient.ID.GetHashCode)
        ' Gives between 0 and 63 prescriptions.
        Dim count As Integer = hash Mod 64
        Dim startDate As Date = New Date(1980 + hash Mod 34, (hash Mod 12) + 1, 1)
        Dim medications As domain.medication() = medication.All
        Dim output As New domain.medication_prescription_list
        For i As Integer = 1 To count
            Dim current As New medication_prescription
            current.Id = String.Format("PR-{0}-{1}", i, patient.ID)
            current.PatientId = patient.ID
            ' Example: i = 12 is divisible by both 6 and 4, so both WrittenById and AuthorisedById
            ' end up Nothing.
            current.WrittenById = patient.UsualGPId
            If i Mod 6 = 0 Then
                current.WrittenById = Nothing
            End If
            current.AuthorisedById = patient.RegisteredWithGPId
            If i Mod 4 = 0 Then
                current.AuthorisedById = Nothing
            End If
            current.DateWritten = startDate.AddDays(i - 1)
            ' Always set equal to DateWritten, so the mock output never has an empty
            ' last_issued_dtg.
            current.DateLastIssued = startDate.AddDays(i - 1)
            ' Unchecked enum casts: Type takes 0..2 and Status takes 0..3.
            current.Type = CType((i Mod 3), IClinicalAPI.PrescriptionType)
            current.Status = CType((i Mod 4), IClinicalAPI.PrescriptionStatus)
            current.Medication = medications(i Mod medications.Length)
            Select Case i Mod 14
                Case 0 To 7
                    current.Duration = Nothing
                Case 8
                    current.Duration = "1 wk"
                Case 9
                    current.Duration = "3 weeks"
                Case 10
                    current.Duration = "6 months"
            End Select
            ' Only i Mod 14 of 8, 9 or 10 gets a duration. Example: i = 22 gives 8, so "1 wk".
            Select Case i Mod 14
                Case 8
                    current.Duration = "1 wk"
                Case 9
                    current.Duration = "3 weeks"
                Case 10
                    current.Duration = "6 months"
                Case Else
                    current.Duration = Nothing
            End Select
            ' Patient text appears only when i Mod 7 is 0, 1 or 2. Otherwise it is Nothing.
            Select Case i Mod 7
                Case 0
                    current.PatientText = "But when I end up in the hay"
                Case 1
                    current.PatientText = "fightin' the system like a true modern day Robin Hood"
                Case 2
                    current.PatientText = "stockade to the Los Angeles"
                Case Else
                    current.PatientText = Nothing
            End Select
            ' Pharmacy text appears only when i Mod 13 is 0, 1 or 2.
            Select Case i Mod 13
                Case 0
                    current.PharmacyText = "flying in to the night"
                Case 1
                    current.PharmacyText = "Sharing everything with fun, that's the way to be. One for all and all for one, Muskehounds are always ready"
                Case 2
                    current.PharmacyText = "Ten years ago a crack commando unit was sent to prison by a military court for a crime they didn't commit"
                Case Else
                    current.PharmacyText = Nothing
            End Select

            output.Add(current)
        Next i
        Return output
    End Function
End Class
Public Class problem_list
    ''' <summary>
    ''' Sixteen titles. Slot 5 is Nothing and slot 6 is empty.
    ''' </summary>
    Private Shared _problemTitles() As String = {"Phaeomycotic brain abscess", "Schistosoma spindale", "Trichinosis", "[X]Other specified protozoal intestinal diseases", "[X]Schistosomiasis,unspecified", Nothing, String.Empty, "Haemorrhagic disorder due to circulating anticoagulants", "Tuberculosis of larynx, trachea & bronchus conf bact/hist'y", "Other severe protein-calorie malnutrition (wt for age < 60%)", "Vit A def.+corneal xerosis/ulc", "Glaucoma ?-anatom.narrow angle", "Pathological # - thoracic vert", "Segmental & somatic dysfunction", "[X]Other deformity of hallux (acquired)", "[X]Spondylopathy in other infectious+parasitic diseases CE"}
    Private Shared _problemTexts() As String = {"Ulysses, Ulysses - Soaring through all the galaxies. In search of Earth, flying in to the night. Ulysses, Ulysses - Fighting evil and tyranny, with all his power, and with all of his might. Ulysses - no-one else can do the things you do. Ulysses - like a bolt of thunder from the blue. Ulysses - always fighting all the evil forces bringing peace and justice to all.", Nothing, Nothing, String.Empty, Nothing, "Children of the sun, see your time has just begun, searching for your ways, through adventures every day. Every day and night, with the condor in flight, with all your friends in tow, you search for the Cities of Gold. Ah-ah-ah-ah-ah... wishing for The Cities of Gold. Ah-ah-ah-ah-ah... some day we will find The Cities of Gold. Do-do-do-do ah-ah-ah, do-do-do-do, Cities of Gold. Do-do-do-do, Cities of Gold. Ah-ah-ah-ah-ah... some day we will find The Cities of Gold.", Nothing, "Knight Rider, a shadowy flight into the dangerous world of a man who does not exist. Michael Knight, a young loner on a crusade to champion the cause of the innocent, the helpless in a world of criminals who operate above the law.", Nothing, String.Empty}
    Public Shared Function ForPatient(ByVal patient As patient) As domain.problem_list
        Dim hash As Integer = Math.Abs(patient.ID.GetHashCode)
        ' The count is at most 15 and i never reaches 16, so i Mod 16 equals i and title slot 0 is
        ' never used.
        Dim count As Integer = hash Mod _problemTitles.Length
        Dim offset As Date = New Date(1980 + hash Mod 34, (hash Mod 12) + 1, 1)
        Dim _staff As domain.staff() = staff.All
        ' Problems on staff slot 3 get no ClinicianId.
        _staff(3) = Nothing
        Dim output As New domain.problem_list
        For i As Integer = 1 To count
            Dim problem As New problem
            problem.Id = String.Format("Px-{0}/{1}", i, patient.ID)
            problem.PatientId = patient.ID
            problem.Title = _problemTitles(i Mod _problemTitles.Length)
            problem.Onset = offset.AddDays(i)
            If _staff(i Mod _staff.Length) IsNot Nothing Then problem.ClinicianId = _staff(i Mod _staff.Length).ID
            ' Texts cycle through ten entries by i Mod 10, with the same Nothing and empty slots
            ' as the allergy texts.
            problem.Text = _problemTexts(i Mod _problemTexts.Length)
            problem.Status = CType(i Mod 3, IClinicalAPI.ProblemStatus)
            If problem.Status = IClinicalAPI.ProblemStatus.Past Then
                ' Example: onset 2012-05-03 with i = 2 gives an end date of 2013-04-03 plus 2
                ' days, which is 2013-04-05. Only problems whose cast status is Past get an
                ' EndDate.
                problem.EndDate = problem.Onset.AddMonths(11).AddDays(i)
            End If
            ' Uses the same i Mod 3 as Status, so status and significance always change together.
            problem.Significance = CType(i Mod 3, IClinicalAPI.ProblemSignificance)
            output.Add(problem)
        Next i
        Return output
    End Function
End Class
End Namespace
