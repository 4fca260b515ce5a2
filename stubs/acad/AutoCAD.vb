' Stand-in for AutoCAD, which can't be had here: only the types and members that the plug-in calls,
' working on a drawing held in memory.

Namespace Autodesk.AutoCAD.Runtime
	Public Interface IExtensionApplication
		Sub Initialize()
		Sub Terminate()
	End Interface

	<AttributeUsage(AttributeTargets.Method)>
	Public Class CommandMethodAttribute
		Inherits Attribute
		Public ReadOnly GlobalName As String
		Public Sub New(globalName As String)
			Me.GlobalName = globalName
		End Sub
	End Class

	Public Class Exception
		Inherits System.Exception
	End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
	''' <summary>An open drawing: its entities, by object name, and its command line.</summary>
	Public Class Document
		Public ReadOnly Editor As New EditorInput.Editor()
		Public ReadOnly GetAcadDocument As Interop.AcadDocument

		Public Sub New(ParamArray objectNames As String())
			GetAcadDocument = New Interop.AcadDocument(objectNames)
		End Sub

		''' <summary>Holds the drawing for one thread until the lock is disposed.</summary>
		Public Function LockDocument() As IDisposable
			Return New DocumentLock(Me)
		End Function

		Private Class DocumentLock
			Implements IDisposable
			Private ReadOnly locked As Document
			Public Sub New(locked As Document)
				Me.locked = locked
				Threading.Monitor.Enter(locked)
			End Sub
			Public Sub Dispose() Implements IDisposable.Dispose
				Threading.Monitor.Exit(locked)
			End Sub
		End Class
	End Class

	Public Class DocumentCollection
		Public Property MdiActiveDocument As Document
	End Class

	Namespace Core
		Public Class Application
			Public Shared ReadOnly DocumentManager As New DocumentCollection()

			''' <summary>The alert box, shown on the console.</summary>
			Public Shared Sub ShowAlertDialog(message As String)
				Console.WriteLine("Alert: " & message)
			End Sub
		End Class
	End Namespace
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
	''' <summary>The command line, shown on the console.</summary>
	Public Class Editor
		Public Sub WriteMessage(format As String, ParamArray args As Object())
			Console.WriteLine(format, args)
		End Sub
	End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop
	Public Class AcadDocument
		Friend ReadOnly Entities As New List(Of Common.AcadEntity)
		Public ReadOnly SelectionSets As New AcadSelectionSets(Me)

		Public Sub New(objectNames As String())
			For Each objectName In objectNames
				Entities.Add(New Common.AcadEntity With {.ObjectName = objectName})
			Next
		End Sub
	End Class

	''' <summary>The drawing's named selection sets: a name is taken until its set is deleted.</summary>
	Public Class AcadSelectionSets
		Private ReadOnly owner As AcadDocument
		Friend ReadOnly Names As New HashSet(Of String)
		Public Sub New(owner As AcadDocument)
			Me.owner = owner
		End Sub

		Public Function Add(name As String) As AcadSelectionSet
			If Not Names.Add(name) Then Throw New ArgumentException("The drawing already has a selection set named " & name)
			Return New AcadSelectionSet(owner, name)
		End Function
	End Class

	''' <summary>A named set of the drawing's entities; Count and For Each come from the set.</summary>
	Public Class AcadSelectionSet
		Inherits List(Of Common.AcadEntity)
		Private ReadOnly owner As AcadDocument
		Private ReadOnly name As String
		Public Sub New(owner As AcadDocument, name As String)
			Me.owner = owner
			Me.name = name
		End Sub

		Public Sub Delete()
			owner.SelectionSets.Names.Remove(name)
		End Sub

		Public Sub [Select](mode As Common.AcSelect)
			If mode = Common.AcSelect.acSelectionSetAll Then AddRange(owner.Entities)
		End Sub
	End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop.Common
	Public Enum AcSelect
		acSelectionSetAll
	End Enum

	Public Class AcadEntity
		Public Property ObjectName As String
	End Class
End Namespace
