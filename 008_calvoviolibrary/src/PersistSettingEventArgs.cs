/*
 * Event data asking for one key/value setting to be persisted; both values are fixed at
 * construction, a null or empty key throws ArgumentNullException, and value may be null.
 */
using System;

namespace calvovio.library
{
    public class PersistSettingEventArgs : EventArgs
    {
        private string _key;
        private string _value;
        
        public string key
        {
            get
            {
                return _key;
            }
        }

        public string value
        {
            get
            {
                return _value;
            }
        }

        public PersistSettingEventArgs(string key, string value)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException("key");
            }
            _key = key;
            _value = value;
        }
    }
}
