Class Pages

	''' <summary>
	''' Locate and return alternative stream for the specific zallevel URL
	''' </summary>
	''' <param name="url">A zallevel uniform resource locator</param>
	''' <returns>Stream to use</returns>
	Public Shared Function FromResource(url As Uri) As IO.Stream
		If url Is Nothing Then
			Throw New ArgumentNullException(NameOf(url))
		End If

		Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
		Dim resourceName As String = url.AbsolutePath
		resourceName = resourceName.Replace("/", String.Empty)
		resourceName = resourceName.Replace("\", String.Empty)
		resourceName = "zallevel." & resourceName
		Return asm.GetManifestResourceStream(resourceName)
	End Function


	''' <summary>
	''' Compare with a url for a static resource or page within the application. This can return false in operating system hosted
	''' schemes, in which case might be referring to a static resource.
	''' </summary>
	''' <param name="url">Target uniform resource locator</param>
	''' <returns>If the url is for a page/resource that can be used off line</returns>
	Public Shared Function MightBeEmbedded(url As Uri) As Boolean
		If url Is Nothing Then
			Throw New ArgumentNullException(NameOf(url))
		End If
		Return String.Compare(MyScheme, url.Scheme, True) = 0
	End Function

	Private Const MyScheme As String = "http"

	Public Const HostName As String = "localhost"
	Public Const Port As Integer = 8349

	''' <summary>
	''' Locator of zallevel pages used by the host.
	''' </summary>
	Friend Class WellKnownURLs

		''' <summary>
		''' Fixed url used for all in-house static content. 
		''' </summary>
		''' <returns>zallevel url locating built-in home page.</returns>
		Public Shared Function Home() As Uri
			Dim ub As New UriBuilder(MyScheme, HostName, Port, "home.htm")
			Return ub.Uri
		End Function

		Public Shared Function Firebug() As Uri
			Dim ub As New UriBuilder(MyScheme, HostName, Port, "firebug-lite.js")
			Return ub.Uri
		End Function

		Public Shared Function FirebugHelp() As Uri
			Dim ub As New UriBuilder(MyScheme, HostName, Port, "firebug-help.htm")
			Return ub.Uri
		End Function

		''' <summary>
		''' Get location of not found page. The main form should show this when a page that does not exist
		''' is requested.
		''' </summary>
		''' <returns>Address of page shows when requested page does not exist.</returns>
		Public Shared Function FourOFour() As Uri
			Dim ub As New UriBuilder(MyScheme, HostName, Port, "404.htm")
			Return ub.Uri
		End Function
	End Class
End Class
