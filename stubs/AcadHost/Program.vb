' The host example: does AutoCAD's part in loading GarbeRen and no more (it stands in for the CAD
' program that loads the plug-ins). It loads the plug-in assemblies named on its command line, calls
' each IExtensionApplication's Initialize (an assembly whose Initialize throws is reported and its
' commands are not registered), registers the commands of the <Assembly: CommandClass> classes (or,
' where an assembly names none, of its classes with CommandMethod attributes), then reads standard
' input: a line that names a registered command runs it, and the running command's prompts read the
' lines after it through the stand-in's Editor.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Module Program

    Private ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Instances As New Dictionary(Of Type, Object)
    Private ReadOnly Apps As New List(Of IExtensionApplication)

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: AcadHost <plug-in.dll> [<plug-in.dll> ...]")
            Return 2
        End If
        If Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then Core.Application.DocumentManager.Add("")
        For Each path In args
            Load(System.IO.Path.GetFullPath(path))
        Next
        Document.CommandRunner = AddressOf RunCommand

        ' A prompt with no queued reply reads the next line of standard input.
        Editor.ReplySource = AddressOf Console.ReadLine
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Dim name = line.Trim()
            If Not RunCommand(name) AndAlso name <> "" Then Console.WriteLine("Unknown command """ & name & """.")
            line = Console.ReadLine()
        End While

        For Each app In Apps
            Try
                app.Terminate()
            Catch ex As System.Exception
                Console.WriteLine("Terminate of " & app.GetType().FullName & " failed: " & ex.Message)
            End Try
        Next
        Return 0
    End Function

    Private Sub Load(path As String)
        Dim asm As Assembly
        Try
            asm = Assembly.LoadFrom(path)
        Catch ex As System.Exception
            Console.WriteLine("Can't load " & path & ": " & ex.Message)
            Return
        End Try
        Dim types As Type()
        Try
            types = asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        ' A type that can't load here (one holding WPF fields under Mono) is neither an application nor a command class.
        types = types.Where(Function(x) Loads(x)).ToArray()
        For Each t In types.Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Dim app = CType(Activator.CreateInstance(t), IExtensionApplication)
            Try
                app.Initialize()
                Apps.Add(app)
            Catch ex As System.Exception
                Dim inner = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                ' Names the plug-in's innermost method on the way, e.g. the licence check that stopped it.
                Dim where = If(inner.StackTrace, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).FirstOrDefault(Function(l) l.StartsWith("at GarbeRen."))
                Console.WriteLine(asm.GetName().Name & ": Initialize of " & t.FullName & " failed" & If(where Is Nothing, "", " " & where.Split("("c)(0).TrimEnd()) & " (" & inner.GetType().FullName & ": " & inner.Message & "); its commands are not registered.")
                Return
            End Try
        Next
        Dim classes = asm.GetCustomAttributes(Of CommandClassAttribute)().Select(Function(a) a.Type).ToList()
        If classes.Count = 0 Then classes = types.Where(Function(t) t.IsPublic).ToList()
        Dim count = 0
        For Each t In classes
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                For Each cm In m.GetCustomAttributes(Of CommandMethodAttribute)()
                    Commands(cm.GlobalName) = m
                    count += 1
                Next
            Next
        Next
        Console.WriteLine(asm.GetName().Name & ": " & count & " commands registered.")
    End Sub

    Private Function Loads(t As Type) As Boolean
        Try
            ' Asking for assignability makes the runtime lay the type out, which fails for such a type.
            Return GetType(Object).IsAssignableFrom(t)
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>Runs a registered command (instance commands on one object of their class); False if there is none.</summary>
    Private Function RunCommand(name As String) As Boolean
        Dim m As MethodInfo = Nothing
        If Not Commands.TryGetValue(name, m) Then Return False
        Console.WriteLine("Command: " & name)
        Try
            Dim target As Object = Nothing
            If Not m.IsStatic AndAlso Not Instances.TryGetValue(m.DeclaringType, target) Then
                target = Activator.CreateInstance(m.DeclaringType)
                Instances(m.DeclaringType) = target
            End If
            m.Invoke(target, Nothing)
        Catch ex As TargetInvocationException
            Console.WriteLine(name & " failed: " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
        End Try
        Return True
    End Function

End Module
