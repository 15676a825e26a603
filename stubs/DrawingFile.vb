' Stands in for AutoCAD: the drawing file of the stand-in, a text format of its own (not DWG), read by
' DocumentCollection.Open and written by Database.SaveAs. A plain replacement, no part of AutoCAD.
'
' One record a line, its fields separated by "|", points written x,y; a line starting with "#" is a
' comment.
'   LAYER|name|colour index|plottable (1 or 0)
'   BLOCK|name[|dynamic block]  the entity records that follow define this block; an anonymous block
'                               (*U...) names the dynamic block it was made from when that was changed
'   LAYOUT|name|tab order       the entity records that follow lie in this layout ("Model" is model space)
'   LINE|layer|colour|x1,y1|x2,y2
'   LWPOLYLINE|layer|colour|closed (1 or 0)|x1,y1|x2,y2|...
'   INSERT|layer|colour|block name|x,y            the block, its origin placed at x,y
'   ACAD_PROXY_ENTITY|layer|colour|x1,y1|x2,y2    an object of an application that is not loaded
Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Friend Module DrawingFile
        Function Read(path As String) As Database
            Dim db As New Database(False)
            Dim owner As BlockTableRecord = Nothing
            For Each line In File.ReadAllLines(path)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim f = line.Split("|"c)
                Select Case f(0).ToUpperInvariant()
                    Case "LAYER" : db.AddLayer(f(1), CShort(f(2)), f(3) = "1")
                    Case "BLOCK" : owner = db.AddBlock(f(1)) : owner.DynamicBlock = f.ElementAtOrDefault(2)
                    Case "LAYOUT" : owner = db.AddLayout(f(1), CInt(f(2))).Block
                    Case Else : owner.AppendEntity(ReadEntity(db, f))
                End Select
            Next
            Return db
        End Function

        Private Function ReadEntity(db As Database, f As String()) As Entity
            Dim e As Entity
            Select Case f(0).ToUpperInvariant()
                Case "LINE" : e = New Line()
                Case "ACAD_PROXY_ENTITY" : e = New ProxyEntity()
                Case "LWPOLYLINE" : e = New Polyline() With {.Closed = f(3) = "1"}
                Case "INSERT" : e = New BlockReference(New Point3d(ReadPoint(f(4)).X, ReadPoint(f(4)).Y, 0), db.AddBlock(f(3)).ObjectId)
                Case Else : Throw New InvalidDataException("Unknown record " & f(0))
            End Select
            e.Layer = f(1)
            e.ColorIndex = CInt(f(2))
            If Not TypeOf e Is BlockReference Then e.Pts = f.Skip(If(TypeOf e Is Polyline, 4, 3)).Select(AddressOf ReadPoint).ToList()
            Return e
        End Function

        Function ReadPoint(text As String) As Point2d
            Dim xy = text.Split(","c)
            Return New Point2d(Double.Parse(xy(0), CultureInfo.InvariantCulture), Double.Parse(xy(1), CultureInfo.InvariantCulture))
        End Function

        ''' <summary>The record of an entity.</summary>
        Function Format(e As Entity) As String
            Dim f As New List(Of String) From {e.Kind, e.Layer, CStr(e.ColorIndex)}
            Dim insert = TryCast(e, BlockReference)
            If insert IsNot Nothing Then
                f.Add(insert.Block.Name)
                f.Add(WritePoint(insert.Pos.X, insert.Pos.Y))
            Else
                If TypeOf e Is Polyline Then f.Add(If(e.IsClosed, "1", "0"))
                f.AddRange(e.Pts.Select(Function(p) WritePoint(p.X, p.Y)))
            End If
            Return String.Join("|", f)
        End Function

        Private Function WritePoint(x As Double, y As Double) As String
            Return x.ToString(CultureInfo.InvariantCulture) & "," & y.ToString(CultureInfo.InvariantCulture)
        End Function

        Sub Write(db As Database, path As String)
            Dim lines As New List(Of String) From {"# AutoCAD stand-in drawing (format: stubs/DrawingFile.vb)"}
            For Each layer In db.Layers.Records.Select(Function(i) DirectCast(db.Open(i, False), LayerTableRecord))
                lines.Add(String.Join("|", "LAYER", layer.Name, layer.Color.ColorIndex, If(layer.IsPlottable, "1", "0")))
            Next
            For Each block In db.Blocks.Records.Select(Function(i) DirectCast(db.Open(i, False), BlockTableRecord)).Where(Function(b) Not b.IsLayout)
                lines.Add("BLOCK|" & block.Name & If(block.DynamicBlock Is Nothing, "", "|" & block.DynamicBlock))
                lines.AddRange(block.Entities().Select(AddressOf Format))
            Next
            For Each layout In db.Layouts.OrderBy(Function(l) l.TabOrder)
                lines.Add("LAYOUT|" & layout.LayoutName & "|" & layout.TabOrder)
                lines.AddRange(layout.Block.Entities().Select(AddressOf Format))
            Next
            File.WriteAllLines(path, lines)
        End Sub
    End Module
End Namespace
