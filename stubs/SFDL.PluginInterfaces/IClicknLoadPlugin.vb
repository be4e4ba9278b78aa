' Stand-in for the interface assembly SFDL.PluginInterfaces of the downloader program that loads
' Click'n'Load plug-ins; it holds only what CnL_tinyupload implements. The root namespace is the
' project's name, SFDL.PluginInterfaces.
Public Interface IClicknLoadPlugin
	Function DownloadSFDL(ByVal _url As String) As String
	Function SupportedHosts() As List(Of String)
	Function URLSupported(_url As String) As Boolean
	Function GetAuthor() As String
	Function GetName() As String
	Function GetSettingsTabName() As String
	Function GetVersion() As String
	Function HasSettings() As Boolean
	Sub Initialize()
	Sub SaveSettings()
	Function GetSettingsTab() As System.Windows.Forms.UserControl
End Interface
