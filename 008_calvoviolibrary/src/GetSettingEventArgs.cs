using System;

namespace calvovio.library
{
    /// <summary>
    /// Asks the host for one stored setting. The key is required; a handler sets value, which
    /// stays null when no handler knows the setting.
    /// </summary>
    public class GetSettingEventArgs : EventArgs
    {
        private string _key;

        public string key
        {
            get
            {
                return _key;
            }
        }

        public string value { get; set; }

        public GetSettingEventArgs(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException("key");
            }
            _key = key;
        }
    }
}
