' Stands in for Windows' Scripting.FileSystemObject (the scripting runtime), which Mono lacks: a
' plain working replacement with only the members the plug-in calls, on the real file system.
' CreateObject("Scripting.FileSystemObject") makes it by its ProgId. As on Windows, the paths it
' hands back join folder and name with "\" (MONO_IOMAP=all lets them open).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting
    <ComVisible(True), ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetFolder(folderPath As String) As Folder
            If Not Directory.Exists(folderPath) Then Throw New DirectoryNotFoundException("Path not found: " & folderPath)
            Return New Folder(folderPath)
        End Function

        Public Function FolderExists(folderSpec As String) As Boolean
            Return Directory.Exists(folderSpec)
        End Function

        Public Function CreateFolder(path As String) As Folder
            If Directory.Exists(path) Then Throw New IOException("File already exists: " & path)
            Directory.CreateDirectory(path)
            Return New Folder(path)
        End Function
    End Class

    ''' <summary>What a folder and a file both have: a path and a name.</summary>
    Public MustInherit Class Item
        Public ReadOnly Property Path As String

        Protected Sub New(path As String)
            Me.Path = path.TrimEnd("\"c, "/"c)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(Path)
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits Item

        Friend Sub New(path As String)
            MyBase.New(path)
        End Sub

        ''' <summary>The files in the folder, by name.</summary>
        Public ReadOnly Property Files As List(Of File)
            Get
                Return Directory.GetFiles(Path).Select(Function(f) New File(Me.Path & "\" & IO.Path.GetFileName(f))).OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property

        Public ReadOnly Property SubFolders As List(Of Folder)
            Get
                Return Directory.GetDirectories(Path).Select(Function(d) New Folder(Me.Path & "\" & IO.Path.GetFileName(d))).OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property
    End Class

    Public Class File
        Inherits Item

        Friend Sub New(path As String)
            MyBase.New(path)
        End Sub
    End Class
End Namespace
