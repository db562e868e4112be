Imports Microsoft.Win32

''' <summary>
''' The zallevel: URL scheme: links of that form open this program, which shows them over https.
''' </summary>
Friend Class CustomProtocol
    Public Const Scheme As String = "zallevel"

    Public Shared Function SameScheme(address As String) As Boolean
        Return address.StartsWith(Scheme & ":", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Registers the scheme for the current user, opening the running program with the link.
    ''' </summary>
    Public Shared Sub Register()
        Dim program As String = Reflection.Assembly.GetEntryAssembly().Location
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes\" & Scheme)
            key.SetValue(String.Empty, "URL:" & Scheme)
            key.SetValue("URL Protocol", String.Empty)
            Using command As RegistryKey = key.CreateSubKey("shell\open\command")
                command.SetValue(String.Empty, String.Format("""{0}"" ""%1""", program))
            End Using
        End Using
    End Sub
End Class
