' Stand-in for AutoCAD's host: acad.exe <plug-in dll> <drawing file>. It opens the drawing, loads the
' plug-in and initializes it, runs the typed commands read from standard input, a line each, and
' terminates the plug-in at the end of input or on QUIT.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Module Host
	Sub Main(args As String())
		Core.Application.DocumentManager.MdiActiveDocument = New Document(File.ReadAllLines(args(1)))
		Dim plugin = Assembly.LoadFrom(args(0))
		Dim applications = plugin.GetTypes().Where(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t)).
			Select(Function(t) CType(Activator.CreateInstance(t), IExtensionApplication)).ToList()
		For Each application In applications
			application.Initialize()
		Next
		Dim methods = plugin.GetTypes().SelectMany(Function(t) t.GetMethods()).ToList()
		Dim commandObjects As New Dictionary(Of Type, Object)
		Dim command = Console.ReadLine()?.Trim()
		Do Until command Is Nothing OrElse command.ToUpper() = "QUIT"
			Dim method = methods.FirstOrDefault(
				Function(m) m.GetCustomAttributes(Of CommandMethodAttribute)().Any(
					Function(a) String.Equals(a.GlobalName, command, StringComparison.OrdinalIgnoreCase)))
			If method Is Nothing Then
				Console.WriteLine("Unknown command: ""{0}""", command)
			Else
				If Not commandObjects.ContainsKey(method.DeclaringType) Then
					commandObjects(method.DeclaringType) = Activator.CreateInstance(method.DeclaringType)
				End If
				method.Invoke(commandObjects(method.DeclaringType), Nothing)
			End If
			command = Console.ReadLine()?.Trim()
		Loop
		For Each application In applications
			application.Terminate()
		Next
	End Sub
End Module
