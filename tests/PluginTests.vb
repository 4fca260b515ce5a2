Imports System.IO
Imports System.ServiceModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports ClassLibrary1
Imports Xunit

''' <summary>The plug-in as the host joins it: the active drawing, then clsSelectedItems.</summary>
Public Class PluginTests
	''' <summary>
	''' Each log line is stored as "level message", so the tests compare strings such as "Trace We
	''' have a selection of size = 3".
	''' </summary>
	Private ReadOnly log As New NLog.Targets.MemoryTarget With {.Layout = "${level} ${message}"}
	Private ReadOnly console As New StringWriter()

	Public Sub New()
		Dim config As New NLog.Config.LoggingConfiguration()
		config.AddRuleForAllLevels(log)
		NLog.LogManager.Configuration = config
		' Console output is captured because the alert box and the command line both write to the
		' console.
		System.Console.SetOut(console)
	End Sub

	''' <summary>
	''' The drawing is made active before Initialize, and the plug-in is bound to the given port on
	''' the local machine.
	''' </summary>
	Private Shared Function Load(drawing As Document, port As String) As clsSelectedItems
		Core.Application.DocumentManager.MdiActiveDocument = drawing
		Dim plugin As New clsSelectedItems With {.m_DefaultIP = "127.0.0.1", .m_DefaultPort = port}
		plugin.Initialize()
		Return plugin
	End Function

	''' <summary>
	''' Each test uses its own port, so that one test's listener never clashes with another's.
	''' </summary>
	Private Shared Function Client(port As String) As ChannelFactory(Of ISelectItems)
		Return New ChannelFactory(Of ISelectItems)(New WSHttpBinding(SecurityMode.None),
			$"http://127.0.0.1:{port}/ISelectItems/IAcadInProc")
	End Function

	<Fact>
	Public Sub ServiceSelectsTheDrawingAndDescribesItselfUntilTerminate()
		Dim plugin = Load(New Document("AcDbLine", "AcDbCircle", "AcDbArc"), "47201")
		Dim factory = Client("47201")
		factory.CreateChannel().SelectItems()
		' Clearing the capture after the first call leaves only the second call's alert to check.
		console.GetStringBuilder().Clear()
		factory.CreateChannel().SelectItems()
		Assert.Contains("Alert: We have a selection of size = 3", console.ToString())
		Assert.Contains("SelectItems", New Net.WebClient().DownloadString("http://127.0.0.1:47201/ISelectItems?wsdl"))
		plugin.Terminate()
		' Once Terminate has run, the endpoint no longer answers, so any call fails as a
		' communication error.
		Assert.ThrowsAny(Of CommunicationException)(Sub() factory.CreateChannel().SelectItems())
	End Sub

	<Fact>
	Public Sub CommandKeepsItsDrawingWhileServiceTakesTheActiveOne()
		Dim plugin = Load(New Document("AcDbLine", "AcDbCircle", "AcDbArc"), "47202")
		Dim service = Client("47202").CreateChannel()
		service.SelectItems()
		' DoSelection still counts the three entities loaded at Initialize, but the service's next
		' call sees the new one-entity drawing.
		Core.Application.DocumentManager.MdiActiveDocument = New Document("AcDbText")
		log.Logs.Clear()
		plugin.DoSelection()
		Assert.Contains("Trace We have a selection of size = 3", log.Logs)
		service.SelectItems()
		plugin.Terminate()
		Assert.Contains("Alert: We have a selection of size = 1", console.ToString())
	End Sub

	<Fact>
	Public Sub DoSelectionLogsTheCountAndEachObjectName()
		Core.Application.DocumentManager.MdiActiveDocument = New Document("AcDbLine", "AcDbCircle")
		Dim plugin As New clsSelectedItems()
		plugin.DoSelection_Method()
		' Only the second call's log is kept, and it is compared line by line in order.
		log.Logs.Clear()
		plugin.DoSelection_Method()
		Assert.Equal({"Info This is OK", "Trace We have a selection of size = 2", "Trace AcDbLine", "Trace AcDbCircle"}, log.Logs)
	End Sub

	<Fact>
	Public Sub DoSelectionWithNoActiveDrawingLogsAnErrorAndReturns()
		Core.Application.DocumentManager.MdiActiveDocument = Nothing
		Call New clsSelectedItems().DoSelection()
		' With no active drawing, exactly one line is logged, at Error level.
		Assert.StartsWith("Error ", Assert.Single(log.Logs))
	End Sub

	<Fact>
	Public Sub TerminateWithNoHostDoesNothingAndATakenPortFailsInitialize()
		Call New clsSelectedItems().Terminate()
		Dim first = Load(Nothing, "47203")
		' A second plug-in on a port that is still held must fail to initialize.
		Assert.ThrowsAny(Of Exception)(Sub() Load(Nothing, "47203"))
		first.Terminate()
	End Sub
End Class
