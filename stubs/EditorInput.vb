' Stands in for AutoCAD: the editor of Autodesk.AutoCAD.EditorInput that the plug-in uses, working
' on the current space of its drawing: window and crossing selections with selection filters, a pick
' typed on the command line, messages. A plain replacement, no part of AutoCAD.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        None = 5000
        [Error] = -5001
        Cancel = -5002
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(value As TypedValue())
            Values = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return DirectCast(ids.Clone(), ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class PromptEntityOptions
        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status : ObjectId = id
        End Sub
    End Class

    Public Class Editor
        Private Const Tolerance As Double = 0.000001
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Public Sub WriteMessage(message As String)
            CommandLine.Out.Write(message)
        End Sub

        ''' <summary>The entities of the current space that lie wholly inside the window.</summary>
        Public Function SelectWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return [Select](pt1, pt2, filter, False)
        End Function

        ''' <summary>Also the entities whose lines cross the window's border.</summary>
        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return [Select](pt1, pt2, filter, True)
        End Function

        Private Function [Select](pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter, crossing As Boolean) As PromptSelectionResult
            Dim x0 = Math.Min(pt1.X, pt2.X) - Tolerance, x1 = Math.Max(pt1.X, pt2.X) + Tolerance
            Dim y0 = Math.Min(pt1.Y, pt2.Y) - Tolerance, y1 = Math.Max(pt1.Y, pt2.Y) + Tolerance
            Dim ids As New List(Of ObjectId)
            For Each e In doc.Database.CurrentSpace.Entities()
                Dim lines = e.Segments()
                Dim inside = lines.Count > 0 AndAlso lines.All(Function(s) s.All(Function(p) p.X >= x0 AndAlso p.X <= x1 AndAlso p.Y >= y0 AndAlso p.Y <= y1))
                If (inside OrElse crossing AndAlso lines.Any(Function(s) Meets(s(0), s(1), x0, y0, x1, y1))) AndAlso Matches(e, filter.Values, 0, "AND") Then ids.Add(e.ObjectId)
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray()))
        End Function

        ''' <summary>True when the line a-b meets the closed box (Liang-Barsky clipping).</summary>
        Private Shared Function Meets(a As Point2d, b As Point2d, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Boolean
            Dim p = {a.X - b.X, b.X - a.X, a.Y - b.Y, b.Y - a.Y}
            Dim q = {a.X - x0, x1 - a.X, a.Y - y0, y1 - a.Y}
            Dim t0 As Double = 0, t1 As Double = 1
            For i = 0 To 3
                If p(i) = 0 Then
                    If q(i) < 0 Then Return False
                ElseIf p(i) < 0 Then
                    t0 = Math.Max(t0, q(i) / p(i))
                Else
                    t1 = Math.Min(t1, q(i) / p(i))
                End If
            Next
            Return t0 <= t1
        End Function

        ''' <summary>
        ''' Evaluates a selection filter from index i to the end of its group: code 0 type names,
        ''' 2 block names and 8 layers, each a comma-separated list of wildcard patterns, grouped
        ''' by the -4 operators &lt;OR ... OR&gt;, &lt;AND ... AND&gt; and &lt;NOT ... NOT&gt;.
        ''' </summary>
        Private Shared Function Matches(e As Entity, values As TypedValue(), ByRef i As Integer, group As String) As Boolean
            Dim all = True, any = False
            Do While i < values.Length
                Dim v = values(i)
                i += 1
                Dim result As Boolean
                If v.TypeCode = DxfCode.Operator Then
                    Dim op = CStr(v.Value).Trim().ToUpperInvariant()
                    If op.EndsWith(">") Then Exit Do
                    result = Matches(e, values, i, op.TrimStart("<"c))
                Else
                    Dim name As String = Nothing
                    Select Case v.TypeCode
                        Case DxfCode.Start : name = e.Kind
                        Case DxfCode.BlockName : If TypeOf e Is BlockReference Then name = DirectCast(e, BlockReference).Block.Name
                        Case DxfCode.LayerName : name = e.Layer
                    End Select
                    result = name IsNot Nothing AndAlso CStr(v.Value).Split(","c).Any(Function(pattern) name.ToUpperInvariant() Like pattern.Trim().ToUpperInvariant())
                End If
                all = all And result
                any = any Or result
            Loop
            Select Case group
                Case "OR" : Return any
                Case "NOT" : Return Not all
                Case Else : Return all
            End Select
        End Function

        ''' <summary>
        ''' Writes the prompt and takes a point x,y from the command line: the entity drawn through
        ''' it, within a pick box of a hundredth of the view's height, is picked. An empty answer
        ''' gives None, the end of input or *Cancel* gives Cancel, and a point that picks nothing
        ''' gives Error.
        ''' </summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            CommandLine.Out.Write(options.Message & " ")
            Dim answer = CommandLine.In.ReadLine()
            If answer Is Nothing OrElse answer.Trim() = "*Cancel*" Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
            If answer.Trim() = "" Then Return New PromptEntityResult(PromptStatus.None, ObjectId.Null)
            Dim pick As Point2d
            Try
                pick = DrawingFile.ReadPoint(answer)
            Catch ex As SystemException
                Return New PromptEntityResult(PromptStatus.Error, ObjectId.Null)
            End Try
            Dim box = DirectCast(CurrentViewportObjectId.GetObject(OpenMode.ForRead), ViewportTableRecord).Height / 100 + Tolerance
            Dim picked = doc.Database.CurrentSpace.Entities().LastOrDefault(
                Function(e) e.Segments().Any(Function(s) Meets(s(0), s(1), pick.X - box, pick.Y - box, pick.X + box, pick.Y + box)))
            If picked Is Nothing Then Return New PromptEntityResult(PromptStatus.Error, ObjectId.Null)
            Return New PromptEntityResult(PromptStatus.OK, picked.ObjectId)
        End Function

        ''' <summary>Draws on the screen only; the stand-in has none.</summary>
        Public Sub DrawVector(from As Point3d, [to] As Point3d, color As Integer, drawHighlighted As Boolean)
        End Sub

        ''' <summary>A layout's entities are always worked on in its paper space here.</summary>
        Public Sub SwitchToPaperSpace()
        End Sub

        Public ReadOnly Property CurrentViewportObjectId As ObjectId
            Get
                Return doc.Database.ViewportId
            End Get
        End Property
    End Class
End Namespace
