' Calls the page functions through the fixture's late-bound Page object and compares each JSON
' "result" with what the Mock returns when queried directly. Most checks therefore follow the
' Mock's data, except where a count or id is asserted outright. All four classes share one
' ClinicalFixture through the "zallevel" collection, so they run one after another against one
' connection. Calls that change state (revealing a patient, booking, cancelling, arriving,
' attaching, switching the id dialect) leave it changed for later tests unless they restore it.
Imports calvovio.library
Imports Newtonsoft.Json.Linq
Imports zallevel.Tests.ClinicalFixture

' The functions a page calls on zallevelFunctions (HostScript.GetInstance().Current), each
' checked against what the Mock holds. Patient ids are NHS numbers, the default dialect.

<Collection("zallevel")>
Public Class PatientFunctions
    Private ReadOnly f As ClinicalFixture
    Public Sub New(fixture As ClinicalFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub SearchForPatient_returns_the_matches()
        ' The criteria reach the page as JSON text, while the expected side builds the same
        ' criteria as an object to query the Mock.
        Dim r = Result(f.Page.SearchForPatient("{""Surname"":""Hend""}"))
        Dim expected = f.Mock.patient_search(New calvovio.library.domain.patient_search_criteria With {.Surname = "Hend"})
        Assert.Equal(CInt(expected.outcome), CInt(r("outcome")))
        Assert.Equal(expected.matches.Select(Function(p) p.ID), Ids(r("matches"), "ID"))
        ' Pinning the count at two keeps two empty lists from passing as equal.
        Assert.Equal(2, expected.matches.Count)
    End Sub

    <Fact>
    Public Sub FetchPatientByID_returns_the_demographics()
        ' The page is given the patient's number in the default dialect, but its result carries
        ' the Mock's local id M658360, so the function translates between the two.
        Dim expected = f.Mock.patient_demographic("M658360")
        Dim r = Result(f.Page.FetchPatientByID(expected.NHS))
        Assert.Equal("M658360", CStr(r("ID")))
        Assert.Equal(expected.Surname, CStr(r("Surname")))
        ' DOB is nullable on the Mock side, hence .Value; the JSON date is turned back into a Date
        ' with CDate for comparison.
        Assert.Equal(expected.DOB.Value, CDate(r("DOB")))
        Assert.Equal(expected.Addresses(0).PostCode, CStr(r("Addresses")(0)("PostCode")))
    End Sub

    <Fact>
    Public Sub RevealPatient_makes_it_the_current_patient()
        ' PressOk starts polling before the call because the call shows a box titled
        ' "Information". It polls 200 times at 50 ms, so box.Result is False if no such box
        ' appears within about 10 seconds.
        Dim box = PressOk("Information")
        f.Page.RevealPatient(f.Mock.patient_demographic("F119596").NHS).Wait()
        Assert.True(box.Result)
        ' Three views of the current patient must agree: the Mock's own, the page's id, and the ID
        ' inside the page's patient record.
        Assert.Equal("F119596", f.Mock.patient_getcurrent())
        Assert.Equal("F119596", CStr(Result(f.Page.GetCurrentPatientId())))
        Assert.Equal("F119596", CStr(Result(f.Page.currentPatient())("ID")))
    End Sub
End Class

<Collection("zallevel")>
Public Class AttachmentFunctions
    Private ReadOnly f As ClinicalFixture
    Private ReadOnly nhs As String
    Public Sub New(fixture As ClinicalFixture)
        f = fixture
        ' The patient's number is looked up once here; direct Mock queries keep using the local id
        ' B637074.
        nhs = f.Mock.patient_demographic("B637074").NHS
    End Sub

    Private Function Params(extra As String) As String
        ' Builds the attachment JSON with a fixed patient, staff, date and title. extra must begin
        ' with a comma: for example, ,"Name":"x.txt" yields ...,"Title":"Letter","Name":"x.txt"}.
        Return "{""PatientId"":""" & nhs & """,""StaffId"":""GP945309"",""DateAttached"":""2024-03-05T09:30:00"",""Title"":""Letter""" & extra & "}"
    End Function

    Private Shared Function Base64(s As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(s))
    End Function

    ''' <summary>The Mock's listing entry for the attachment, and the page's for it.</summary>
    Private Function Listed(id As String) As Tuple(Of calvovio.library.domain.patient_attachment_download, JToken)
        ' Both listings start from 2024-01-01, before the DateAttached used in Params, so a fresh
        ' attachment is included. Single fails if the id is missing or appears twice.
        Dim page = Result(f.Page.PatientAttachmentList(nhs, "2024-01-01"))
        Return Tuple.Create(f.Mock.patient_attachments("B637074", New Date(2024, 1, 1)).Single(Function(a) a.Id = id),
                            page.Single(Function(a) CStr(a("Id")) = id))
    End Function

    <Fact>
    Public Sub Attach_then_list_and_fetch()
        Dim id = CStr(Result(f.Page.Attach(Params(",""Name"":""letter.txt"",""Data"":""" & Base64("Dear GP") & """"))))
        Dim l = Listed(id)
        Assert.Equal("letter.txt", l.Item1.FileName)
        Assert.Equal(l.Item1.FileName, CStr(l.Item2("FileName")))
        ' FileSize counts decoded bytes: "Dear GP" is 7 UTF-8 bytes, while its base64 text is 12
        ' characters.
        Assert.Equal("7", CStr(l.Item2("FileSize")))
        Dim data = Result(f.Page.FetchPatientAttachment(nhs, id))
        Assert.Equal("letter.txt", CStr(data("Name")))
        Assert.Equal(Base64("Dear GP"), CStr(data("Data")))
        ' The Mock holds raw bytes while the page returns base64, so the page's text is decoded
        ' before the comparison.
        Assert.Equal(f.Mock.patient_attachment("B637074", id).Data, Convert.FromBase64String(CStr(data("Data"))))
    End Sub

    <Fact>
    Public Sub AttachMultiple_keeps_the_first_file()
        Dim files = ",""Attachments"":[{""Name"":""a.txt"",""Data"":""" & Base64("one") & """},{""Name"":""b.txt"",""Data"":""" & Base64("two") & """}]"
        ' The second argument is an empty JSON array. Only a.txt ends up stored, as both the
        ' listing and the fetched data show.
        Dim id = CStr(Result(f.Page.AttachMultiple(Params(files), "[]")))
        Dim l = Listed(id)
        Assert.Equal("a.txt", CStr(l.Item2("FileName")))
        Assert.Equal(Base64("one"), CStr(Result(f.Page.FetchPatientAttachment(nhs, id))("Data")))
    End Sub

    <Fact>
    Public Sub AttachWithCodes_stores_the_codes()
        ' DataValue in the request comes back in the listing as the first entry of
        ' CodedDataValues.
        Dim codes = "[{""CodeScheme"":""READ"",""CodeValue"":""22K.."",""CodeTerm"":""Body Mass Index"",""DataValue"":{""Value"":""24"",""UOM"":""kg/m2""}}]"
        Dim id = CStr(Result(f.Page.AttachWithCodes(Params(",""Name"":""bmi.txt"",""Data"":""" & Base64("bmi") & """"), codes)))
        Dim l = Listed(id)
        Assert.Equal("22K..", l.Item1.Coding.Single().CodeValue)
        Assert.Equal("22K..", CStr(l.Item2("Coding")(0)("CodeValue")))
        Assert.Equal("24", CStr(l.Item2("Coding")(0)("CodedDataValues")(0)("Value")))
    End Sub

    <Fact>
    Public Sub AttachWithUrls_attaches_without_a_file()
        Dim urls = ",""Urls"":[{""Url"":""https://results.example/1"",""Comments"":""result""}]"
        Dim id = CStr(Result(f.Page.AttachWithUrls(Params(urls), "[]")))
        Dim l = Listed(id)
        ' With only URLs there is no file, so FileName is Nothing on the Mock side and a JSON null
        ' token on the page side.
        Assert.Null(l.Item1.FileName)
        Assert.Equal(JTokenType.Null, l.Item2("FileName").Type)
    End Sub

    <Fact>
    Public Sub Attach_BP_demo_stores_the_reading()
        ' The two readings become two coded values in order, read back as the strings "120" and
        ' "80".
        Dim id = CStr(Result(f.Page.Attach_BP_demo(Params(",""Systolic"":120,""Diastolic"":80"))))
        Dim values = Listed(id).Item2("Coding")(0)("CodedDataValues")
        Assert.Equal({"120", "80"}, values.Select(Function(v) CStr(v("Value"))))
    End Sub
End Class

<Collection("zallevel")>
Public Class AppointmentFunctions
    Private ReadOnly f As ClinicalFixture
    ''' <summary>
    ''' The page takes dates as sortable "s" strings (yyyy-MM-ddTHH:mm:ss), while the Mock is
    ''' queried with the Date values themselves.
    ''' </summary>
    Private ReadOnly today As String = Date.Today.ToString("s")
    Private ReadOnly tomorrow As String = Date.Today.AddDays(1).ToString("s")
    Public Sub New(fixture As ClinicalFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub GetBookedAppointments_returns_the_booked_slots()
        ' The page takes the two values as strings and the Mock as integers. The count of 180
        ' keeps two empty lists from passing as equal.
        Dim r = Result(f.Page.GetBookedAppointments("1440", "1440"))
        Dim expected = f.Mock.get_booked_appointments(1440, 1440)
        Assert.Equal(expected.Select(Function(a) a.Id), Ids(r("Appointments")))
        Assert.Equal(180, expected.Count)
    End Sub

    <Fact>
    Public Sub PatientAppointments_returns_the_patients_slots()
        Dim r = Result(f.Page.PatientAppointments(f.Mock.patient_demographic("L122321").NHS, today, tomorrow))
        Assert.Equal(f.Mock.patient_appointments("L122321", Date.Today, Date.Today.AddDays(1)).Select(Function(a) a.Id), Ids(r("Appointments")))
    End Sub

    <Fact>
    Public Sub GetStaffArrivedAppointments_returns_the_staff_members_slots()
        Dim r = Result(f.Page.GetStaffArrivedAppointments(today, tomorrow, "GP89412"))
        Dim expected = f.Mock.staff_appointments(Date.Today, Date.Today.AddDays(1), "GP89412")
        Assert.Equal(expected.Select(Function(a) a.Id), Ids(r("Appointments")))
        Assert.NotEmpty(expected)
    End Sub

    <Fact>
    Public Sub Available_appointments_plain_paginated_and_counted()
        ' The plain, paginated and counting functions must all agree with the Mock's 60 open slots
        ' for today to tomorrow. The paginated call, given a one-element JSON array as its third
        ' argument, still returns the whole list.
        Dim expected = f.Mock.get_appointment_slots(Date.Today, Date.Today.AddDays(1)).Select(Function(a) a.Id).ToArray()
        Assert.Equal(60, expected.Length)
        Assert.Equal(expected, Ids(Result(f.Page.GetAvailableAppointments(today, tomorrow))("Appointments")))
        Assert.Equal(expected, Ids(Result(f.Page.PaginatedGetAvailableAppointments(today, tomorrow, "[""ST101""]"))("Appointments")))
        Assert.Equal(expected.Length, CInt(Result(f.Page.CountAvailableAppointments(today, tomorrow))))
    End Sub

    <Fact>
    Public Sub Book_cancel_and_arrive_return_the_appointment_id()
        Dim nhs = f.Mock.patient_demographic("L122321").NHS
        ' The first open slot today and the first booked one give known ids, and each page call
        ' must return the id it acted on.
        Dim open = f.Mock.get_appointment_slots(Date.Today, Date.Today).First().Id
        Dim booked = f.Mock.get_booked_appointments(1440, 1440).First().Id
        Assert.Equal(open, CStr(Result(f.Page.BookAppointment(nhs, "GP945309", open, today))))
        Assert.Equal(booked, CStr(Result(f.Page.CancelAppointment(nhs, booked))))
        ' Passing the local id where the default dialect expects the patient's number must make
        ' the cancel fail.
        Assert.ThrowsAny(Of Exception)(Function() Result(f.Page.CancelAppointment("L122321", booked)))
        Assert.Equal(booked, CStr(Result(f.Page.ArrivePatient(nhs, booked))))
        ' Arriving on the slot this test has just booked is expected to fail, while the earlier
        ' booked slot is arrived successfully after its cancel.
        Assert.ThrowsAny(Of Exception)(Function() Result(f.Page.ArrivePatient(nhs, open)))
    End Sub

    <Fact>
    Public Sub Owners_slot_types_and_locations()
        Dim api As IClinicalAPI = f.Mock
        Assert.Equal(api.appointment_owners.Select(Function(o) o.Id), Ids(Result(f.Page.AppointmentOwners())))
        Assert.Equal(api.appointment_slot_types.Select(Function(t) t.Id), Ids(Result(f.Page.AppointmentSlotTypes())("SlotTypes")))
        Assert.Equal(api.locations.Select(Function(s) s.Id), Ids(Result(f.Page.GetLocations())))
        Assert.NotEmpty(api.locations)
    End Sub
End Class

<Collection("zallevel")>
Public Class PracticeAndStatusFunctions
    Private ReadOnly f As ClinicalFixture
    Public Sub New(fixture As ClinicalFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub currentOrganisation_currentStaff_and_StaffList()
        ' GP945309 is the current staff member, the same id the attachment tests send as StaffId.
        Assert.Equal(f.Mock.primary_organisation().ID, CStr(Result(f.Page.currentOrganisation())("ID")))
        Assert.Equal("GP945309", CStr(Result(f.Page.currentStaff())("ID")))
        Assert.Equal(f.Mock.staff_list().Select(Function(s) s.ID), Ids(Result(f.Page.StaffList())("Staff"), "ID"))
    End Sub

    <Fact>
    Public Sub Clinical_status_and_connected()
        ' The fixture's constructor has already waited for IsClinicalConnected(True), so the
        ' status reads Connected here.
        Assert.Equal("Connected", CStr(Result(f.Page.GetClinicalConnectionStatus())))
        Assert.True(CBool(Result(f.Page.IsClinicalConnected(True))))
    End Sub

    <Fact>
    Public Sub PatientIdDialect_localId_takes_local_ids()
        ' The dialect belongs to the shared page object, so the Finally block puts NHSNumber back
        ' for the later tests that pass numbers.
        Assert.Equal(HostScriptv1.PatientIdDialects.NHSNumber, f.Page.GetPatientIdDialect())
        Try
            f.Page.SetPatientIdDialect(HostScriptv1.PatientIdDialects.localId)
            Assert.Equal(HostScriptv1.PatientIdDialects.localId, f.Page.GetPatientIdDialect())
            ' In the localId dialect, the Mock's own id is accepted directly and returned
            ' unchanged.
            Assert.Equal("G444541", CStr(Result(f.Page.FetchPatientByID("G444541"))("ID")))
        Finally
            f.Page.SetPatientIdDialect(HostScriptv1.PatientIdDialects.NHSNumber)
        End Try
    End Sub

    <Fact>
    Public Sub Log_writes_to_the_HostScript_trace()
        Dim written As New IO.StringWriter()
        Dim source = MyTrace.HostScript()
        ' Level All plus a named listener make sure the page's message reaches the StringWriter.
        ' The listener is removed by name afterwards so later traces stop writing into it.
        source.Switch.Level = Diagnostics.SourceLevels.All
        source.Listeners.Add(New Diagnostics.TextWriterTraceListener(written) With {.Name = "test"})
        Try
            f.Page.Log("page says hello").Wait()
            ' Flush pushes any buffered listener output through before the text is read.
            source.Flush()
            Assert.Contains("page says hello", written.ToString())
        Finally
            source.Listeners.Remove("test")
        End Try
    End Sub

    <Fact>
    Public Sub SpawnNotification_without_a_notifier_is_ignored()
        ' The fixture sets up no notifier, so the request is answered with "ignored".
        Assert.Equal("ignored", CStr(Result(f.Page.SpawnNotification("{""id"":""n1"",""title"":""Results"",""text"":""New results""}"))))
    End Sub
End Class
