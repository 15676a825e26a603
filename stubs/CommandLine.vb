' Stands in for AutoCAD: its command line, the host's part and no more. A plain replacement, no part
' of AutoCAD. It loads a plug-in as NETLOAD does, opens the drawing given (or a new, unnamed one) and
' runs each typed command on the UI thread while a WinForms message loop keeps the plug-in's
' dialogs working. Of AutoCAD's own commands it knows only ZOOM All/Extents. End of input, or QUIT,
' ends it.
'   MONO_IOMAP=all mono AcadStandIn.exe <plug-in dll> [drawing]
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports WinForms = System.Windows.Forms

Public NotInheritable Class CommandLine
    ''' <summary>Where prompts and messages go, and where answers to prompts come from.</summary>
    Public Shared Property Out As TextWriter = Console.Out
    Public Shared Property [In] As TextReader = Console.In
    Private Shared commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Registers the CommandMethod commands of the plug-in's public classes, or, where the assembly
    ''' names CommandClass classes, of those only. A name registered twice refuses the whole load.
    ''' </summary>
    Public Shared Sub Load(plugIn As Assembly)
        Dim classes = plugIn.GetCustomAttributes(Of CommandClassAttribute)().Select(Function(a) a.Type).ToList()
        If classes.Count = 0 Then classes = plugIn.GetExportedTypes().ToList()
        Dim found As New Dictionary(Of String, MethodInfo)(commands, StringComparer.OrdinalIgnoreCase)
        For Each method In classes.SelectMany(Function(c) c.GetMethods())
            For Each commandMethod In method.GetCustomAttributes(Of CommandMethodAttribute)()
                If found.ContainsKey(commandMethod.GlobalName) Then
                    Throw New InvalidOperationException("eDuplicateKey: the command " & commandMethod.GlobalName.ToUpperInvariant() & " is defined twice")
                End If
                found.Add(commandMethod.GlobalName, method)
            Next
        Next
        commands = found
    End Sub

    ''' <summary>
    ''' Runs a typed line. As in AutoCAD, a space ends a word: each word is a command, or the option
    ''' of the ZOOM before it.
    ''' </summary>
    Public Shared Sub Execute(line As String)
        Dim words As New Queue(Of String)(line.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries).Select(Function(w) w.TrimStart("."c, "_"c)))
        Do While words.Count > 0
            Dim name = words.Dequeue()
            If name.Equals("ZOOM", StringComparison.OrdinalIgnoreCase) Then
                Zoom(If(words.Count > 0, words.Dequeue(), ""))
            ElseIf name <> "" Then
                Run(name)
            End If
        Loop
    End Sub

    ''' <summary>The host's own ZOOM: All or Extents shows the extents of the active drawing.</summary>
    Private Shared Sub Zoom(value As String)
        If value.Equals("ALL", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("EXTENTS", StringComparison.OrdinalIgnoreCase) Then
            CType(Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication).ZoomExtents()
        Else
            Out.WriteLine("ZOOM takes All or Extents.")
        End If
    End Sub

    ''' <summary>A command runs on an instance of its class kept for the active drawing, as AutoCAD keeps one.</summary>
    Private Shared Sub Run(name As String)
        Dim method As MethodInfo = Nothing
        If Not commands.TryGetValue(name, method) Then
            Out.WriteLine("Unknown command """ & name.ToUpperInvariant() & """.")
            Return
        End If
        Dim target As Object = Nothing
        If Not method.IsStatic Then
            Dim instances = Application.DocumentManager.MdiActiveDocument.CommandObjects
            If Not instances.TryGetValue(method.DeclaringType, target) Then
                target = Activator.CreateInstance(method.DeclaringType)
                instances.Add(method.DeclaringType, target)
            End If
        End If
        Try
            method.Invoke(target, Nothing)
        Catch ex As TargetInvocationException
            Out.WriteLine("; error: " & ex.InnerException.Message)
        End Try
    End Sub

    ''' <summary>Typed lines, read on a thread of their own and taken on the UI thread.</summary>
    Private NotInheritable Class TypedLines
        Inherits TextReader
        Friend ReadOnly Lines As New BlockingCollection(Of String)

        Public Overrides Function ReadLine() As String
            Dim line As String = Nothing
            If Lines.TryTake(line, Timeout.Infinite) Then Return line
            Return Nothing
        End Function
    End Class

    Public Shared Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: mono AcadStandIn.exe <plug-in dll> [drawing]")
            Environment.Exit(2)
        End If
        Try
            Load(Assembly.LoadFrom(args(0)))
            If args.Length > 1 Then Application.DocumentManager.Open(args(1), False) Else Application.DocumentManager.AddNew()
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try
        Dim typed As New TypedLines()
        [In] = typed
        Dim reader As New Thread(Sub()
                                     Dim line = Console.ReadLine()
                                     Do While line IsNot Nothing
                                         typed.Lines.Add(line)
                                         line = Console.ReadLine()
                                     Loop
                                     typed.Lines.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Dim busy = False
        Dim timer As New WinForms.Timer() With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   If busy OrElse typed.Lines.Count = 0 AndAlso Not typed.Lines.IsCompleted Then Return
                                   busy = True
                                   Dim line = typed.ReadLine()
                                   If line Is Nothing OrElse line.Trim().Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then
                                       timer.Stop()
                                       WinForms.Application.Exit()
                                       Return
                                   End If
                                   If Console.IsInputRedirected Then Out.WriteLine(line)
                                   Execute(line)
                                   Out.Write("Command: ")
                                   busy = False
                               End Sub
        Out.Write("Command: ")
        timer.Start()
        WinForms.Application.Run()
    End Sub
End Class
