''' <summary>
''' Writes the embedded app_config resource text to a file, by default the executable path with
''' ".config" appended. SaveTo rejects a null or empty target name.
''' </summary>
Public Class InternalCopyOfAppConfig
    Friend Shared Function DefaultFileName() As String
        Return $"{Windows.Forms.Application.ExecutablePath}.config"
    End Function
    Friend Shared Sub SaveTo(TargetFileName As String)
        If String.IsNullOrEmpty(TargetFileName) Then Throw New ArgumentNullException(NameOf(TargetFileName))
        IO.File.WriteAllText(TargetFileName, My.Resources.app_config)
    End Sub
    Friend Shared Sub Save()
        SaveTo(DefaultFileName)
    End Sub

End Class
