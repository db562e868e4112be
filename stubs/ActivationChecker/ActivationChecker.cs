// Stand-in for the clinical systems' activation checker (not to be had here): it tells whether each
// clinical system's desktop program runs. Here a program runs while its main window is open in the
// window list of the wiggly.lib stand-in, which the desktop programs' stand-ins open and close.
public class ActivationChecker
{
    public bool IsEmisWebActive()
    {
        return wiggly.lib.WinAPI.AnyWindowTitled("EMIS Web");
    }

    public bool IsEmisPcsActive()
    {
        return wiggly.lib.WinAPI.AnyWindowTitled("PCS");
    }

    public bool IsSystmOneActive()
    {
        return wiggly.lib.WinAPI.AnyWindowTitled("SystmOne");
    }
}
