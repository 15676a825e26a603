' Stands in for AutoCAD: the application, its drawings and system variables
' (Autodesk.AutoCAD.ApplicationServices and its Core) and the COM application object
' (Autodesk.AutoCAD.Interop) that the plug-in uses. A plain replacement, no part of AutoCAD.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Private Shared ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"BACKGROUNDPLOT", CShort(2)}}

        Protected Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        ''' <summary>DWGTITLED, TILEMODE, TDUCREATE and TDUUPDATE are read from the active drawing.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim doc = DocumentManager.MdiActiveDocument
            Select Case name.ToUpperInvariant()
                Case "DWGTITLED" : Return CShort(If(doc.Titled, 1, 0))
                Case "TILEMODE" : Return CShort(If(doc.Database.TileMode, 1, 0))
                Case "TDUCREATE" : Return doc.Database.Created.ToUniversalTime().ToOADate() + 2415018.5
                Case "TDUUPDATE" : Return doc.Database.Updated.ToUniversalTime().ToOADate() + 2415018.5
            End Select
            If Not variables.ContainsKey(name) Then Throw New ArgumentException("eInvalidInput: " & name)
            Return variables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If name.Equals("TILEMODE", StringComparison.OrdinalIgnoreCase) Then
                DocumentManager.MdiActiveDocument.Database.SetTileMode(CInt(value) = 1)
            ElseIf variables.ContainsKey(name) Then
                variables(name) = value
            Else
                Throw New ArgumentException("eInvalidInput: " & name)
            End If
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
        Inherits Core.Application

        ''' <summary>The COM application object, called late-bound.</summary>
        Public Shared ReadOnly Property AcadApplication As Object = New Interop.AcadApplication()

        Public Shared Function ShowModalDialog(formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Private ReadOnly documents As New List(Of Document)

        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return documents.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Opens a drawing file and makes it the active drawing. Like AutoCAD's window while it opens a
        ''' drawing, it handles the messages waiting meanwhile (a dialog's Stop button, say).
        ''' </summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            System.Windows.Forms.Application.DoEvents()
            Dim db = DrawingFile.Read(fileName)
            db.SetFile(fileName)
            Return Add(New Document(db, True))
        End Function

        ''' <summary>A new, unnamed drawing, made the active one.</summary>
        Friend Function AddNew() As Document
            Return Add(New Document(New Database(), False))
        End Function

        Private Function Add(doc As Document) As Document
            documents.Add(doc)
            CType(Application.AcadApplication, Interop.AcadApplication).ZoomExtents()
            Return doc
        End Function

        ''' <summary>The drawing opened before the closed one becomes active again.</summary>
        Friend Sub Close(doc As Document)
            documents.Remove(doc)
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend ReadOnly Titled As Boolean
        ''' <summary>The instances of command classes that run this drawing's commands.</summary>
        Friend ReadOnly CommandObjects As New Dictionary(Of Type, Object)

        Friend Sub New(db As Database, titled As Boolean)
            Database = db
            Me.Titled = titled
            Editor = New Editor(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(Titled, Database.Filename, "Drawing1.dwg")
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function

        ''' <summary>Closes the drawing without saving it.</summary>
        Public Sub CloseAndDiscard()
            Application.DocumentManager.Close(Me)
        End Sub
    End Class

    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop
    Public NotInheritable Class AcadApplication
        ''' <summary>Sets the view of the active drawing to the extents of its current space.</summary>
        Public Sub ZoomExtents()
            Dim db = ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim ext = Database.ExtentsOf(db.CurrentSpace.Entities())
            Dim view = DirectCast(db.ViewportId.GetObject(OpenMode.ForWrite), ViewportTableRecord)
            ' An empty space shows the default limits, 420 x 297.
            If ext.MinPoint.X > ext.MaxPoint.X Then ext = New Extents3d(New Point3d(0, 0, 0), New Point3d(420, 297, 0))
            view.CenterPoint = New Point2d((ext.MinPoint.X + ext.MaxPoint.X) / 2, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2)
            view.Width = ext.MaxPoint.X - ext.MinPoint.X
            view.Height = ext.MaxPoint.Y - ext.MinPoint.Y
        End Sub

        ''' <summary>As ZoomExtents: the stand-in's drawings have no limits.</summary>
        Public Sub ZoomAll()
            ZoomExtents()
        End Sub
    End Class
End Namespace
