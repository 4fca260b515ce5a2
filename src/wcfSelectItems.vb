' Implements the ISelectItems service that remote callers use to run the full-drawing selection
' inside AutoCAD. Each call refreshes the active document, selects all its entities through COM,
' reports the count to the log, the command line and an alert dialog, and logs each entity's name.
' Unlike the command version, errors are thrown back to the caller.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput

Imports System.ServiceModel
Imports System.ServiceModel.Description


''' <summary>
''' With a single instance and single concurrency, one object serves every call and handles calls
''' one at a time, so the activeDoc field is shared across calls.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single, _
 InstanceContextMode:=InstanceContextMode.Single)> _
Public Class wcfSelectItems
	Implements ISelectItems

	Dim log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
	Public activeDoc As Document = Core.Application.DocumentManager.MdiActiveDocument

	Public Sub SelectItems() Implements ISelectItems.SelectItems
		log.Info("This will crash")
		DoSelection()
	End Sub
	Public Sub DoSelection()
		Try
			' Re-reading here targets whichever drawing is active when the call arrives.
			activeDoc = Core.Application.DocumentManager.MdiActiveDocument

			' See http://stackoverflow.com/questions/20112055/systemaccesssystemobject-cannot-cast-comobject-to-interface
			Dim docLock = activeDoc.LockDocument()
			Using docLock
				Dim acadDoc As Autodesk.AutoCAD.Interop.AcadDocument = activeDoc.GetAcadDocument
				Dim ss As Autodesk.AutoCAD.Interop.AcadSelectionSet

				' This set name differs from "SSALL1", which the command version uses.
				ss = acadDoc.SelectionSets.Add("SSALL0")
				ss.Select(Autodesk.AutoCAD.Interop.Common.AcSelect.acSelectionSetAll)

				log.Trace("We have a selection of size = {0}", ss.Count)
				activeDoc.Editor.WriteMessage("We have a selection of size = {0}", ss.Count)
				Core.Application.ShowAlertDialog("We have a selection of size = " + ss.Count.ToString)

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
			log.Error(Err.Description)
			' Rethrowing passes the failure back through WCF to the client.
			Throw
		End Try
	End Sub

End Class
