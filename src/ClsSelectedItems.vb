' Runs as an AutoCAD extension application that hosts a WCF service over HTTP when loaded and
' stops it when unloaded. Initialize builds the service address from the default protocol, IP,
' port and service name, then hostService registers wcfSelectItems behind the ISelectItems
' contract, using the binding from CreateNewHttpBinding. The DoSelection command selects every
' entity in the drawing through COM interop, logs each object's name, and then deletes the
' selection set. The command works on the document stored when the class was created.
Imports System
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.DatabaseServices

Public Class clsSelectedItems
	Implements IExtensionApplication
	' logging
	Dim log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

	Public m_DefaultService As String = "ISelectItems"
	Public m_DefaultIP As String = "127.99.99.173"
	Public m_DefaultPort As String = "7200"
	Public m_DefaultProtocol As String = "http"

	' WCF support
	Dim m_serviceHost As ServiceModel.ServiceHost = Nothing
	''' <summary>
	''' This is read only once, when the instance is created, so DoSelection here acts on that
	''' document even if another drawing later becomes active.
	''' </summary>
	Public activeDoc As Document = Core.Application.DocumentManager.MdiActiveDocument

	<CommandMethod("DoSelection")> _
	Public Sub DoSelection_Method()
		log.Info("This is OK")
		DoSelection()
	End Sub

	Public Sub Initialize() Implements IExtensionApplication.Initialize
		hostService(m_DefaultIP, m_DefaultPort)
	End Sub
	Public Sub Terminate() Implements IExtensionApplication.Terminate
		' The host exists only if hostService got far enough to create it, and closing it stops
		' the listener.
		If Not m_serviceHost Is Nothing Then
			m_serviceHost.Close()
		End If
	End Sub

	Public Sub DoSelection()

		Try
			' See http://stackoverflow.com/questions/20112055/systemaccesssystemobject-cannot-cast-comobject-to-interface
			Dim docLock = activeDoc.LockDocument()
			' The document lock is held for the whole selection and released by Using even when an
			' error is thrown.
			Using docLock
				Dim acadDoc As Autodesk.AutoCAD.Interop.AcadDocument = activeDoc.GetAcadDocument
				Dim ss As Autodesk.AutoCAD.Interop.AcadSelectionSet

				' Deleting this named set at the end lets the next run add the same name again.
				ss = acadDoc.SelectionSets.Add("SSALL1")
				' acSelectionSetAll takes every entity in the drawing without prompting the user.
				ss.Select(Autodesk.AutoCAD.Interop.Common.AcSelect.acSelectionSetAll)
				log.Trace("We have a selection of size = {0}", ss.Count)

				' The inner Try means a failure while enumerating is only logged, and the
				' selection set is still deleted afterwards.
				Try
					For Each entity As Autodesk.AutoCAD.Interop.Common.AcadEntity In ss
						log.Trace("{0}", entity.ObjectName)
					Next
				Catch
					log.Error("This is the crash: '{0}'", Err.Description)
				End Try
				ss.Delete()
			End Using
		Catch ex As System.Exception
			' Errors are logged and swallowed, so the command always returns normally to AutoCAD.
			log.Error(Err.Description)
		End Try
	End Sub

	' Don't want a starter app to host this 
	Public Sub hostService(ByVal _hostIP As String, _port As String)
		Dim address As String = String.Format("{0}://{1}:{2}/{3}", m_DefaultProtocol, _hostIP, _port, m_DefaultService)
		Try
			Dim hostUri As Uri = New Uri(address)
			Dim serviceType As Type = GetType(wcfSelectItems)
			m_serviceHost = New ServiceModel.ServiceHost(serviceType, New Uri() {hostUri})
			Dim binding As ServiceModel.WSHttpBinding = CreateNewHttpBinding(GetType(wcfSelectItems).FullName)
			m_serviceHost.AddServiceEndpoint(GetType(ISelectItems), binding, "IAcadInProc")
			Dim smb = New ServiceModel.Description.ServiceMetadataBehavior()
			' This publishes the service metadata at the base address over HTTP GET.
			smb.HttpGetEnabled = True
			m_serviceHost.Description.Behaviors.Add(smb)
		Catch ex As Autodesk.AutoCAD.Runtime.Exception
			log.Error("EX 2. {0}", ex.ToString())
		End Try
		m_serviceHost.Open()
		log.Info("Listening on {0}", address)
	End Sub

	Private Shared Function CreateNewHttpBinding(ByVal name As String) As ServiceModel.WSHttpBinding
		Dim _binding As New ServiceModel.WSHttpBinding()
		_binding.Name = name
		' Opening and sending time out after one minute, while receiving may wait ten minutes.
		_binding.OpenTimeout = New TimeSpan(0, 1, 0)
		_binding.ReceiveTimeout = New TimeSpan(0, 10, 0)
		_binding.SendTimeout = New TimeSpan(0, 1, 0)
		_binding.BypassProxyOnLocal = False
		_binding.TransactionFlow = False
		_binding.HostNameComparisonMode = ServiceModel.HostNameComparisonMode.StrongWildcard
		' Integer.MaxValue leaves message and pool sizes in effect unlimited.
		_binding.MaxBufferPoolSize = Integer.MaxValue
		_binding.MaxReceivedMessageSize = Integer.MaxValue
		_binding.MessageEncoding = ServiceModel.WSMessageEncoding.Text
		_binding.TextEncoding = System.Text.Encoding.UTF8
		_binding.UseDefaultWebProxy = True
		_binding.AllowCookies = False
		_binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
		' The reader quotas still limit XML nesting to 12 levels and arrays to 16384 elements.
		_binding.ReaderQuotas.MaxDepth = 12
		_binding.ReaderQuotas.MaxArrayLength = 16384
		_binding.ReaderQuotas.MaxBytesPerRead = 4096
		_binding.ReaderQuotas.MaxNameTableCharCount = 16384
		_binding.ReliableSession.Ordered = False
		_binding.ReliableSession.InactivityTimeout = New TimeSpan(0, 10, 0)
		_binding.ReliableSession.Enabled = False
		' There is no transport or message security, and no client credentials are required.
		_binding.Security.Mode = ServiceModel.SecurityMode.None
		_binding.Security.Transport.ClientCredentialType = ServiceModel.HttpClientCredentialType.None
		_binding.Security.Message.ClientCredentialType = ServiceModel.MessageCredentialType.None

		Return _binding
	End Function


End Class
