' Stands in for AutoCAD: the drawing database of Autodesk.AutoCAD.DatabaseServices that the plug-in
' uses (objects and ids, layer and block tables, layouts, extents, Wblock and SaveAs). A plain
' replacement, no part of AutoCAD. Drawings are files in the stand-in's own text format
' (DrawingFile.vb). A transaction does not roll back: what is changed stays changed.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DwgVersion
        AC1015 = 23
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        BlockName = 2
        LayerName = 8
    End Enum

    Public Structure TypedValue
        Friend ReadOnly TypeCode As Short, Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Db As Database, Handle As Integer
        Public Shared ReadOnly Null As ObjectId

        Friend Sub New(db As Database, handle As Integer)
            Me.Db = db : Me.Handle = handle
        End Sub

        Public Function GetObject(mode As OpenMode) As DBObject
            ' The mode is ignored, so an object asked for ForRead can still be changed here;
            ' AutoCAD throws eNotOpenForWrite when a read-opened object is modified. This call
            ' also needs no open transaction, unlike AutoCAD's ObjectId.GetObject.
            Return Db.Open(Me, False)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Db Is b.Db AndAlso a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Friend ReadOnly Ids As New List(Of ObjectId)

        Public Function Add(value As ObjectId) As Integer
            Ids.Add(value)
            Return Ids.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Ids(index)
            End Get
        End Property

        Public Sub Clear()
            Ids.Clear()
        End Sub
    End Class

    Public Structure Extents2d
        Public ReadOnly Property MinPoint As Point2d
        Public ReadOnly Property MaxPoint As Point2d

        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            MinPoint = New Point2d(minX, minY)
            MaxPoint = New Point2d(maxX, maxY)
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            [Set](min, max)
        End Sub

        Public Sub [Set](min As Point3d, max As Point3d)
            _MinPoint = min
            _MaxPoint = max
        End Sub

        Public Sub AddExtents(src As Extents3d)
            [Set](New Point3d(Math.Min(MinPoint.X, src.MinPoint.X), Math.Min(MinPoint.Y, src.MinPoint.Y), Math.Min(MinPoint.Z, src.MinPoint.Z)),
                  New Point3d(Math.Max(MaxPoint.X, src.MaxPoint.X), Math.Max(MaxPoint.Y, src.MaxPoint.Y), Math.Max(MaxPoint.Z, src.MaxPoint.Z)))
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & MinPoint.ToString() & "," & MaxPoint.ToString() & ")"
        End Function
    End Structure

    Public MustInherit Class DBObject
        Friend Id As ObjectId, IsErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return Id
            End Get
        End Property

        Public Sub [Erase](erasing As Boolean)
            IsErased = erasing
        End Sub

        ''' <summary>
        ''' Empty here, because the open mode is never enforced; in AutoCAD this switches a
        ''' read-opened object to write.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub
    End Class

    ''' <summary>
    ''' An entity is drawn as lines from point to point (Pts, closed when IsClosed); Kind is its DXF
    ''' name, its type name in selection filters and in the drawing file.
    ''' </summary>
    Public MustInherit Class Entity
        Inherits DBObject
        Friend ReadOnly Kind As String
        Friend Pts As New List(Of Point2d)
        Friend IsClosed As Boolean
        Public Property Layer As String = "0"
        Public Property ColorIndex As Integer = 256

        Protected Sub New(kind As String)
            Me.Kind = kind
        End Sub

        ''' <summary>
        ''' Always resets to layer "0" and colour 256 (ByLayer); AutoCAD takes the layer and colour
        ''' from the database's current settings, such as CLAYER.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
            Layer = "0"
            ColorIndex = 256
        End Sub

        ''' <summary>The lines the entity is drawn with, in world coordinates.</summary>
        Friend Overridable Function Segments() As List(Of Point2d())
            Dim lines As New List(Of Point2d())
            For i = 0 To Pts.Count - 2
                lines.Add({Pts(i), Pts(i + 1)})
            Next
            If IsClosed AndAlso Pts.Count > 2 Then lines.Add({Pts(Pts.Count - 1), Pts(0)})
            If Pts.Count = 1 Then lines.Add({Pts(0), Pts(0)})
            Return lines
        End Function

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim points = Segments().SelectMany(Function(s) s).ToList()
                If points.Count = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Return New Extents3d(New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), 0),
                                     New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), 0))
            End Get
        End Property

        Public ReadOnly Property Bounds As Extents3d?
            Get
                If Segments().Count = 0 Then Return Nothing
                Return GeometricExtents
            End Get
        End Property

        ''' <summary>A copy, not in any database, moved by (dx, dy).</summary>
        Friend Overridable Function Copy(dx As Double, dy As Double) As Entity
            Dim c = DirectCast(MemberwiseClone(), Entity)
            c.Id = ObjectId.Null
            c.Pts = Pts.Select(Function(p) New Point2d(p.X + dx, p.Y + dy)).ToList()
            Return c
        End Function
    End Class

    Friend Class Line
        Inherits Entity

        Public Sub New()
            MyBase.New("LINE")
        End Sub
    End Class

    ''' <summary>An object of an application that is not loaded; it cannot be copied to another drawing.</summary>
    Friend Class ProxyEntity
        Inherits Entity

        Public Sub New()
            MyBase.New("ACAD_PROXY_ENTITY")
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity

        Public Sub New()
            MyBase.New("LWPOLYLINE")
        End Sub

        ''' <summary>
        ''' The bulge and both widths are ignored, so every segment is straight and the extents
        ''' cover only the vertices; AutoCAD draws a nonzero bulge as an arc and keeps the widths.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Pts.Insert(index, pt)
        End Sub

        Public Property Closed As Boolean
            Get
                Return IsClosed
            End Get
            Set(value As Boolean)
                IsClosed = value
            End Set
        End Property
    End Class

    ''' <summary>An insert of a block: the block's entities with its origin moved to the insertion point.</summary>
    Public Class BlockReference
        Inherits Entity
        Friend BlockId As ObjectId, Pos As Point3d

        Friend Sub New(position As Point3d, blockTableRecord As ObjectId)
            MyBase.New("INSERT")
            BlockId = blockTableRecord
            Pos = position
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return BlockId
            End Get
        End Property

        Friend ReadOnly Property Block As DatabaseServices.BlockTableRecord
            Get
                Return DirectCast(BlockId.Db.Open(BlockId, False), DatabaseServices.BlockTableRecord)
            End Get
        End Property

        ''' <summary>The dynamic block that the inserted anonymous block was made from; else the inserted block.</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                If Block.DynamicBlock Is Nothing Then Return BlockId
                Return BlockId.Db.Blocks(Block.DynamicBlock)
            End Get
        End Property

        Friend Overrides Function Segments() As List(Of Point2d())
            Return Block.Entities().SelectMany(Function(e) e.Segments()).Select(
                Function(s) s.Select(Function(p) New Point2d(p.X + Pos.X, p.Y + Pos.Y)).ToArray()).ToList()
        End Function

        Friend Overrides Function Copy(dx As Double, dy As Double) As Entity
            Dim c = DirectCast(MyBase.Copy(dx, dy), BlockReference)
            c.Pos = New Point3d(Pos.X + dx, Pos.Y + dy, Pos.Z)
            Return c
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Friend ReadOnly Records As New List(Of ObjectId)

        Private Function Named(key As String) As IEnumerable(Of ObjectId)
            Return Records.Where(Function(id) String.Equals(DirectCast(id.GetObject(OpenMode.ForRead), SymbolTableRecord).Name, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                ' Throws a .NET KeyNotFoundException; AutoCAD throws its own
                ' Autodesk.AutoCAD.Runtime.Exception with eKeyNotFound, so a handler for that
                ' exception type will not catch this one.
                If Not Has(key) Then Throw New KeyNotFoundException("eKeyNotFound: " & key)
                Return Named(key).First()
            End Get
        End Property

        Public Function Has(key As String) As Boolean
            Return Named(key).Any()
        End Function

        ''' <summary>
        ''' No name check is made, so a duplicate name adds a second record, and Item and Has find
        ''' only the first of them; AutoCAD rejects a duplicate record name.
        ''' </summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            Records.Add(Id.Db.AddObject(value))
            Return value.ObjectId
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Public Property IsPlottable As Boolean = True
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Ids As New List(Of ObjectId)
        Friend IsLayout As Boolean
        ''' <summary>The name of the dynamic block that this anonymous block was made from, if any.</summary>
        Friend DynamicBlock As String

        Public Function AppendEntity(entity As Entity) As ObjectId
            Ids.Add(Id.Db.AddObject(entity))
            Return entity.ObjectId
        End Function

        Friend Function Entities() As IEnumerable(Of Entity)
            Return Ids.Select(Function(i) DirectCast(Id.Db.Open(i, True), Entity)).Where(Function(e) Not e.IsErased)
        End Function
    End Class

    Public Class ViewportTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(value As ObjectId)
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Entries come in the order of their keys, as AutoCAD keeps them.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Entries As New SortedDictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.Values.Select(Function(id) New DBDictionaryEntry(id)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Layout
        Inherits PlotSettings
        Friend BlockId As ObjectId
        Public ReadOnly Property LayoutName As String
        Public ReadOnly Property TabOrder As Integer

        Friend Sub New(name As String, tabOrder As Integer)
            MyBase.New(name = "Model")
            LayoutName = name
            Me.TabOrder = tabOrder
        End Sub

        Friend ReadOnly Property Block As BlockTableRecord
            Get
                Return DirectCast(BlockId.GetObject(OpenMode.ForRead), BlockTableRecord)
            End Get
        End Property

        ''' <summary>The extents of what the layout holds.</summary>
        Public ReadOnly Property Extents As Extents3d
            Get
                Return Database.ExtentsOf(Block.Entities())
            End Get
        End Property
    End Class

    ''' <summary>Acts on the active drawing.</summary>
    Public NotInheritable Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager()

        Private Shared ReadOnly Property Db As Database
            Get
                Return Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property

        Public Property CurrentLayout As String
            Get
                Return Db.CurrentLayout
            End Get
            Set(value As String)
                Db.SetCurrentLayout(value)
            End Set
        End Property

        Public Function GetLayoutId(name As String) As ObjectId
            Return Db.LayoutOf(name).ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            Return id.Db.Open(id, openErased)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' As in ObjectId.GetObject, the mode is ignored. Objects are read from their database
        ''' directly, not through this transaction.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            Return id.Db.Open(id, openErased)
        End Function

        ''' <summary>
        ''' Does nothing. AppendEntity and SymbolTable.Add have already put the object into the
        ''' database, and it stays there even when this is never called; AutoCAD needs this call to
        ''' tie a new object to the transaction.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly objects As New List(Of DBObject)
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LayoutDictionaryId As ObjectId
        Public ReadOnly Property Filename As String = ""
        Friend ViewportId As ObjectId
        Friend CurrentLayout As String = "Model"
        Private lastPaperLayout As String
        Friend Created As Date = Date.Now, Updated As Date = Date.Now

        ''' <summary>A new drawing: layer 0, model space and one paper-space layout.</summary>
        Public Sub New()
            Me.New(True)
        End Sub

        Friend Sub New(withLayout1 As Boolean)
            LayerTableId = AddObject(New LayerTable())
            BlockTableId = AddObject(New BlockTable())
            LayoutDictionaryId = AddObject(New DBDictionary())
            ViewportId = AddObject(New ViewportTableRecord With {.Name = "*Active"})
            AddLayer("0", 7, True)
            AddLayout("Model", 0)
            If withLayout1 Then AddLayout("Layout1", 1)
        End Sub

        Friend Function AddObject(obj As DBObject) As ObjectId
            objects.Add(obj)
            obj.Id = New ObjectId(Me, objects.Count)
            Return obj.Id
        End Function

        Friend Function Open(id As ObjectId, openErased As Boolean) As DBObject
            If id.Db IsNot Me Then Throw New ArgumentException("eNullObjectId")
            Dim obj = objects(id.Handle - 1)
            If obj.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            Return obj
        End Function

        Friend ReadOnly Property Layers As LayerTable
            Get
                Return DirectCast(Open(LayerTableId, False), LayerTable)
            End Get
        End Property

        Friend ReadOnly Property Blocks As BlockTable
            Get
                Return DirectCast(Open(BlockTableId, False), BlockTable)
            End Get
        End Property

        Friend ReadOnly Property Layouts As IEnumerable(Of Layout)
            Get
                Return DirectCast(Open(LayoutDictionaryId, False), DBDictionary).Entries.Values.Select(Function(i) DirectCast(Open(i, False), Layout))
            End Get
        End Property

        ''' <summary>The layer of that name; a layer that is there already takes the new colour and plot flag.</summary>
        Friend Sub AddLayer(name As String, colorIndex As Short, plottable As Boolean)
            Dim layer = If(Layers.Has(name), DirectCast(Open(Layers(name), False), LayerTableRecord), New LayerTableRecord With {.Name = name})
            layer.Color = Color.FromColorIndex(ColorMethod.ByAci, colorIndex)
            layer.IsPlottable = plottable
            If layer.Id.Db Is Nothing Then Layers.Add(layer)
        End Sub

        Friend Function AddBlock(name As String) As BlockTableRecord
            If Blocks.Has(name) Then Return DirectCast(Open(Blocks(name), False), BlockTableRecord)
            Dim block As New BlockTableRecord With {.Name = name}
            Blocks.Add(block)
            Return block
        End Function

        Friend Function AddLayout(name As String, tabOrder As Integer) As Layout
            Dim existing = FindLayout(name)
            If existing IsNot Nothing Then Return existing
            Dim isModel = name.Equals("Model", StringComparison.OrdinalIgnoreCase)
            Dim block = AddBlock(If(isModel, BlockTableRecord.ModelSpace, "*Paper_Space" & Layouts.Count(Function(l) Not l.ModelType)))
            block.IsLayout = True
            Dim layout As New Layout(If(isModel, "Model", name), tabOrder) With {.BlockId = block.ObjectId}
            DirectCast(Open(LayoutDictionaryId, False), DBDictionary).Entries(layout.LayoutName) = AddObject(layout)
            Return layout
        End Function

        Private Function FindLayout(name As String) As Layout
            Return Layouts.FirstOrDefault(Function(l) l.LayoutName.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function LayoutOf(name As String) As Layout
            Dim layout = FindLayout(name)
            If layout Is Nothing Then Throw New ArgumentException("eInvalidInput: no layout " & name)
            Return layout
        End Function

        Friend Sub SetCurrentLayout(name As String)
            CurrentLayout = LayoutOf(name).LayoutName
            If Not TileMode Then lastPaperLayout = CurrentLayout
        End Sub

        ''' <summary>TILEMODE: 1 makes model space current, 0 the paper-space layout used last.</summary>
        Friend Sub SetTileMode(model As Boolean)
            If model Then
                CurrentLayout = "Model"
            ElseIf TileMode Then
                SetCurrentLayout(If(lastPaperLayout, Layouts.Where(Function(l) Not l.ModelType).OrderBy(Function(l) l.TabOrder).First().LayoutName))
            End If
        End Sub

        ''' <summary>Model space, or the paper space of the current layout.</summary>
        Friend ReadOnly Property CurrentSpace As BlockTableRecord
            Get
                Return LayoutOf(CurrentLayout).Block
            End Get
        End Property

        ''' <summary>
        ''' Read-only here; only SetSystemVariable("TILEMODE") changes it. AutoCAD's
        ''' Database.TileMode can also be set directly.
        ''' </summary>
        Public ReadOnly Property TileMode As Boolean
            Get
                Return CurrentLayout = "Model"
            End Get
        End Property

        ''' <summary>The extents of the entities; as AutoCAD gives them for an empty drawing when there are none.</summary>
        Friend Shared Function ExtentsOf(entities As IEnumerable(Of Entity)) As Extents3d
            Dim all = entities.Where(Function(e) e.Bounds.HasValue).Select(Function(e) e.GeometricExtents).ToList()
            If all.Count = 0 Then Return New Extents3d(New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
            Dim ext = all(0)
            For Each e In all
                ext.AddExtents(e)
            Next
            Return ext
        End Function

        Public ReadOnly Property Extmin As Point3d
            Get
                ' Computed from the model-space entities on every read, so it follows each change
                ' at once; AutoCAD returns the stored EXTMIN header value, which may lag behind
                ' edits. An empty model space gives 1e20 here, as ExtentsOf returns.
                Return LayoutOf("Model").Extents.MinPoint
            End Get
        End Property

        Public ReadOnly Property Extmax As Point3d
            Get
                Return LayoutOf("Model").Extents.MaxPoint
            End Get
        End Property

        ''' <summary>A new drawing holding copies of the entities, moved so that basePoint lies at the origin.</summary>
        Public Function Wblock(outObjIds As ObjectIdCollection, basePoint As Point3d) As Database
            Dim target As New Database()
            Dim modelSpace = target.AddBlock(BlockTableRecord.ModelSpace)
            For Each id In outObjIds.Ids
                modelSpace.AppendEntity(target.Import(DirectCast(Open(id, False), Entity), -basePoint.X, -basePoint.Y))
            Next
            Return target
        End Function

        ''' <summary>A copy of an entity of another drawing, moved by (dx, dy), with the layer and block it needs.</summary>
        Private Function Import(entity As Entity, dx As Double, dy As Double) As Entity
            Dim source = entity.ObjectId.Db
            If source.Layers.Has(entity.Layer) AndAlso Not Layers.Has(entity.Layer) Then
                Dim layer = DirectCast(source.Open(source.Layers(entity.Layer), False), LayerTableRecord)
                AddLayer(layer.Name, layer.Color.ColorIndex, layer.IsPlottable)
            End If
            Dim copy = entity.Copy(dx, dy)
            Dim insert = TryCast(copy, BlockReference)
            If insert IsNot Nothing Then
                Dim block = insert.Block
                If Not Blocks.Has(block.Name) Then
                    Dim definition = AddBlock(block.Name)
                    For Each e In block.Entities()
                        definition.AppendEntity(Import(e, 0, 0))
                    Next
                End If
                insert.BlockId = Blocks(block.Name)
            End If
            Return copy
        End Function

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            DrawingFile.Write(Me, fileName)
            SetFile(fileName)
        End Sub

        ''' <summary>The stand-in's drawings hold nothing outside managed memory, so there is nothing to free.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>AutoCAD names a drawing by its full path in Windows form.</summary>
        Friend Sub SetFile(fileName As String)
            _Filename = IO.Path.GetFullPath(fileName).Replace("/"c, "\"c)
            Created = IO.File.GetCreationTime(fileName)
            Updated = IO.File.GetLastWriteTime(fileName)
        End Sub
    End Class
End Namespace
