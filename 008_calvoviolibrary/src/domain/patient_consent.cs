namespace calvovio.library.domain
{
    /// <summary>
    /// What the patient has agreed to; SmsConsent stays null when the system does not say.
    /// </summary>
    public class patient_consent
    {
        public bool? SmsConsent { get; set; }
    }
}
