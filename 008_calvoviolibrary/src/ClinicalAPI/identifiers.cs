namespace calvovio.library.ClinicalAPI
{
    /// <summary>
    /// Which clinical system to talk to. The numbers are the systems' API ids (the settings panel
    /// of each system carries its number) and are stored and sent, so they must not change.
    /// </summary>
    public enum identifiers
    {
        None = 0,
        alternative = -2,
        askMidge = -3,
        Vision = 10,
        Vision_Aeros = 11,
        EMIS_LV = 21,
        EMIS_GV = 22,
        EMIS_PCS = 23,
        EMIS_WEB = 24,
        TPP_SystmOne = 42,
        Mock = 90
    }
}
