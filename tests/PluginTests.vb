Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SFDL.ClicknLoad.tinyupload.com
Imports SFDL.PluginInterfaces
Imports Xunit

''' <summary>
''' Each test reads the plug-in through the field below, where Single fails unless the assembly
''' exports exactly one IClicknLoadPlugin.
''' </summary>
Public Class PluginTests
	' As the host finds it: through the MEF export of the plug-in's assembly.
	Private ReadOnly plugin As IClicknLoadPlugin = New CompositionContainer(New AssemblyCatalog(GetType(CnL_tinyupload).Assembly)).GetExportedValues(Of IClicknLoadPlugin)().Single()

	<Fact>
	Public Sub DiscoveryFindsThePluginWithItsNameVersionAndAuthor()
		Assert.IsType(Of CnL_tinyupload)(plugin)
		Assert.Equal("ClicknLoad Plugin tinyupload.com", plugin.GetName())
		Assert.Equal("0.1", plugin.GetVersion())
		Assert.Equal("Plugin Author", plugin.GetAuthor())
	End Sub

	<Fact>
	Public Sub SupportedHostsListsTinyupload()
		Assert.Equal({"tinyupload.com"}, plugin.SupportedHosts())
	End Sub

	<Fact>
	Public Sub URLSupportedTakesOnlyTinyuploadLinks()
		Assert.True(plugin.URLSupported("http://s000.tinyupload.com/?file_id=101"))
		Assert.False(plugin.URLSupported("http://example.org/?file_id=101"))
	End Sub

	<Fact>
	Public Sub HasNoSettings()
		Assert.False(plugin.HasSettings())
	End Sub

	<Fact>
	Public Sub DownloadSFDLSavesTheServedFileThroughTheStandIn()
		Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
		File.WriteAllText(Path.Combine(folder, "101.sfdl"), "<SFDLFile>one</SFDLFile>")
		File.WriteAllText(Path.Combine(folder, "202.sfdl"), "<SFDLFile>two</SFDLFile>")
		Dim free As New TcpListener(IPAddress.Loopback, 0)
		free.Start()
		Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
		free.Stop()
		Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tinyupload.exe")
		Dim standIn As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}", exe, folder, port)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
		Try
			standIn.StandardOutput.ReadLine()
			WebRequest.DefaultWebProxy = New WebProxy("localhost", port)
			Assert.Equal("<SFDLFile>one</SFDLFile>", File.ReadAllText(plugin.DownloadSFDL("http://s000.tinyupload.com/?file_id=101")))
			' A link with no scheme and no subdomain still has to be taken.
			Assert.Equal("<SFDLFile>two</SFDLFile>", File.ReadAllText(plugin.DownloadSFDL("tinyupload.com/?file_id=202")))
			Assert.Equal("", plugin.DownloadSFDL("http://tinyupload.com/?file_id=303"))
		Finally
			standIn.Kill()
			Directory.Delete(folder, True)
		End Try
	End Sub
End Class
