namespace calvovio.library.My
{
    /// <summary>
    /// The Visual Basic My.Computer that the translated code calls.
    /// </summary>
    internal static class MyProject
    {
        public static readonly Microsoft.VisualBasic.Devices.Computer Computer = new Microsoft.VisualBasic.Devices.Computer();
    }
}
