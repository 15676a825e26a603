' Stands in for AutoCAD: the command attributes of Autodesk.AutoCAD.Runtime, read by the stand-in's
' command line (CommandLine.vb) when it loads a plug-in. A plain replacement, no part of AutoCAD.
Namespace Autodesk.AutoCAD.Runtime
    <Flags>
    Public Enum CommandFlags
        Session = &H200000
    End Enum

    ''' <summary>Names a public method as a command. Session commands run like the others here.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Friend ReadOnly GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.New(globalName)
        End Sub
    End Class

    ''' <summary>Where an assembly names classes so, only they are searched for commands.</summary>
    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
    Public NotInheritable Class CommandClassAttribute
        Inherits Attribute

        Friend ReadOnly Type As Type

        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class
End Namespace
