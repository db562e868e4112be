/*
 * Adds an optional Description to library exceptions and shows it in ToString, right after the
 * type name and message. Constructors without a description leave it null, and it can be set later
 * through the property.
 */
using System;

namespace calvovio.library
{
	public class MISISAPIException : CALVOVIOException

	{
		private string _description;

		public string Description {
            get { return _description; }
            set { _description = value; }
        }

        public MISISAPIException(string description, string message)
            : base(message)
        {
            this._description = description;
        }

        public MISISAPIException(string message)
            : base(message)
        {
            this._description = null;
        }

        public MISISAPIException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public MISISAPIException(string description, string message, Exception innerException)
            : base(message, innerException)
        {
            this._description = description;
        }

        /// <summary>
        /// innerException must not be null, because its Message is read to become this exception's
        /// message.
        /// </summary>
        public MISISAPIException(Exception innerException)
            : base(innerException.Message, innerException)
        {
        }
        public override string ToString()
        {
            string result;
            if (string.IsNullOrEmpty(this.Description))
                result = base.ToString();
            else
            {
                int test;
                // Gets the length of the header that base.ToString starts with: the full type
                // name, plus ": " and the message when there is one. With message "Slot node is
                // missing" and description "API Error - BookAppointment (XML)", the output reads
                // "calvovio.library.MISISAPIException: Slot node is missing, Description=API Error
                // - BookAppointment (XML)" followed by the rest of the base text.
                test = (string.IsNullOrEmpty(this.Message) ? this.GetType().FullName : this.GetType().FullName + ": " + this.Message).Length;
                result = base.ToString().Insert(test, ", Description=" + this.Description);
            }
            return result;
        }
	}
}
