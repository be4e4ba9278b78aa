Imports System.ComponentModel.Composition.Hosting
Imports SFDL.ClicknLoad.tinyupload.com
Imports SFDL.PluginInterfaces
Imports Xunit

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
End Class
