' Resolves a tinyupload.com page link into a downloaded file for the SFDL Click'n'Load host.
' DownloadSFDL fetches the page with GetResponse, then pulls a numeric file id, a 25-digit token
' and the host name out of the HTML and the link with regular expressions. It builds a
' download.php URL from them and streams the reply into a randomly named temp file through
' ReadWriteStream. Any failure along this path makes the result an empty string instead of a path.
Imports System
Imports System.Net
Imports System.Linq
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ComponentModel.Composition
Imports SFDL.PluginInterfaces

''' <summary>
''' The MEF Export attribute lets a composition container find this class as an IClicknLoadPlugin.
''' </summary>
<Export(GetType(IClicknLoadPlugin))> _
Public Class CnL_tinyupload
	Implements SFDL.PluginInterfaces.IClicknLoadPlugin

	Private Function GetResponse(ByVal url As String) As String
		Dim cc As New CookieContainer()
		If Not url.StartsWith("http://") AndAlso Not url.StartsWith("https://") Then
			url = "http://" & url
		End If
		Dim request As HttpWebRequest = WebRequest.Create(url)
		request.CookieContainer = cc
		Dim myHtml As String
		Using response As HttpWebResponse = request.GetResponse()
			Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
			myHtml = sr.ReadToEnd()
		End Using
		Return myHtml
	End Function

	''' <summary>
	''' Copies in 256-byte chunks until Read returns 0, then closes both streams, so the caller gets
	''' back closed streams.
	''' </summary>
	Private Sub ReadWriteStream(readStream As Stream, writeStream As Stream)
		Dim Length As Integer = 256
		Dim buffer(Length - 1) As [Byte]
		Dim count As Integer = readStream.Read(buffer, 0, Length)
		While count > 0
			writeStream.Write(buffer, 0, count)
			count = readStream.Read(buffer, 0, Length)
		End While
		readStream.Close()
		writeStream.Close()
	End Sub

	''' <summary>
	''' Takes the first "=digits&amp;" run in the HTML and strips the "=" and "&amp;", so
	''' "file_id=123&amp;t=" gives "123". With no match, mainMatches(0) throws, and the Catch in
	''' DownloadSFDL turns that into an empty path.
	''' </summary>
	Private Function GetFileID(_web_response As String) As String
		GetFileID = ""

		Dim mainString As String = _web_response
		Dim mainRegex As Regex = New Regex("=[0-9]+&")

		Dim mainMatches As MatchCollection = mainRegex.Matches(mainString)
		Dim mainCollectionCount As Integer = 0
		Dim mainMatch As Match = mainMatches(0)

		For j As Integer = 0 To mainMatch.Groups.Count - 1
			If Not String.IsNullOrEmpty(mainMatch.Value.ToString()) Then
				GetFileID = mainMatch.Value.ToString().Replace("&", "")
				GetFileID = GetFileID.Replace("=", "")
			End If
		Next
	End Function

	Private Function GetHostID(_web_response As String) As String
		GetHostID = ""

		Dim mainString As String = _web_response
		Dim mainRegex As Regex = New Regex("((?:[a-z][a-z\.\d\-]+)\.(?:[a-z][a-z\-]+))(?![\w\.])")

		Dim mainMatches As MatchCollection = mainRegex.Matches(mainString)
		Dim mainCollectionCount As Integer = 0
		Dim mainMatch As Match = mainMatches(0)

		For j As Integer = 0 To mainMatch.Groups.Count - 1
			If Not String.IsNullOrEmpty(mainMatch.Value.ToString()) Then
				GetHostID = mainMatch.Value.ToString()
			End If
		Next
	End Function

	''' <summary>
	''' Keeps the last 25-digit run in the page, or "" if there is none, and does not throw on zero
	''' matches.
	''' </summary>
	Private Function GetTID(_web_response As String) As String
		GetTID = ""

		Dim mainString As String = _web_response
		Dim mainRegex As Regex = New Regex("[0-9]{25}")

		Dim mainMatches As MatchCollection = mainRegex.Matches(mainString)
		Dim mainCollectionCount As Integer = 0

		For Each mainMatch As Match In mainMatches
			For j As Integer = 0 To mainMatch.Groups.Count - 1
				If Not String.IsNullOrEmpty(mainMatch.Value.ToString()) Then
					GetTID = mainMatch.Value.ToString()
				End If
			Next
			mainCollectionCount += 1
		Next
	End Function

	''' <summary>
	''' Returns the temp file path on success, or "" if any step throws.
	''' </summary>
	Public Function DownloadSFDL(ByVal _url As String) As String Implements PluginInterfaces.IClicknLoadPlugin.DownloadSFDL
		Dim _web_response As String = String.Empty
		Dim _web_url As String = String.Empty
		Dim _temp_file As String = String.Empty
		Dim sfdl_file_path As String = String.Empty
		Dim _fileID As String = String.Empty
		Dim _tid As String = String.Empty
		Dim _hostID As String = String.Empty

		Dim outStream As FileStream = Nothing
		Dim response As HttpWebResponse = Nothing
		Dim request As HttpWebRequest

		' This container is separate from the one in GetResponse, so cookies set by the page fetch
		' are not sent with the download request.
		Dim cc As New CookieContainer()


		Try
			Debug.WriteLine("RAW Link:" + _url)
			_web_response = Me.GetResponse(_url)
			_fileID = GetFileID(_web_response)
			_tid = GetTID(_web_response)
			' The host comes from the caller's URL, not from the page HTML.
			_hostID = GetHostID(_url)

			Debug.WriteLine("FileID: " + _fileID)
			Debug.WriteLine("TID: " + _tid)
			Debug.WriteLine("HostID: " + _hostID)

			_web_url = String.Format("http://{0}/download.php?file_id={1}&t={2}", _hostID, _fileID, _tid)

			Debug.WriteLine("Web Request URL=" + _web_url)
			request = WebRequest.Create(_web_url)

			With request
				.Method = "GET"
				.CookieContainer = cc
				.UserAgent = "Mozilla/5.0 (Windows NT 6.1; rv:8.0) Gecko/20100101 Firefox/8.0"
				.ContentType = "application/x-www-form-urlencoded"
			End With

			response = request.GetResponse()

			' GetRandomFileName gives each download its own file name in the user's temp folder.
			_temp_file = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, System.IO.Path.GetRandomFileName)

			outStream = New System.IO.FileStream(_temp_file, FileMode.Create, FileAccess.Write)
			Me.ReadWriteStream(response.GetResponseStream(), outStream)

			response.Close()
			sfdl_file_path = _temp_file
		Catch ex As Exception
			Debug.WriteLine("Error: " + ex.Message)
			sfdl_file_path = ""
		Finally
			' These run whether or not the Try finished, releasing the file handle and the
			' connection on the error path too.
			If outStream IsNot Nothing Then outStream.Close()
			If response IsNot Nothing Then response.Close()
		End Try

		Return sfdl_file_path
	End Function

	Public Function SupportedHosts() As List(Of String) Implements PluginInterfaces.IClicknLoadPlugin.SupportedHosts
		Dim myhosts As New List(Of String)
		myhosts.Add("tinyupload.com")

		Return myhosts
	End Function

	Public Function URLSupported(_url As String) As Boolean Implements PluginInterfaces.IClicknLoadPlugin.URLSupported
		' This is a case-sensitive substring test, so any URL containing "tinyupload.com" anywhere
		' is accepted.
		If _url.Contains("tinyupload.com") Then
			URLSupported = True
		Else
			URLSupported = False
		End If
	End Function

	Public Function GetAuthor() As String Implements PluginInterfaces.IClicknLoadPlugin.GetAuthor
		Return "Plugin Author"
	End Function

	Public Function GetName() As String Implements PluginInterfaces.IClicknLoadPlugin.GetName
		Return "ClicknLoad Plugin tinyupload.com"
	End Function

	Public Function GetSettingsTabName() As String Implements PluginInterfaces.IClicknLoadPlugin.GetSettingsTabName
		' HasSettings returns False, and this member and the other settings members throw
		' NotImplementedException with the same message.
		Throw New NotImplementedException("Keine Einstellungen vorhanden")
	End Function

	Public Function GetVersion() As String Implements PluginInterfaces.IClicknLoadPlugin.GetVersion
		Return "0.1"
	End Function

	Public Function HasSettings() As Boolean Implements PluginInterfaces.IClicknLoadPlugin.HasSettings
		Return False
	End Function

	Public Sub Initialize() Implements PluginInterfaces.IClicknLoadPlugin.Initialize
	End Sub

	Public Sub SaveSettings() Implements PluginInterfaces.IClicknLoadPlugin.SaveSettings
		Throw New NotImplementedException("Keine Einstellungen vorhanden")
	End Sub

	Public Function GetSettingsTab() As System.Windows.Forms.UserControl Implements PluginInterfaces.IClicknLoadPlugin.GetSettingsTab
		Throw New NotImplementedException("Keine Einstellungen vorhanden")
	End Function
End Class
