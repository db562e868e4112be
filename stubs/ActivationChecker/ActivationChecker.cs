// Stand-in for the clinical systems' activation checker (not to be had here): it tells whether each
// clinical system's desktop program runs. Here EMIS Web and PCS run while their main window is open in the
// window list of the wiggly.lib stand-in, which the desktop programs' stand-ins open and close. SystmOne runs
// while its stand-in integration server (stubs/SystmOneServer, its own process or hosted) listens on the
// loopback port it writes to %TEMP%/SystmOneServer.port.
using System.IO;
using System.Net;
using System.Net.Sockets;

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
        string portFile = Path.Combine(Path.GetTempPath(), "SystmOneServer.port");
        int port;
        if (!File.Exists(portFile) || !int.TryParse(File.ReadAllText(portFile), out port))
            return false;
        try
        {
            using (var client = new TcpClient())
                client.Connect(IPAddress.Loopback, port);
            return true;
        }
        catch (SocketException)
        {
            return false;
        }
    }
}
