' Stand-in for the tinyupload.com file host. Usage: tinyupload.exe FOLDER PORT. Clients reach it as
' their HTTP proxy; a page link whose query carries file_id=ID of a file ID.sfdl in FOLDER gets a page
' linking download.php with a new 25-digit token, and download.php gives the file for a token it gave.
Imports System.IO
Imports System.Net

Module Program
	Sub Main(args As String())
		Dim tokens As New HashSet(Of String)
		Dim random As New Random()
		Dim listener As New HttpListener()
		listener.Prefixes.Add("http://*:" & args(1) & "/")
		listener.Start()
		Console.WriteLine("Serving {0} on port {1}", args(0), args(1))
		Do
			Dim context As HttpListenerContext = listener.GetContext()
			Dim id As String = context.Request.QueryString("file_id")
			Dim file As String = Path.Combine(args(0), id & ".sfdl")
			Dim body As Byte() = Nothing
			If Not IO.File.Exists(file) Then
			ElseIf context.Request.Url.AbsolutePath.EndsWith("/download.php") Then
				If tokens.Contains(id & "&" & context.Request.QueryString("t")) Then body = IO.File.ReadAllBytes(file)
			Else
				Dim token As String = String.Concat(Enumerable.Range(0, 25).Select(Function(i) random.Next(10)))
				tokens.Add(id & "&" & token)
				body = Text.Encoding.UTF8.GetBytes(String.Format("<html><body><a href=""download.php?file_id={0}&amp;t={1}"">Download</a></body></html>", id, token))
			End If
			If body Is Nothing Then context.Response.StatusCode = 404
			context.Response.Close(If(body, {}), False)
		Loop
	End Sub
End Module
