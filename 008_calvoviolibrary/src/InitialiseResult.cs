/*
 * Carries InitialiseWithId's answer to Setup: whether the system logged on by itself, and the
 * logon id that Setup passes to Logon when it did not.
 */
namespace calvovio.library
{
    public class InitialiseResult
    {
        private bool _AutoLoginSuccessful;

        private string _LogonId;

        public bool AutoLoginSuccessful
        {
            get
            {
                return this._AutoLoginSuccessful;
            }
            set
            {
                this._AutoLoginSuccessful = value;
            }
        }

        public string LogonId
        {
            get
            {
                return this._LogonId;
            }
            set
            {
                this._LogonId = value;
            }
        }
    }
}
