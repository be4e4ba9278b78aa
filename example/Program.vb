' Does the host's part: finds the Click'n'Load plug-ins in its own folder, where the build puts the
' plug-in, through MEF, and runs them on the links given on the command line.
Imports System.ComponentModel.Composition.Hosting
Imports SFDL.PluginInterfaces

Module Program
	Sub Main(args As String())
		Dim container As New CompositionContainer(New DirectoryCatalog(AppDomain.CurrentDomain.BaseDirectory))
		Dim plugins As List(Of IClicknLoadPlugin) = container.GetExportedValues(Of IClicknLoadPlugin)().ToList()
		For Each plugin As IClicknLoadPlugin In plugins
			plugin.Initialize()
			Console.WriteLine("{0} {1} by {2}; hosts: {3}; has settings: {4}", plugin.GetName(), plugin.GetVersion(), plugin.GetAuthor(), String.Join(", ", plugin.SupportedHosts()), plugin.HasSettings())
		Next
		For Each link As String In args
			Dim plugin As IClicknLoadPlugin = plugins.FirstOrDefault(Function(p) p.URLSupported(link))
			If plugin Is Nothing Then
				Console.WriteLine("{0}: no plug-in takes this link", link)
				Continue For
			End If
			Dim file As String = plugin.DownloadSFDL(link)
			If file = "" Then
				Console.WriteLine("{0}: the download failed", link)
			Else
				Console.WriteLine("{0}: {1}{2}{3}", link, file, Environment.NewLine, IO.File.ReadAllText(file))
			End If
		Next
	End Sub
End Module
