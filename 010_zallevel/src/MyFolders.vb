Imports System.IO

Class MyFolders


#Region "Support for logging, data, etc for current user"

	Public Shared Function UserApplicationData() As String
		Dim appData As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VelraRia"), "zallevel")
		Directory.CreateDirectory(appData)
		Return appData
	End Function

	Public Shared Function UserTemp() As String
		Dim temp As String = Path.Combine(Path.GetTempPath, String.Format("zallevel{0:yyyyMMdd}", Date.Today))
		Directory.CreateDirectory(temp)
		Return temp
	End Function

	Public Shared Sub ClearTemp(retainDays As Byte)
		Dim doNotDeleteBeforeFile As String = String.Format("zallevel{0:yyyyMMdd}", Date.Today.Subtract(TimeSpan.FromDays(retainDays)))
		For Each folder As String In Directory.GetDirectories(Path.GetTempPath, "zallevel????????")
			If Path.GetFileName(folder) <= doNotDeleteBeforeFile Then
				Directory.Delete(folder, True)
			End If
		Next
	End Sub

	Public Shared Function AutoUpdateTemp() As String
		Return Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "updates")
	End Function

#End Region

	''' <summary>
	''' Get path to folder containing initially installed application. 
	''' </summary>
	''' <returns>Path of folder containing initially installed application.</returns>
	''' <remarks>The path returned does not change if the current application has been replaced following an AutoUpdate.</remarks>
	Friend Shared Function InstalledPath() As String
		Return Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.Location)
	End Function
End Class
