/*
 * Models clinic scheduling and patient records and writes them out as XML through a
 * caller-supplied XmlWriter. Each type writes its own element and hands nested objects to their
 * own ToXML: a slot embeds its patient's demographics, an attachment embeds its coding_list, and
 * each code embeds its values. The list classes wrap their items in a container element and offer
 * a string overload that returns a fragment with no XML declaration. Clone methods fill an
 * existing target rather than returning a new object; some members are copied into fresh
 * containers and others are shared by reference. The writer belongs to the caller and stays open,
 * except inside the string overloads, which create and close their own.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace calvovio.library.domain
{
	public class clinic_type
	{
		private string _id;
		private string _description;
		public clinic_type()
		{
		}

		public string Id {
    get {
      return _id;
    }
    set {
      _id = value;
    }
  }
		public string Description {
    get {
      return _description;
    }
    set {
      _description = value;
    }
  }

		/// <summary>
		/// Writes a clinic_type element with an id child, plus a description child only when the
		/// description is not null. A null id still yields an empty id element, because
		/// XmlWriter.WriteElementString writes an empty element for a null value. Readers can
		/// therefore rely on id being present but not description. An empty-string description is
		/// written as an empty element, unlike null.
		/// </summary>
		public virtual void ToXML(XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement("clinic_type");
			writer2.WriteElementString("id", this._id);
			if (this._description != null) {
				writer2.WriteElementString("description", this._description);
			}
			writer2.WriteEndElement();
			writer2 = null;
		}

		/// <summary>
		/// Copies into a caller-supplied instance instead of returning a new one, so the target
		/// keeps its identity; both members are strings and are simply reassigned.
		/// </summary>
		public void Clone(clinic_type target)
		{
			if (target == null) {
				throw new ArgumentNullException("target");
			}
			target.Id = this.Id;
			target.Description = this.Description;
		}
	}

	/// <summary>
	/// XML form is a patient_attachment_download_list element holding one attachment element per
	/// item, in list order; an empty list gives only the empty wrapper.
	/// </summary>
	public class patient_attachment_download_list : List<patient_attachment_download>
	{
		public patient_attachment_download_list()
		{
		}
		/// <summary>
		/// OmitXmlDeclaration makes the result start at the list element, so it can be embedded in
		/// another document. Closing the writer before reading the StringBuilder flushes buffered
		/// output; reading it earlier could return a truncated string.
		/// </summary>
		public string ToXML ()
		{
			StringBuilder stringBuilder = new StringBuilder ();
			XmlWriterSettings settings = new XmlWriterSettings ();
			settings.OmitXmlDeclaration = true;
			using (XmlWriter tempWriter = XmlWriter.Create (stringBuilder, settings)) {
				this.ToXML (tempWriter);
				tempWriter.Close ();
			}

			return stringBuilder.ToString ();
		}


		/// <summary>
		/// Leaves the caller's writer open so the list can sit in the middle of a larger document;
		/// each item writes its own complete attachment element.
		/// </summary>
		public void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement ("patient_attachment_download_list");
			using (List<patient_attachment_download>.Enumerator enum_ = this.GetEnumerator ()) {
				while (enum_.MoveNext ()) {
					enum_.Current.ToXML (writer);
				}
			}
			writer2.WriteEndElement ();
			writer2 = null;
		}
	}

	public class patient_attachment_download
	{
		private string _id;
		private DateTime _dateAttached;
		private string _filename;
		private string _filesize;
		private string _comments;
	  private coded_data_list _coding;
		private string _staffId;
		private string _staffGUID;
		public patient_attachment_download ()
		{
			// _coding is created here and has no public setter, so Coding is never null for
			// instances built by this constructor; callers add codes to the returned list.
			this._coding = new coded_data_list ();
		}

		public string Id {
			get {
				return this._id;
			}
			set {
				this._id = value;
			}
		}
		public DateTime DateAttached {
			get {
				return this._dateAttached;
			}
			set {
				this._dateAttached = value;
			}
		}
		public string FileName {
			get {
				return this._filename;
			}
			set {
				this._filename = value;
			}
		}
		public string FileSize {
			get {
				return this._filesize;
			}
			set {
				this._filesize = value;
			}
		}
		public string Comments {
			get {
				return this._comments;
			}
			set {
				this._comments = value;
			}
		}
    public coded_data_list Coding { get { return _coding; } }
		public string StaffId {
			get {
				return this._staffId;
			}
			set {
				this._staffId = value;
			}
		}
		public string StaffGUID {
			get {
				return this._staffGUID;
			}
			set {
				this._staffGUID = value;
			}
		}

		/// <summary>
		/// Children always appear in this order. document_id is written as stored, and dtg comes
		/// from the Visual Basic Conversions.ToString rather than an explicit pattern. The other
		/// text fields pass through ModCALVOVIO.CleanText. The coding_list is written only when at
		/// least one code exists, so an attachment without codes has no coding_list element at all.
		/// </summary>
		public virtual void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			writer.WriteStartElement ("attachment");
			writer.WriteElementString ("document_id", this._id);
			writer.WriteElementString ("dtg", Conversions.ToString (this._dateAttached));
			writer.WriteElementString ("filename", ModCALVOVIO.CleanText (this._filename));
			writer.WriteElementString ("filesize", ModCALVOVIO.CleanText (this._filesize));
			writer.WriteElementString ("comments", ModCALVOVIO.CleanText (this._comments));
      writer.WriteElementString("staff_id", ModCALVOVIO.CleanText(this._staffId));
			writer.WriteElementString ("staff_guid", ModCALVOVIO.CleanText (this._staffGUID));
			if (this._coding.Count > 0) {
				this._coding.ToXML (writer);
			}
			writer.WriteEndElement ();
		}

		/// <summary>
		/// The target gets a fresh coded_data_list built from this one's items, so adding or
		/// removing codes on either object afterwards does not affect the other. The coded_data
		/// items themselves are the same instances, so editing one code's fields is seen by both.
		/// </summary>
		public void Clone(patient_attachment_download target)
		{
			if (target == null) {
				throw new ArgumentNullException("target");
			}
			target.Id = this.Id;
			target.DateAttached = this.DateAttached;
			target.FileName = this.FileName;
			target.FileSize = this.FileSize;
			target.Comments = this.Comments;
      target._coding = new coded_data_list(this.Coding);
			target.StaffId = this.StaffId;
			target.StaffGUID = this.StaffGUID;
		}
	}

	public class patient_demographics
	{
		private string _ID;
		private string _NhsNumber;
		private string _title;
		private string _forename;
		private string _middlenames;
		private string _surname;
		private string _KnownAs;
		private string _sex;
		/// <summary>
		/// Nullable, so an unset date of birth is distinct from any real DateTime; ToXML writes
		/// that case as an empty dob element.
		/// </summary>
		private DateTime? _dob;
		public patient_demographics ()
		{
		}

		public string ID {
			get {
				return this._ID;
			}
			set {
				this._ID = value;
			}
		}
		public string NhsNumber {
			get {
				return this._NhsNumber;
			}
			set {
				this._NhsNumber = value;
			}
		}
		public string Title {
			get {
				return this._title;
			}
			set {
				this._title = value;
			}
		}
		public string Forename {
			get {
				return this._forename;
			}
			set {
				this._forename = value;
			}
		}
		public string Middlenames {
			get {
				return this._middlenames;
			}
			set {
				this._middlenames = value;
			}
		}
		public string Surname {
			get {
				return this._surname;
			}
			set {
				this._surname = value;
			}
		}
		public string KnownAs {
			get {
				return this._KnownAs;
			}
			set {
				this._KnownAs = value;
			}
		}
		public string Sex {
			get {
				return this._sex;
			}
			set {
				this._sex = value;
			}
		}
		public DateTime? DOB {
			get {
				return this._dob;
			}
			set {
				this._dob = value;
			}
		}

		/// <summary>
		/// ID, NhsNumber and KnownAs are not written here. Name fields pass through CleanText,
		/// while sex is written as stored. dob always appears, as yyyy-MM-dd when set and empty
		/// when not, so readers can always find the element.
		/// </summary>
		public virtual void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			writer.WriteStartElement ("demographics");
			writer.WriteElementString ("title", ModCALVOVIO.CleanText (this._title));
			writer.WriteElementString ("forename", ModCALVOVIO.CleanText (this._forename));
			writer.WriteElementString ("middlenames", ModCALVOVIO.CleanText (this._middlenames));
			writer.WriteElementString ("surname", ModCALVOVIO.CleanText (this._surname));
			writer.WriteElementString ("sex", this._sex);
		  if (this._dob.HasValue) {
		    writer.WriteElementString ("dob", this._dob.Value.ToString ("yyyy-MM-dd"));
		  } else {
		    writer.WriteElementString ("dob", string.Empty);
		  }
      writer.WriteEndElement ();
    }
	}

	/// <summary>
	/// Plain holder with no XML form or Clone; Name is typed object, so callers must cast whatever
	/// was stored in it.
	/// </summary>
	public class site
	{
		private string _LocalId;
		private string _Id;
		private object _Name;
		public site ()
		{
		}
		public string LocalId {
			get {
				return this._LocalId;
			}
			set {
				this._LocalId = value;
			}
		}
		public string Id {
			get {
				return this._Id;
			}
			set {
				this._Id = value;
			}
		}
		public object Name {
			get {
				return this._Name;
			}
			set {
				this._Name = value;
			}
		}
	}

	public class appointment_slot_type
	{
		private string _id;
		private string _description;
		public appointment_slot_type()
		{
		}

		public string Id {
    get {
      return _id;
    }
    set {
      _id = value;
    }
  }
		public string Description {
    get {
      return _description;
    }
    set {
      _description = value;
    }
  }

		/// <summary>
		/// Same rules as clinic_type with a different element name: id is always written, even
		/// empty, and description only when it is not null.
		/// </summary>
		public virtual void ToXML(XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement("appointment_slot_type");
			writer2.WriteElementString("id", this._id);
			if (this._description != null) {
				writer2.WriteElementString("description", this._description);
			}
			writer2.WriteEndElement();
			writer2 = null;
		}

		/// <summary>
		/// Copies both strings into an existing target.
		/// </summary>
		public void Clone(appointment_slot_type target)
		{
			if (target == null) {
				throw new ArgumentNullException("target");
			}
			target.Id = this.Id;
			target.Description = this.Description;
		}
	}

	public class appointment_slot
	{
		private string _id;
		private patient_demographics _patient;
		private DateTime _startTime;
		private int? _duration;
		private string _TypeId;
		private string _type;
		private string _SiteId;
		private string _site;
		private string _SessionId;
		private string _session;
		private List<string> _sessionHolders;
		/// <summary>
		/// Never set in the constructor, so a new slot reports NotKnown, the enum member with value
		/// 0, until a status is assigned.
		/// </summary>
		private SlotStatus _status;
		private string _waitingAreaId;
		private string _consultingRoomId;
		private Dictionary<string, string> _notes;
		private DateTime? _arrivalTime;
		private DateTime? _departureTime;
		private string _consultingStaffId;
		private staff _ConsultingStaff;
		private bool? _IsTelephoneAppointment;
		private bool? _IsVideoAppointment;
		private bool? _PreventSelfCheckIn;
		/// <summary>
		/// Both collections start empty here. Their setters accept null, but ToXML and Clone
		/// enumerate them, so they must be non-null when those methods run.
		/// </summary>
		public appointment_slot()
		{
			this._sessionHolders = new List<string>();
			this._notes = new Dictionary<string, string>();
		}

		public string Id {
    get {
      return _id;
    }
    set {
      _id = value;
    }
  }
		public patient_demographics Patient {
    get {
      return _patient;
    }
    set {
      _patient = value;
    }
  }
		public DateTime StartTime {
    get {
      return _startTime;
    }
    set {
      _startTime = value;
    }
  }
		public int? Duration {
    get {
      return _duration;
    }
    set {
      _duration = value;
    }
  }
		public string TypeId {
			get {
				return _TypeId;
			}
			set {
				_TypeId = value;
			}
		}
    public string Type
    {
      get
      {
        return _type;
      }
      set
      {
        _type = value;
      }
    }
		public string SiteId {
			get {
				return this._SiteId;
			}
			set {
				this._SiteId = value;
			}
		}
    public string Site
    {
      get
      {
        return _site;
      }
      set
      {
        _site = value;
      }
    }
		public string SessionId {
			get {
				return this._SessionId;
			}
			set {
				this._SessionId = value;
			}
		}
    public string Session
    {
      get
      {
        return _session;
      }
      set
      {
        _session = value;
      }
    }
    public List<string> SessionHolders
    {
      get
      {
        return _sessionHolders;
      }
      set
      {
        _sessionHolders = value;
      }
    }
    public SlotStatus Status
    {
      get
      {
        return _status;
      }
      set
      {
        _status = value;
      }
    }
    public string WaitingAreaId
    {
      get
      {
        return _waitingAreaId;
      }
      set
      {
        _waitingAreaId = value;
      }
    }
    public string ConsultingRoomId
    {
      get
      {
        return _consultingRoomId;
      }
      set
      {
        _consultingRoomId = value;
      }
    }
		public Dictionary<string, string> Notes {
    get {
      return _notes;
    }
    set {
      _notes = value;
    }
  }
		public DateTime? ArrivalTime {
    get {
      return _arrivalTime;
    }
    set {
      _arrivalTime = value;
    }
  }
		public DateTime? DepartureTime {
    get {
      return _departureTime;
    }
    set {
      _departureTime = value;
    }
  }
		public string ConsultingStaffId {
			get {
				return this._consultingStaffId;
			}
			set {
				this._consultingStaffId = value;
			}
		}
		public staff ConsultingStaff {
			get {
				return this._ConsultingStaff;
			}
			set {
				this._ConsultingStaff = value;
			}
		}
		public bool? IsTelephoneAppointment {
			get {
				return this._IsTelephoneAppointment;
			}
			set {
				this._IsTelephoneAppointment = value;
			}
		}
		public bool? IsVideoAppointment {
			get {
				return this._IsVideoAppointment;
			}
			set {
				this._IsVideoAppointment = value;
			}
		}
		public bool? PreventSelfCheckIn {
			get {
				return this._PreventSelfCheckIn;
			}
			set {
				this._PreventSelfCheckIn = value;
			}
		}

		/// <summary>
		/// Child order is fixed: id, then demographics if a patient is set, then startTime and
		/// duration if set. Type, site, session, session_holders and status follow, then the
		/// optional waiting area and consulting room ids. note_list comes next, then the optional
		/// arrival time, departure time and consulting_staff_id. Null type, site and session
		/// strings produce empty elements rather than being skipped.
		/// </summary>
		public virtual void ToXML(XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement("appointment_slot");
			writer2.WriteElementString("id", this._id);
			if (this._patient != null) {
				this._patient.ToXML(writer);
			}
			// Invariant culture with a 24-hour HH pattern keeps the text identical whatever the
			// machine's locale; arrival and departure times use the same pattern.
			writer2.WriteElementString("startTime", this._startTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
			if (this._duration.HasValue) {
				// A Duration of 15 is written as the text 15; a null Duration leaves the element
				// out entirely.
				writer2.WriteElementString("duration", Conversions.ToString(this._duration.Value));
			}
			writer2.WriteElementString("type", this._type);
			writer2.WriteElementString("site", this._site);
      writer2.WriteElementString("session", this._session);
      // session_holders is always present, and with no holders it is an empty element; each holder
      // string becomes a staff child, in list order.
      writer2.WriteStartElement("session_holders");
      using (List<string>.Enumerator enumerator = this._sessionHolders.GetEnumerator())
        while (enumerator.MoveNext())
        {
          string current = enumerator.Current;
          writer2.WriteElementString("staff", current);
        }
      writer2.WriteEndElement();
			// Enum ToString gives the member name, so BeingSeen is written as BeingSeen and a slot
			// never assigned a status writes NotKnown.
			writer2.WriteElementString("status", _status.ToString());
			if (this._waitingAreaId != null) {
				writer2.WriteElementString("waiting_area_id", this._waitingAreaId);
			}
			if (this._consultingRoomId != null) {
				writer2.WriteElementString("consulting_room_id", this._consultingRoomId);
			}
			// Each note becomes a note element with the dictionary key in its context attribute
			// and the cleaned value as text. A null value leaves a note with only the attribute.
			// Notes follow dictionary enumeration order, which is not sorted.
			writer2.WriteStartElement("note_list");
			using (Dictionary<string, string>.Enumerator enumerator2 = this._notes.GetEnumerator()) {
				while (enumerator2.MoveNext()) {
					KeyValuePair<string, string> keyValuePair = enumerator2.Current;
					writer2.WriteStartElement("note");
					writer2.WriteAttributeString("context", keyValuePair.Key);
					if (keyValuePair.Value != null) {
						writer2.WriteValue(ModCALVOVIO.CleanText(keyValuePair.Value));
					}
					writer2.WriteEndElement();
				}
			}
			writer2.WriteEndElement();
			if (this._arrivalTime.HasValue) {
				writer2.WriteElementString("arrival_time", this._arrivalTime.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
			}
			if (this._departureTime.HasValue) {
				writer2.WriteElementString("departure_time", this._departureTime.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
			}
			if (this._consultingStaffId != null) {
				writer2.WriteElementString("consulting_staff_id", this._consultingStaffId);
			}
			writer2.WriteEndElement();
			writer2 = null;
		}

		/// <summary>
		/// Fills an existing target. Session holders are appended to whatever the target already
		/// holds. Notes go in with Dictionary.Add, which throws ArgumentException if the target
		/// already has one of the same keys, so the target should normally be freshly constructed.
		/// </summary>
		public void Clone(appointment_slot target)
		{
			if (target == null) {
				throw new ArgumentNullException("target");
			}
			target.Id = this.Id;
			// Assigns the same patient_demographics object, so both slots share it and an edit
			// through one is seen by the other.
			target.Patient = this.Patient;
			target.StartTime = this.StartTime;
			target.Duration = this.Duration;
			target.Type = this.Type;
			target.Site = this.Site;
			target.Session = this.Session;
			target.SessionHolders.AddRange(this.SessionHolders);
			target.Status = this.Status;
			target.WaitingAreaId = this.WaitingAreaId;
			target.ConsultingRoomId = this.ConsultingRoomId;
			using (Dictionary<string, string>.Enumerator enum_ = this.Notes.GetEnumerator()) {
				while (enum_.MoveNext()) {
					KeyValuePair<string, string> current = enum_.Current;
					target.Notes.Add(current.Key, current.Value);
				}
			}
			target.ArrivalTime = this.ArrivalTime;
			target.DepartureTime = this.DepartureTime;
			target.ConsultingStaffId = this.ConsultingStaffId;
			target.IsTelephoneAppointment = this.IsTelephoneAppointment;
			target.IsVideoAppointment = this.IsVideoAppointment;
			target.PreventSelfCheckIn = this.PreventSelfCheckIn;
		}

    /// <summary>
    /// Written into XML by member name, so renaming a member changes the status text readers see;
    /// NotKnown is 0 and therefore the default.
    /// </summary>
    public enum SlotStatus
    {
      NotKnown,
      Available,
      Unavailable,
      Booked,
      Waiting,
      BeingSeen,
      Left,
      WalkedOut,
      Cancelled,
      DNA
    }
	}

	/// <summary>
	/// Same wrapping pattern as patient_attachment_download_list, with a clinic_type_list root
	/// holding one clinic_type element per item.
	/// </summary>
	public class clinic_type_list : List<clinic_type>
	{
		public clinic_type_list()
		{
		}
		public string ToXML ()
		{
			StringBuilder stringBuilder = new StringBuilder ();
			XmlWriterSettings settings = new XmlWriterSettings ();
			settings.OmitXmlDeclaration = true;
			using (XmlWriter tempWriter = XmlWriter.Create (stringBuilder, settings)) {
				this.ToXML (tempWriter);
				tempWriter.Close ();
			}

			return stringBuilder.ToString ();
		}


		public void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement ("clinic_type_list");
			using (List<clinic_type>.Enumerator enum_ = this.GetEnumerator ()) {
				while (enum_.MoveNext ()) {
					enum_.Current.ToXML (writer);
				}
			}
			writer2.WriteEndElement ();
			writer2 = null;
		}
	}

	public class site_list : List<site>
	{
	}

	/// <summary>
	/// ComVisible(true) exposes this class to COM clients, so its public members form part of that
	/// interface as well as the .NET one.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class coded_data
	{
    private DateTime? _assignedDate;
		private string _codeValue;
		private string _codeScheme;
		private string _codeDescriptionId;
		private string _codeTerm;
		private string _extension;
	  private string _FreeText;
	  private string _Units;
	  private string _Value;
	  private string _Description;
	  private coded_data_value_list _codedDataValues;

    public DateTime? AssignedDate { get { return _assignedDate; } set { _assignedDate = value; } }
    public string CodeValue { get { return _codeValue; } set { _codeValue = value; } }
    public string CodeScheme { get { return _codeScheme; } set { _codeScheme = value; } }
    public string CodeDescriptionId { get { return _codeDescriptionId; } set { _codeDescriptionId = value; } }
    public string CodeTerm { get { return _codeTerm; } set { _codeTerm = value; } }
    public string Extension { get { return _extension; } set { _extension = value; } }
	  public string FreeText { get { return _FreeText; } set { _FreeText = value; } }
	  public string Units { get { return _Units; } set { _Units = value; } }
	  public string Value { get { return _Value; } set { _Value = value; } }
	  public string Description { get { return _Description; } set { _Description = value; } }
	  
    public coded_data_value_list CodedDataValues { get { return _codedDataValues; } }

		public coded_data()
		{
		  // Both constructors create the values list and it has no setter, so CodedDataValues is
		  // never null; Clone clears and refills it rather than replacing it.
		  _codedDataValues = new coded_data_value_list();
		}
    /// <summary>
    /// Builds a code from a ModCALVOVIO.defCode by copying its scheme, term, code and description
    /// id. Assigned date, extension and the free-text fields stay null.
    /// </summary>
    internal coded_data(ModCALVOVIO.defCode c)
    {
      _codedDataValues = new coded_data_value_list();
      _codeScheme = c.Scheme;
      _codeTerm = c.Term;
      _codeValue = c.Code;
      _codeDescriptionId = c.DescriptionId;
    }

		/// <summary>
		/// The caller chooses the element name, so the same code can appear under any tag. An empty
		/// name is rejected with ArgumentNullException, just as null is. code, scheme, term and
		/// description_id are always present. assigned_dtg, extension and the values block appear
		/// only when set or non-empty. FreeText, Units, Value and Description are not written here.
		/// </summary>
		public void ToXML(XmlWriter writer, string elementName)
		{
			if (writer == null) {
				throw new ArgumentNullException("writer");
			}
			if (string.IsNullOrEmpty(elementName)) {
				throw new ArgumentNullException("elementName");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement(elementName);
			writer2.WriteElementString("code", _codeValue);
			writer2.WriteElementString("scheme", _codeScheme);
			writer2.WriteElementString("term", ModCALVOVIO.CleanText(_codeTerm));
			writer2.WriteElementString("description_id", _codeDescriptionId);
			if (this._assignedDate.HasValue) {
				writer2.WriteElementString("assigned_dtg", this._assignedDate.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
			}
			if (this._extension != null) {
				writer2.WriteElementString("extension", ModCALVOVIO.CleanText(_extension));
			}
			if (this._codedDataValues.Count > 0) {
        _codedDataValues.ToXML(writer);
			}
			writer2.WriteEndElement();
			writer2 = null;
		}

		/// <summary>
		/// Uses the element name coding, which is what coded_data_list and
		/// patient_attachment_download produce when they nest codes.
		/// </summary>
		public void ToXML(XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException("writer");
			}
			this.ToXML(writer, "coding");
		}
    
    /// <summary>
    /// The target's values list is cleared first, so it ends with exactly this code's values, but
    /// the coded_data_value objects are shared rather than copied. FreeText, Units, Value and
    /// Description keep whatever the target already had.
    /// </summary>
    public void Clone(coded_data target)
    {
      if (target == null)
      {
        throw new ArgumentNullException("target");
      }
      target.AssignedDate = this.AssignedDate;
      target.CodeValue = this.CodeValue;
      target.CodeScheme = this.CodeScheme;
      target.CodeTerm = this.CodeTerm;
      target.CodeDescriptionId = this.CodeDescriptionId;
      target.Extension = this.Extension;
      target.CodedDataValues.Clear();
      using (List<coded_data_value>.Enumerator enum_ = this.CodedDataValues.GetEnumerator())
      while (enum_.MoveNext())
      {
        coded_data_value current = enum_.Current;
        target.CodedDataValues.Add(current);
      }
    }
	}

	/// <summary>
	/// Pairs an id with a code. Both are set once in the constructor and have no setters. Neither
	/// may be null, although an empty id is accepted.
	/// </summary>
	public class coded_data_and_id_pair
	{
	  private string _id;
	  private coded_data _data;
    public string Id { get { return _id; } }
    public coded_data Data { get { return _data; } }

    public coded_data_and_id_pair(string id, coded_data data)
    {
      if (id == null)
      {
        throw new ArgumentNullException("id");
      }
      if (data == null)
      {
        throw new ArgumentNullException("data");
      }
      _id = id;
      _data = data;
    }
	}

	public class coded_data_list : List<coded_data>
	{
		public coded_data_list()
		{
		}

		/// <summary>
		/// Copies items from a non-generic collection. The cast throws InvalidCastException unless
		/// the argument also implements IEnumerable of coded_data, as another coded_data_list does.
		/// patient_attachment_download.Clone uses this to take a separate copy of its list.
		/// </summary>
		public coded_data_list(System.Collections.ICollection collection) : base((IEnumerable<coded_data>)collection) {
		}

		public coded_data_list(int capacity) : base(capacity) {
		}
		/// <summary>
		/// Same fragment pattern as the other lists: no XML declaration, and the writer is closed
		/// before the builder is read.
		/// </summary>
		public string ToXML ()
		{
			StringBuilder stringBuilder = new StringBuilder ();
			XmlWriterSettings settings = new XmlWriterSettings ();
			settings.OmitXmlDeclaration = true;
			using (XmlWriter tempWriter = XmlWriter.Create (stringBuilder, settings)) {
				this.ToXML (tempWriter);
				tempWriter.Close ();
			}

			return stringBuilder.ToString ();
		}


		/// <summary>
		/// Wraps each code, written under the default coding element name, in one coding_list
		/// element.
		/// </summary>
		public void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			XmlWriter writer2 = writer;
			writer2.WriteStartElement ("coding_list");
			using (List<coded_data>.Enumerator enum_ = this.GetEnumerator ()) {
				while (enum_.MoveNext ()) {
					enum_.Current.ToXML (writer);
				}
			}
			writer2.WriteEndElement ();
			writer2 = null;
		}
	}

	[System.Runtime.InteropServices.ComVisible(true)]
	public class coded_data_value
	{
    /// <summary>
    /// Names declared alongside the value type; this class neither reads nor checks them, since
    /// Description is a free string.
    /// </summary>
    public enum WellKnownDescription
    {
      diastolic,
      systolic,
      height,
      weight,
      bmi,
      smoker,
      smoker_consumption,
      referral_reason,
      referred_as,
      referral_comment,
      test_abnormal_indication,
      test_result,
      test_range,
      test_sample_number,
      test_sample_collection_dtg,
      test_report_dtg,
      test_comment
    }

    private string _description;
		private string _value;
		private string _uom;
		public coded_data_value ()
		{
		}

		public string Description {
			get {
				return this._description;
			}
			set {
				this._description = value;
			}
		}
		public string Value {
			get {
				return this._value;
			}
			set {
				this._value = value;
			}
		}
		public string UOM {
			get {
				return this._uom;
			}
			set {
				this._uom = value;
			}
		}

		/// <summary>
		/// Writes three sibling elements with no wrapper of its own, so the caller must already
		/// have an element open to hold them; all three pass through CleanText.
		/// </summary>
		public void ToXML (XmlWriter writer)
		{
			if (writer == null) {
				throw new ArgumentNullException ("writer");
			}
			writer.WriteElementString ("description", ModCALVOVIO.CleanText (this._description));
			writer.WriteElementString ("value", ModCALVOVIO.CleanText (this._value));
			writer.WriteElementString ("units", ModCALVOVIO.CleanText (this._uom));
		}

    /// <summary>
    /// Copies the three strings into an existing target.
    /// </summary>
    public void Clone(coded_data_value target)
    {
      if (target == null)
      {
        throw new ArgumentNullException("target");
      }
      target.Description = this.Description;
      target.Value = this.Value;
      target.UOM = this.UOM;
    }
	}
}
