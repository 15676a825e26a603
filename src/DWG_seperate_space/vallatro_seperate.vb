' Finds the drawing frames in the active AutoCAD drawing, keeps their extents in a shared list,
' orders them, and then either saves each frame's contents to its own DWG file or passes its
' window to a plot call. DoJob drives the flow: it resets Boards, lets FindBoards fill BoardXY by
' a grid scan of crossing windows, by polylines on LayerName, or by block references named in
' BlockNames, sorts the list into columns or rows, and works through it in that order. Boards and
' BoardXY are the state shared by the finders, the sorters and DoJob, and only the first Boards
' entries are meaningful. Processed frames are outlined with wide polylines on a non-plotting
' layer, and their ids collect in oIdC_MarkSquar until eraseMarkSquar removes them. Many routines
' run under On Error Resume Next, so a failing statement is passed over and the routine carries
' on.
Imports System
Imports Autodesk.AutoCAD
Imports System.Runtime.InteropServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.Specialized
Namespace DWG_seperate_space
Partial Module vallatro_seperate
	Public Maindlg As Object

    ''' <summary>
    ''' Block names that FindBoards2 joins with commas into one block-name filter; ReadBlockNames
    ''' appends to it from the registry.
    ''' </summary>
    Public BlockNames As New StringCollection
    ''' <summary>
    ''' Layer whose polylines FindBoards1 treats as frames.
    ''' </summary>
    Public LayerName As String
    ''' <summary>
    ''' A box with a flag, used by FindBoardsFromSS; a flagged slot was swallowed by a larger box
    ''' and is left out of the result.
    ''' </summary>
    Public Structure boxFlag
        Public acExts As Extents3d
        Public flagNoUse As Boolean
    End Structure
    ''' <summary>
    ''' While True, eraseMarkSquar leaves the marker polylines in place.
    ''' </summary>
    Public IsDoing As Boolean 
    ''' <summary>
    ''' Number of valid entries at the front of BoardXY. DoJob sets it to 0 before each search, and
    ''' RecBoard and RecBoard1 append at this index.
    ''' </summary>
    Public Boards As Integer = 0
    ''' <summary>
    ''' Holds indexes 0 to 255, so 256 frames. FindBoards1 and FindBoards2 give up on selections of
    ''' more than 255 entities, and the collection overload of FindBoardsFromSS stops at 255.
    ''' </summary>
    Public BoardXY(255) As Extents3d

    ''' <summary>
    ''' Ids of the marker polylines made by AddLightweightPolyline, kept so they can be erased
    ''' together.
    ''' </summary>
    Public oIdC_MarkSquar As New ObjectIdCollection
    ''' <summary>
    ''' When IsDoing is False, erases each recorded marker in its own committed transaction, then
    ''' empties the list so the same ids are not opened again on a later call.
    ''' </summary>
    Public Sub eraseMarkSquar()
        Dim acE As Entity
        
        ' A running job keeps its markers; only the Else branch does any work.
        If IsDoing Then
 
        Else
            If oIdC_MarkSquar Is Nothing Then
                Return
            End If
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim tm As DatabaseServices.TransactionManager = db.TransactionManager

            Dim i As Integer
                For i = 0 To oIdC_MarkSquar.Count - 1
                   Using trans As Transaction = tm.StartTransaction
                     acE = tm.GetObject(oIdC_MarkSquar(i), OpenMode.ForWrite, False)
                     acE.Erase(True)
                     trans.Commit()
                   End Using
                    
                Next
            oIdC_MarkSquar.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Returns the drawing's file name with its last four characters cut and the first one or two
    ''' leading path segments stripped. It returns 未命名 while DWGTITLED is 0.
    ''' </summary>
    Public Function AskDwgNameWithSubPath() As String
        Err.Clear()
        On Error Resume Next
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim fname As String = db.Filename
        If Convert.ToInt16(acApp.GetSystemVariable("DWGTITLED")) = 0 Then
            AskDwgNameWithSubPath = "未命名"
        Else
            ' Compares the length of the part after the last backslash with the length of the part
            ' before the first; when they match, only one segment is removed. Otherwise two are
            ' removed: "C:\dir\sub\name.dwg" becomes "dir\sub\name.dwg", then "sub\name.dwg", then
            ' "sub\name" once the extension is cut.
            If Len(fname) - InStrRev(fname, "\") = InStr(fname, "\") - 1 Then
                fname = Right(fname, Len(fname) - InStr(fname, "\"))
                AskDwgNameWithSubPath = Left(fname, Len(fname) - 4)
            Else
                fname = Right(fname, Len(fname) - InStr(fname, "\"))
                ' For "C:\x.dwg" the second strip finds no backslash, InStr returns 0, Right keeps
                ' "x.dwg", and the result is "x".
                fname = Right(fname, Len(fname) - InStr(fname, "\"))
                AskDwgNameWithSubPath = Left(fname, Len(fname) - 4)
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns only the bare file name, with folder and extension removed by
    ''' Path.GetFileNameWithoutExtension. It returns 未命名 while DWGTITLED is 0, which AutoCAD reports
    ''' for a drawing that has not been named.
    ''' </summary>
    Public Function AskDwgNameWithNoPath() As String
        Err.Clear()
        On Error Resume Next
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim fname As String = db.Filename
        If Convert.ToInt16(acApp.GetSystemVariable("DWGTITLED")) = 0 Then
            AskDwgNameWithNoPath = "未命名"
        Else
            AskDwgNameWithNoPath = System.IO.Path.GetFileNameWithoutExtension(fname)
        End If
    End Function


    ''' <summary>
    ''' Outlines the box in model space with a closed four-vertex polyline in colour index col and
    ''' records its id in oIdC_MarkSquar for eraseMarkSquar. DoJob passes 1 before plotting; Wblock
    ''' passes 3 after a clean save, 2 when proxies were left out and 1 when saving failed.
    ''' </summary>
    Public Sub AddLightweightPolyline(acExts As Extents3d, col As Integer)
        Err.Clear()
        On Error Resume Next
        ' The layer must exist before the polyline is assigned to it below.
        CreatLayerNP()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        ' Start the transaction
        Using acTrans As Transaction = db.TransactionManager.StartTransaction()
            ' Open the Block table for read
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead)

            ' Open the Block table record Model space for write
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim pt2 As Point2d
            ' The vertices are 2D, so only the X and Y of the box are used.
            pt2 = New Point2d(acExts.MinPoint.X, acExts.MinPoint.Y)
            Dim pt12 As Point2d
            pt12 = New Point2d(acExts.MinPoint.X, acExts.MaxPoint.Y)
            Dim pt22 As Point2d
            pt22 = New Point2d(acExts.MaxPoint.X, acExts.MinPoint.Y)
            Dim ptc As Point2d
            ptc = New Point2d(acExts.MaxPoint.X, acExts.MaxPoint.Y)
            ' Start and end width of every segment is one twentieth of the box width, so the mark
            ' scales with the frame: a frame 420 wide gets a band 21 wide.
            Dim d As Double = (acExts.MaxPoint.X - acExts.MinPoint.X) / 20
            ' Create a lightweight polyline
            Dim acPoly2 As Polyline
            acPoly2 = New Polyline()
            acPoly2.SetDatabaseDefaults()
            ' Vertices run min, lower right, max, upper left; with Closed set, the fourth segment
            ' returns to the first corner.
            acPoly2.AddVertexAt(0, pt2, 0, d, d)
            acPoly2.AddVertexAt(1, pt22, 0, d, d)
            acPoly2.AddVertexAt(2, ptc, 0, d, d)
            acPoly2.AddVertexAt(3, pt12, 0, d, d)

            acPoly2.Closed = True
            acPoly2.ColorIndex = col

            ' The layer is non-plotting, so markers placed before a plot stay out of the output.
            ' The new id is stored in oIdC_MarkSquar before the transaction commits.
            acPoly2.Layer = "VALLATRO_NoPlot"
            ' Add the new object to the block table record and the transaction
            oIdC_MarkSquar.Add(acBlkTblRec.AppendEntity(acPoly2))
            acTrans.AddNewlyCreatedDBObject(acPoly2, True)

            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Makes sure the VALLATRO_NoPlot layer exists and cannot be plotted. A new layer gets colour
    ''' index 1; an existing one is only switched to non-plotting and keeps its colour.
    ''' </summary>
    Private Sub CreatLayerNP()
        Err.Clear()
        On Error Resume Next
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable, ltr As LayerTableRecord
            lt = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            Dim sLayerName As String = "VALLATRO_NoPlot"
            ltr = New LayerTableRecord()
            If Not lt.Has(sLayerName) Then
                ltr.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 1)
                ltr.Name = sLayerName
                ltr.IsPlottable = False
                ' The layer table was opened for read and must be upgraded before a record can be
                ' added.
                lt.UpgradeOpen()
                lt.Add(ltr)
                tr.AddNewlyCreatedDBObject(ltr, True)
            Else
                ' The record created above is replaced here, because the existing layer is edited
                ' instead.
                ltr = tr.GetObject(lt.Item(sLayerName), OpenMode.ForWrite)
                ltr.IsPlottable = False
            End If
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Grows one Extents3d over the geometric extents of all given entities. Each entity is opened
    ''' in its own short transaction that is disposed without commit, since nothing is changed.
    ''' </summary>
    Public Function CalBoundingBox2(idarray() As ObjectId) As Extents3d
        Dim acExts As Extents3d

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acTrans As Transaction
        Dim acTransMan As DatabaseServices.TransactionManager = db.TransactionManager

        For Each o As ObjectId In idarray
            acTrans = acTransMan.StartTransaction()
            Dim acEnt As Entity
            Try
                acEnt = acTransMan.GetObject(o, OpenMode.ForRead, True)
                acExts.AddExtents(acEnt.GeometricExtents)
            Catch ex As System.Exception
                ' When reading an entity fails, the running box is reset to the single point at
                ' the origin, and later entities extend that point instead of the earlier total.
                acExts.Set(New Point3d(0, 0, 0), New Point3d(0, 0, 0))
            Finally
                acTrans.Dispose()
            End Try
        Next
        CalBoundingBox2 = acExts
    End Function
    ''' <summary>
    ''' Returns the smallest box around the geometric extents of the given entities, read in one
    ''' transaction, and skips entities whose extents throw. With no usable entity all six bounds
    ''' stay 0, and RecBoard and RecBoard1 discard that zero box.
    ''' </summary>
    Public Function CalBoundingBox(idarray() As ObjectId) As Extents3d
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acTrans As Transaction
        Dim acTransMan As DatabaseServices.TransactionManager = db.TransactionManager
        acTrans = acTransMan.StartTransaction()
        Using acTrans
            ' The first usable entity seeds the bounds and later ones can only widen them: boxes
            ' (0,0)-(10,5) and (4,-2)-(8,20) give (0,-2)-(10,20).
            Dim first As Boolean = True
            Dim acExts, acExts1 As Extents3d
            Dim X1, Y1, Z1, X2, Y2, Z2 As Double
            Dim Box1, Box2 As Point3d
            Dim blAddExts As Boolean
            For Each o As ObjectId In idarray

                blAddExts = True
                Try
                    Dim acEnt As Entity
                    ' Erased entities are opened too, as the third argument allows.
                    acEnt = acTransMan.GetObject(o, OpenMode.ForRead, True)
                    acExts1 = acEnt.GeometricExtents
                Catch ex As System.Exception
                    blAddExts = False
                Finally

                End Try

                If blAddExts Then

                    If first Then
                        X1 = acExts1.MinPoint.X
                        Y1 = acExts1.MinPoint.Y
                        Z1 = acExts1.MinPoint.Z
                        X2 = acExts1.MaxPoint.X
                        Y2 = acExts1.MaxPoint.Y
                        Z2 = acExts1.MaxPoint.Z
                        first = False
                    Else

                        If acExts1.MinPoint.X < X1 Then X1 = acExts1.MinPoint.X
                        If acExts1.MinPoint.Y < Y1 Then Y1 = acExts1.MinPoint.Y
                        If acExts1.MinPoint.Z < Z1 Then Z1 = acExts1.MinPoint.Z
                        If acExts1.MaxPoint.X > X2 Then X2 = acExts1.MaxPoint.X
                        If acExts1.MaxPoint.Y > Y2 Then Y2 = acExts1.MaxPoint.Y
                        If acExts1.MaxPoint.Z > Z2 Then Z2 = acExts1.MaxPoint.Z
                    End If

                End If
            Next
            Box1 = New Point3d(X1, Y1, Z1)
            Box2 = New Point3d(X2, Y2, Z2)
            acExts.Set(Box1, Box2)
            CalBoundingBox = acExts
        End Using
    End Function
    ''' <summary>
    ''' Returns the extents of one entity. Unlike the array overload there is no Catch, so an entity
    ''' without extents raises the error in the caller.
    ''' </summary>
    Public Function CalBoundingBox(oId As ObjectId) As Extents3d
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acTrans As Transaction
        Dim acTransMan As DatabaseServices.TransactionManager = db.TransactionManager
        acTrans = acTransMan.StartTransaction()
        Using acTrans
            Dim acEnt As Entity
            acEnt = acTransMan.GetObject(oId, OpenMode.ForRead, True)
            CalBoundingBox = acEnt.GeometricExtents
        End Using
    End Function

    ''' <summary>
    ''' Shows a box as highlighted temporary editor vectors in colour 1: the four sides and both
    ''' diagonals. They are not added to the drawing and disappear on the next redraw.
    ''' </summary>
    Public Sub DrawTmpSquar(acExts As Extents3d)
        Err.Clear()
        On Error Resume Next
        Dim pt1 As Point3d = acExts.MinPoint
        ' The two constructed corners use Z 0, while the two taken from the box keep its Z.
        Dim pt2 As Point3d = New Point3d(acExts.MaxPoint.X, acExts.MinPoint.Y, 0)
        Dim pt12 As Point3d = acExts.MaxPoint
        Dim pt22 As Point3d = New Point3d(acExts.MinPoint.X, acExts.MaxPoint.Y, 0)
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ed.DrawVector(pt1, pt2, 1, True)
        ed.DrawVector(pt2, pt12, 1, True)
        ed.DrawVector(pt22, pt12, 1, True)
        ed.DrawVector(pt22, pt1, 1, True)
        ed.DrawVector(pt12, pt1, 1, True)
        ed.DrawVector(pt22, pt2, 1, True)
    End Sub

    ''' <summary>
    ''' Returns through minP and maxP the extents of the current layout when it is a paper-space
    ''' layout. When the current layout is Model, compared without regard to case, it returns the
    ''' drawing's EXTMIN and EXTMAX.
    ''' </summary>
    Public Sub AskExt(ByRef minP As Point3d, ByRef maxP As Point3d)
        Err.Clear()
        On Error Resume Next
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using acTrans As Transaction = db.TransactionManager.StartTransaction()
            Dim acLay As Layout
            Dim acLayMan As LayoutManager = LayoutManager.Current
            acLay = acTrans.GetObject(acLayMan.GetLayoutId( acLayMan.CurrentLayout), OpenMode.ForRead)
            If UCase(acLay.LayoutName) <> "MODEL" Then
                maxP = acLay.Extents.MaxPoint
                minP = acLay.Extents.MinPoint
            Else
                minP = db.Extmin
                maxP = db.Extmax
            End If
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Zooms to the drawing extents through the COM application object; errors are ignored.
    ''' </summary>
    Public Sub ZoomE()
        Err.Clear()
        On Error Resume Next
        acApp.AcadApplication.ZoomExtents()
    End Sub


    ''' <summary>
    ''' True when a window over aBox selects at least one proxy entity. A selection with nothing in
    ''' it comes back with status Error and gives False.
    ''' </summary>
    Public Function hasProxy(aBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        hasProxy = False
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim acSSPrompt As PromptSelectionResult

        Dim acSSet As SelectionSet
        Dim acSelFtype(0) As TypedValue
        acSelFtype(0) = New TypedValue(DxfCode.Start, "ACAD_PROXY_ENTITY")

        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)
        ' SelectWindow takes only entities lying wholly inside the window.
        acSSPrompt = ed.SelectWindow(aBox.MinPoint, aBox.MaxPoint, acSelFilter)

        If (acSSPrompt.Status = PromptStatus.Error) Then
            hasProxy = False
            Exit Function
        End If

        acSSet = acSSPrompt.Value
        If (acSSet.Count > 0) Then
            hasProxy = True
        Else
            hasProxy = False
        End If

    End Function

    ''' <summary>
    ''' Copies the non-proxy entities that a window over aBox selects into a new drawing, with the
    ''' box's lower corner as base point, saves it as blkname and marks the box. When the window
    ''' selects nothing the routine returns at once, with no file and no marker.
    ''' </summary>
    Public Sub Wblock(aBox As Extents3d, blkname As String)
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Dim acSSPrompt As PromptSelectionResult

        Dim acSSet As SelectionSet
        Dim acSelFtype(2) As TypedValue
        ' The NOT group leaves proxy entities out of the selection; the failure message below
        ' names uncloneable proxies as the usual cause of a failed save.
        acSelFtype(0) = New TypedValue(DxfCode.Operator, "<NOT")
        acSelFtype(1) = New TypedValue(DxfCode.Start, "ACAD_PROXY_ENTITY")
        acSelFtype(2) = New TypedValue(DxfCode.Operator, "NOT>")
        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)
        acSSPrompt = ed.SelectWindow(aBox.MinPoint, aBox.MaxPoint, acSelFilter)


        If (acSSPrompt.Status = PromptStatus.Error) Then
            Exit Sub
        End If
        acSSet = acSSPrompt.Value
        Dim acObjIdColl As ObjectIdCollection
        acObjIdColl = New ObjectIdCollection()
        Dim n As Long
        n = acSSet.Count
        Dim bHasProxy As Boolean

        ' A separate proxy-only selection over the same box decides whether the warning colour is
        ' used.
        bHasProxy = hasProxy(aBox)

        Try
            For i As Long = 0 To n - 1
                acObjIdColl.Add(acSSet.GetObjectIds(i))
            Next

            ' Database.Wblock builds a new database from the listed entities; the Using block
            ' disposes it once it has been written.
            Using db1 As Database = db.Wblock(acObjIdColl, aBox.MinPoint)


                ' AC1015 is the AutoCAD 2000 file format.
                db1.SaveAs(blkname, DwgVersion.AC1015)
            End Using
            If bHasProxy Then
                AddLightweightPolyline(aBox, 2)
                ed.WriteMessage("图纸" & blkname & "成功保存。黄色标记的图纸包含不能复制的代理实体，请注意！" & vbCrLf)
            Else
                AddLightweightPolyline(aBox, 3)
                ed.WriteMessage("图纸" & blkname & "成功保存。" & vbCrLf)
            End If


        Catch ex As Exception
            ' Any exception from the copy or the save still marks the frame, in colour 1, and
            ' reports the failure instead of stopping the job.
            AddLightweightPolyline(aBox, 1)
            ed.WriteMessage("红色标记的图纸存盘错误！常见原因是存在不能克隆的代理实体" & vbCrLf)
        End Try


    End Sub

    ''' <summary>
    ''' Selects the polylines and block references touching the window and returns their overall
    ''' bounding box in outExts. It returns False without selecting when a recorded, larger board
    ''' encloses the window, and also when nothing is touched.
    ''' </summary>
    Public Function CrossWindow(ByVal minP As Point3d, ByVal maxP As Point3d, ByRef outExts As Extents3d) As Boolean
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim acSSPrompt As PromptSelectionResult
        Dim acSSet As SelectionSet


        If Boards > 0 Then
            Dim i As Integer
            For i = 1 To Boards

                ' AbhB asks whether the board encloses the window and is larger in area.
                ' FindBoards0 passes a vertical segment of zero area, so any board with some area
                ' around it blocks the probe, and a frame already found is not searched again.
                If vallatro_seperate.AbhB(BoardXY(i - 1), New Extents3d(minP, maxP)) Then

                    CrossWindow = False
                    Exit Function
                End If
            Next
        End If

        ' The OR group matches any of the three entity types.
        Dim acSelFtype(4) As TypedValue
        acSelFtype(0) = New TypedValue(DxfCode.Operator, "<OR") '开始选择是或的多条件组
        acSelFtype(1) = New TypedValue(DxfCode.Start, "LWPOLYLINE")
        acSelFtype(2) = New TypedValue(DxfCode.Start, "POLYLINE")
        acSelFtype(3) = New TypedValue(DxfCode.Start, "INSERT")
        acSelFtype(4) = New TypedValue(DxfCode.Operator, "OR>")
        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)
        acSSPrompt = ed.SelectCrossingWindow(minP, maxP, acSelFilter)
        If (acSSPrompt.Status = PromptStatus.Error) Then

            CrossWindow = False
            Exit Function
        End If
        acSSet = acSSPrompt.Value
        Dim ids As ObjectId()
        ids = acSSet.GetObjectIds
        ' The extents of every touched entity are merged, so one long line crossing the window
        ' widens the result accordingly.
        outExts = CalBoundingBox(ids)
        CrossWindow = True
    End Function

    ''' <summary>
    ''' Works like CrossWindow, but only entities lying wholly inside the window count, and the
    ''' diagonal from minP to maxP is drawn as a temporary vector first. RecBoard calls it to
    ''' re-measure part of a box.
    ''' </summary>
    Public Function Window(ByVal minP As Point3d, ByVal maxP As Point3d, ByRef outExts As Extents3d) As Boolean
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim acSSPrompt As PromptSelectionResult
        Dim acSSet As SelectionSet


        If Boards > 0 Then
            Dim i As Integer
            For i = 1 To Boards

                If vallatro_seperate.AbhB(BoardXY(i - 1), New Extents3d(minP, maxP)) Then

                    Window = False
                    Exit Function
                End If
            Next
        End If

        ed.DrawVector(minP, maxP, 1, True)

        Dim acSelFtype(4) As TypedValue
        acSelFtype(0) = New TypedValue(DxfCode.Operator, "<OR") '开始选择是或的多条件组
        acSelFtype(1) = New TypedValue(DxfCode.Start, "LWPOLYLINE")
        acSelFtype(2) = New TypedValue(DxfCode.Start, "POLYLINE")
        acSelFtype(3) = New TypedValue(DxfCode.Start, "INSERT")
        acSelFtype(4) = New TypedValue(DxfCode.Operator, "OR>")
        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)
        acSSPrompt = ed.SelectWindow(minP, maxP, acSelFilter)

        If (acSSPrompt.Status = PromptStatus.Error) Then

            Window = False
            Exit Function
        End If
        acSSet = acSSPrompt.Value
        Dim ids As ObjectId()
        ids = acSSet.GetObjectIds
        outExts = CalBoundingBox(ids)
        Window = True
    End Function


    ''' <summary>
    ''' Chooses the frame finder by mode: 0 grid scan, 1 polylines on LayerName, 2 block references
    ''' in BlockNames. Any other value finds nothing.
    ''' </summary>
    Public Sub FindBoards(FindBoardsMode As Integer)
        Err.Clear()
        On Error Resume Next
        Select Case FindBoardsMode
            Case 2
                FindBoards2()
            Case 1
                FindBoards1()
            Case 0
                FindBoards0()
        End Select
    End Sub

    ''' <summary>
    ''' Scans the drawing extents on a 30 by 30 grid with thin vertical crossing probes and records
    ''' the bounding box of whatever each probe touches.
    ''' </summary>
    Public Sub FindBoards0()
        Err.Clear()
        On Error Resume Next
        Dim outE As Extents3d

        Dim minP As Point3d
        Dim maxP As Point3d
        AskExt(minP, maxP)
        Dim he, wi As Double
        he = maxP.Y - minP.Y
        wi = maxP.X - minP.X

        ' h picks the column and w the row. For extents 3000 wide and 1500 high from the origin,
        ' probe h=0, w=0 runs from (100,0) to (100,50). Each probe sits on the right edge of its
        ' cell, so the last column lies on the right edge of the extents and the left edge itself
        ' is never probed.
        For h As Integer = 0 To 29
            For w As Integer = 0 To 29
                Dim p1 As Point3d = New Point3d(minP.X + h * wi / 30 + wi / 30, minP.Y + w * he / 30, 0)
                Dim p2 As Point3d = New Point3d(p1.X, p1.Y + he / 30, 0)
                If CrossWindow(p1, p2, outE) Then
                    ' When boxSharp rejects the result because one side is more than twice the
                    ' other, the probe is moved left by a fifth of that result's width and
                    ' retried, and only the retried result is recorded. A result 500 wide moves
                    ' the probe 100 to the left.
                    If boxSharp(outE) = False Then

                        Dim W1 As Double
                        W1 = outE.MaxPoint.X - outE.MinPoint.X
                        p1 = New Point3d(minP.X + h * wi / 30 + wi / 30 - W1 / 5, minP.Y + w * he / 30, 0)
                        p2 = New Point3d(p1.X, p1.Y + he / 30, 0)
                        If CrossWindow(p1, p2, outE) Then
                            RecBoard(outE)

                        End If
                    Else
                        RecBoard(outE)
                    End If

                End If


            Next
        Next
    End Sub
    ''' <summary>
    ''' Treats each polyline on LayerName that crosses the drawing extents as one frame and passes
    ''' its extents to RecBoard1.
    ''' </summary>
    Public Sub FindBoards1()
        Err.Clear()
        On Error Resume Next
        Dim outE As Extents3d

        Dim minP As Point3d
        Dim maxP As Point3d
        AskExt(minP, maxP)

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim acSSPrompt As PromptSelectionResult
        Dim acSSet As SelectionSet
        Dim acSelFtype(4) As TypedValue
        acSelFtype(0) = New TypedValue(DxfCode.Operator, "<OR") '开始选择是或的多条件组
        acSelFtype(1) = New TypedValue(DxfCode.Start, "LWPOLYLINE")
        acSelFtype(2) = New TypedValue(DxfCode.Start, "POLYLINE")
        acSelFtype(3) = New TypedValue(DxfCode.Operator, "OR>")
        ' The layer condition follows the OR group, so it must hold together with either polyline
        ' type.
        acSelFtype(4) = New TypedValue(DxfCode.LayerName, LayerName)
        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)

        acSSPrompt = ed.SelectCrossingWindow(minP, maxP, acSelFilter)
        If (acSSPrompt.Status = PromptStatus.Error) Then

            Exit Sub
        End If
        acSSet = acSSPrompt.Value
        Dim ids As ObjectId()
        ids = acSSet.GetObjectIds
        Dim n As Integer
        n = acSSet.Count
        ' An empty selection, or one of more than 255 polylines, records nothing.
        If n > 255 Or n <= 0 Then
            Exit Sub
        End If

        For i As Integer = 0 To n - 1

            outE = CalBoundingBox(ids(i))
            RecBoard1(outE)

        Next
    End Sub


    ''' <summary>
    ''' Treats each reference to a block listed in BlockNames that crosses the drawing extents as a
    ''' frame and passes its extents to RecBoard.
    ''' </summary>
    Public Sub FindBoards2()
        Err.Clear()
        On Error Resume Next
        Dim outE As Extents3d

        Dim minP As Point3d
        Dim maxP As Point3d
        ' This call and the selection below both swap the two corners, so the window still runs
        ' from the lower corner to the upper.
        AskExt(maxP, minP)
        Dim tmpstr As String
        tmpstr = ""
        ' The names are joined with commas, which a block-name filter reads as alternatives: names
        ' A3 and A4 become "A3,A4".
        If BlockNames.Count > 0 Then
            tmpstr = BlockNames(0)

            For i As Integer = 1 To BlockNames.Count - 1
                tmpstr = tmpstr & "," & BlockNames(i)
            Next
        End If
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim acSSPrompt As PromptSelectionResult
        Dim acSSet As SelectionSet
        Dim acSelFtype(1) As TypedValue
        acSelFtype(0) = New TypedValue(DxfCode.Start, "Insert")
        acSelFtype(1) = New TypedValue(DxfCode.BlockName, tmpstr)
        Dim acSelFilter As SelectionFilter = New SelectionFilter(acSelFtype)

        acSSPrompt = ed.SelectCrossingWindow(maxP, minP, acSelFilter)
        If (acSSPrompt.Status = PromptStatus.Error) Then

            Exit Sub
        End If

        acSSet = acSSPrompt.Value
        Dim ids As ObjectId()
        ids = acSSet.GetObjectIds
        Dim n As Integer
        n = acSSet.Count
        ' As in FindBoards1, nothing is recorded for an empty selection or for more than 255
        ' references.
        If n > 255 Or n <= 0 Then
            Exit Sub
        End If

        For i As Integer = 0 To n - 1

            outE = CalBoundingBox(ids(i))
            RecBoard(outE)

        Next
    End Sub
    ''' <summary>
    ''' True when neither side is more than twice the other, returned as a Boolean boxed in Object.
    ''' A 420 by 297 box gives True; a 1000 by 300 box gives False because 1000 exceeds 600.
    ''' </summary>
    Public Function boxSharp(aBox As Extents3d) As Object
        Dim he, wd As Double
        wd = aBox.MaxPoint.X - aBox.MinPoint.X
        he = aBox.MaxPoint.Y - aBox.MinPoint.Y
        If wd > 2 * he Or he > 2 * wd Then
            boxSharp = False
        Else
            boxSharp = True

        End If
    End Function
    ''' <summary>
    ''' Runs a whole job: finds and sorts the frames, then saves or plots each one in order, and
    ''' returns False only when no frame was found. Output files are named savePath, then fname, an
    ''' underscore, the 1-based frame number and the extension; nothing is inserted between savePath
    ''' and fname.
    ''' </summary>
    Public Function DoJob(ByVal FindBoardsMode As Integer, ByVal job As String, ByVal savePath As String, ByVal plottor As String, _
                          ByVal plotsize As String, ByVal plotstyle As String, _
                          ByVal sortType As Boolean, ByVal fname As String) As Boolean
        Err.Clear()
        On Error Resume Next
        'FindBoardsMode  图框选择模式 0-图框 1-图层 2-块名列表
        'job  "DWG" "PDF" "DWF" "JPG" "PNG" "REAL"
        'savePath  存盘目录
        'plottor 打印机名
        ' plotsize
        'plotstyle 
        'sortType True-sort By Z,False-sort By W
        'fname 前缀

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ' The finders append after the current count, so it must be cleared before each search.
        Boards = 0
        FindBoards(FindBoardsMode)


        ' False orders by columns, left to right and top to bottom inside each; True orders by
        ' rows, top to bottom and left to right inside each.
        If sortType = False Then
            SortBoardsByW()
        Else
            SortBoardsByZ()
        End If

        If Boards = 0 Then

            ed.WriteMessage(vbCrLf & "本图中未发现图框！")
            Return False
        Else
            For i As Integer = 0 To Boards - 1
                ' The plot routine takes 2D extents, so the Z values of the box are dropped.
                Dim acExtsX As Extents2d = New Extents2d(BoardXY(i).MinPoint.X, BoardXY(i).MinPoint.Y, BoardXY(i).MaxPoint.X, BoardXY(i).MaxPoint.Y)
                Select Case job
                    Case "DWG"
                        ' In VB, + binds tighter than &, so i + 1 is added before joining: with
                        ' savePath "D:\out\", fname "plan" and i = 2 the file is
                        ' "D:\out\plan_3.dwg".
                        Wblock(BoardXY(i), savePath & fname & "_" & i + 1 & ".dwg")
                    Case "PDF"
                        ' The marker goes on the non-plotting layer, so it does not show in the
                        ' plotted window.
                        AddLightweightPolyline(BoardXY(i), 1)
                        vallatro_plot.plotWindow(acExtsX, savePath & fname & "_" & i + 1 & ".PDF", plottor, plotsize, plotstyle)
                    Case "DWF"
                        AddLightweightPolyline(BoardXY(i), 1)
                        vallatro_plot.plotWindow(acExtsX, savePath & fname & "_" & i + 1 & ".DWF", plottor, plotsize, plotstyle)
                    Case "JPG"
                        AddLightweightPolyline(BoardXY(i), 1)
                        vallatro_plot.plotWindow(acExtsX, savePath & fname & "_" & i + 1 & ".JPG", plottor, plotsize, plotstyle)
                    Case "PNG"
                        AddLightweightPolyline(BoardXY(i), 1)
                        vallatro_plot.plotWindow(acExtsX, savePath & fname & "_" & i + 1 & ".PNG", plottor, plotsize, plotstyle)
                    Case "REAL"
                        AddLightweightPolyline(BoardXY(i), 1)
                        ' REAL passes Nothing in place of a file name.
                        vallatro_plot.plotWindow(acExtsX, Nothing, plottor, plotsize, plotstyle)

                End Select
            Next
        End If

        DoJob = True
    End Function
    ''' <summary>
    ''' Adds aBox to BoardXY unless it lies inside a recorded board. The all-zero box from an empty
    ''' measurement is ignored, and the first box is taken as is.
    ''' </summary>
    Public Sub RecBoard(aBox As Extents3d)
        Err.Clear()
        On Error Resume Next
        Dim i As Integer

        If aBox.MinPoint.X = 0 And aBox.MinPoint.Y = 0 And aBox.MaxPoint.X = 0 And aBox.MaxPoint.Y = 0 Then
            Exit Sub
        End If

        If Boards = 0 Then
            Boards = 1
            BoardXY(0) = aBox
            DrawTmpSquar(aBox)
        Else
            Dim bdIsNotIn As Boolean
            bdIsNotIn = IsNotIn(aBox)

            If bdIsNotIn Then
                For i = 1 To Boards
                    If AbhB(aBox, BoardXY(i - 1)) Then
                        ' When aBox encloses a recorded, smaller board, the part of aBox above
                        ' that board is measured again with a full window from the board's top
                        ' edge up to aBox's upper corner, and the result replaces aBox. With a
                        ' board (0,0)-(420,297) and a new box (0,0)-(420,600), the window runs
                        ' from (0,297) to (420,600). If that window finds nothing or lies inside a
                        ' board, aBox stays as it was.
                        Dim minP As Point3d = New Point3d(aBox.MinPoint.X, BoardXY(i - 1).MaxPoint.Y, 0)

                        Window(minP, aBox.MaxPoint, aBox)
                    End If
                Next
                ' The re-measured box may now lie inside a board, so the test is repeated before
                ' appending.
                bdIsNotIn = IsNotIn(aBox)
                If bdIsNotIn Then
                    ' The new entry is written at index Boards and then counted.
                    BoardXY(Boards) = aBox
                    Boards = Boards + 1
                    DrawTmpSquar(aBox)
                End If
            End If
        End If
    End Sub
    '找到 不相交的，或完全相交的块
    Public Sub RecBoard1(aBox As Extents3d)
        ' Works like RecBoard, but a new box that encloses a recorded, smaller board replaces that
        ' board instead of being trimmed. Only the first such board is replaced and the routine
        ' stops there. A box with no such board is appended, and a box inside a recorded board is
        ' dropped.
        Err.Clear()
        On Error Resume Next
        Dim i As Integer

        If aBox.MinPoint.X = 0 And aBox.MinPoint.Y = 0 And aBox.MaxPoint.X = 0 And aBox.MaxPoint.Y = 0 Then
            Exit Sub
        End If
        If Boards = 0 Then
            Boards = 1
            BoardXY(0) = aBox
            DrawTmpSquar(aBox)
        Else
            Dim bdIsNotIn As Boolean
            bdIsNotIn = IsNotIn(aBox)

            If bdIsNotIn Then
                For i = 0 To Boards - 1
                    If vallatro_seperate.AbhB(aBox, BoardXY(i)) Then
                        BoardXY(i) = aBox
                        DrawTmpSquar(aBox)
                        Exit Sub
                    End If
                Next

                BoardXY(Boards) = aBox
                Boards = Boards + 1
                DrawTmpSquar(aBox)
            End If
        End If


    End Sub
    ''' <summary>
    ''' False when aBox lies within any recorded board, edges included and Z ignored, so a box equal
    ''' to a recorded one also counts as inside.
    ''' </summary>
    Public Function IsNotIn(aBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        Dim i As Integer
        For i = 0 To Boards - 1
            If aBox.MinPoint.X >= BoardXY(i).MinPoint.X And aBox.MinPoint.Y >= BoardXY(i).MinPoint.Y And aBox.MaxPoint.X <= BoardXY(i).MaxPoint.X And aBox.MaxPoint.Y <= BoardXY(i).MaxPoint.Y Then
                IsNotIn = False
                Exit Function
            End If
        Next
        IsNotIn = True
    End Function
    ''' <summary>
    ''' True when aBox encloses bBox in X and Y, edges included, and has the strictly larger area;
    ''' equal boxes give False. (0,0)-(10,10) against (2,2)-(5,5) gives True, as 100 exceeds 9.
    ''' </summary>
    Public Function AbhB(aBox As Extents3d, bBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next

        If aBox.MinPoint.X <= bBox.MinPoint.X And aBox.MinPoint.Y <= bBox.MinPoint.Y And aBox.MaxPoint.X >= bBox.MaxPoint.X And aBox.MaxPoint.Y >= bBox.MaxPoint.Y Then
            If (aBox.MaxPoint.Y - aBox.MinPoint.Y) * (aBox.MaxPoint.X - aBox.MinPoint.X) > (bBox.MaxPoint.Y - bBox.MinPoint.Y) * (bBox.MaxPoint.X - bBox.MinPoint.X) Then

                AbhB = True
                Exit Function
            End If
        End If
        AbhB = False
    End Function
    ''' <summary>
    ''' True when both boxes have the same X and Y bounds; Z is not compared.
    ''' </summary>
    Public Function AdyB(aBox As Extents3d, bBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        If aBox.MinPoint.X = bBox.MinPoint.X And aBox.MinPoint.Y = bBox.MinPoint.Y And aBox.MaxPoint.X = bBox.MaxPoint.X And aBox.MaxPoint.Y = bBox.MaxPoint.Y Then
            AdyB = True

        Else
            AdyB = False

        End If
    End Function
    ''' <summary>
    ''' True when aBox differs from bBox and at least one of its corners lies strictly inside bBox,
    ''' as for (5,5)-(15,15) against (0,0)-(10,10). A box enclosing bBox has no corner inside it and
    ''' gives False. The result is never set to False explicitly, so it keeps the default False.
    ''' </summary>
    Public Function AjcB(aBox As Extents3d, bBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        Dim haSbig As Boolean
        Dim haSsmall As Boolean

        ' haSbig is set when the boxes differ on at least one edge.
        If aBox.MinPoint.X < bBox.MinPoint.X Or aBox.MinPoint.Y < bBox.MinPoint.Y Or aBox.MaxPoint.X > bBox.MaxPoint.X Or aBox.MaxPoint.Y > bBox.MaxPoint.Y Then
            haSbig = True
        Else
            If aBox.MinPoint.X > bBox.MinPoint.X Or aBox.MinPoint.Y > bBox.MinPoint.Y Or aBox.MaxPoint.X < bBox.MaxPoint.X Or aBox.MaxPoint.Y < bBox.MaxPoint.Y Then


                haSbig = True
            End If
        End If

        ' haSsmall is set when a corner of aBox lies strictly inside bBox. The four tests check the
        ' corners min, (minX, maxY), max and (maxX, minY).
        If aBox.MinPoint.X > bBox.MinPoint.X And aBox.MinPoint.Y > bBox.MinPoint.Y And aBox.MinPoint.X < bBox.MaxPoint.X And aBox.MinPoint.Y < bBox.MaxPoint.Y Then
            haSsmall = True
        Else
            If aBox.MinPoint.X > bBox.MinPoint.X And aBox.MaxPoint.Y > bBox.MinPoint.Y And aBox.MinPoint.X < bBox.MaxPoint.X And aBox.MaxPoint.Y < bBox.MaxPoint.Y Then
                haSsmall = True
            Else
                If aBox.MaxPoint.X > bBox.MinPoint.X And aBox.MaxPoint.Y > bBox.MinPoint.Y And aBox.MaxPoint.X < bBox.MaxPoint.X And aBox.MaxPoint.Y < bBox.MaxPoint.Y Then
                    haSsmall = True
                Else
                    If aBox.MaxPoint.X > bBox.MinPoint.X And aBox.MinPoint.Y > bBox.MinPoint.Y And aBox.MaxPoint.X < bBox.MaxPoint.X And aBox.MinPoint.Y < bBox.MaxPoint.Y Then
                        haSsmall = True
                    End If
                End If
            End If

        End If
        If haSbig And haSsmall Then
            AjcB = True
        End If
    End Function
    ''' <summary>
    ''' True when the boxes share no interior area; boxes that only touch along an edge count as
    ''' apart because the tests use &gt;=. As in AjcB, the result stays False unless set.
    ''' </summary>
    Public Function AflB(aBox As Extents3d, bBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        Dim W1, W2, H1, H2 As Double
        Dim P1, P2 As Point2d
        W1 = aBox.MaxPoint.X - aBox.MinPoint.X
        H1 = aBox.MaxPoint.Y - aBox.MinPoint.Y
        W2 = bBox.MaxPoint.X - bBox.MinPoint.X
        H2 = bBox.MaxPoint.Y - bBox.MinPoint.Y
        P1 = New Point2d((aBox.MinPoint.X + aBox.MaxPoint.X) / 2, (aBox.MaxPoint.Y + aBox.MinPoint.Y) / 2)
        P2 = New Point2d((bBox.MinPoint.X + bBox.MaxPoint.X) / 2, (bBox.MaxPoint.Y + bBox.MinPoint.Y) / 2)
        ' Apart when the centres lie at least half the summed widths apart along X, or half the
        ' summed heights apart along Y. Two 100 by 100 boxes with centres 100 apart along X count
        ' as apart; two 1000 by 100 boxes with centres 200 apart along X overlap.
        If Math.Abs(P1.X - P2.X) >= (W1 + W2) / 2 Or Math.Abs(P1.Y - P2.Y) >= (H1 + H2) / 2 Then
            AflB = True
        End If
    End Function

    ''' <summary>
    ''' Merges the bounds of the given entities into separate frames and returns them in outBox; the
    ''' first entity seeds the list, so idarray needs at least one element. A later box that
    ''' encloses a recorded, smaller box takes over the first such slot and flags any further
    ''' enclosed slots as unused. A box apart from all recorded boxes is appended, and any other box
    ''' is dropped.
    ''' </summary>
    Public Sub FindBoardsFromSS(idarray() As ObjectId, ByRef outBox() As Extents3d)
        Dim n1 As Integer = 50
        Dim BoardXY1(n1) As boxFlag
        ' The index of the last box; the seed below makes it 0.
        Dim i1 As Integer = -1

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acEnt As Entity

        Dim b As Extents3d

        Dim acTransMan As DatabaseServices.TransactionManager = db.TransactionManager
        Using acTrans As Transaction = acTransMan.StartTransaction()
            acEnt = acTransMan.GetObject(idarray(0), OpenMode.ForRead, True)
            ' An entity without bounds yields the default Extents3d.
            b = acEnt.Bounds.GetValueOrDefault()
            BoardXY1(0).acExts.Set(b.MinPoint, b.MaxPoint)
            i1 = i1 + 1
        End Using
        Dim n As Long
        Dim e As Long
        n = idarray.GetLength(0)

        For e = 1 To n - 1
            Using acTrans As Transaction = acTransMan.StartTransaction()
                acEnt = acTransMan.GetObject(idarray(e), OpenMode.ForRead, True)
                b = acEnt.Bounds.GetValueOrDefault()
                Dim ApartFlag(n1) As Boolean
                Dim tookOverGroup As Boolean
                tookOverGroup = False
                For i As Integer = 0 To i1
                    If vallatro_seperate.AbhB(b, BoardXY1(i).acExts) Then
                        If tookOverGroup = False Then


                            ' Flagged slots stay in the list and are still compared with later
                            ' boxes; they are only left out when the result is built.
                            BoardXY1(i).acExts.Set(b.MinPoint, b.MaxPoint)
                            tookOverGroup = True
                        Else
                            BoardXY1(i).flagNoUse = True
                        End If
                    Else
                        If vallatro_seperate.AflB(b, BoardXY1(i).acExts) Then
                            ApartFlag(i) = True
                        End If
                    End If
                Next

                Dim apartFromAll As Boolean
                apartFromAll = True
                For i As Integer = 0 To i1

                    ' The box is appended only when it is apart from every recorded box. Any
                    ' overlap or enclosure leaves apartFromAll False.
                    apartFromAll = apartFromAll And ApartFlag(i)
                Next
                If apartFromAll Then
                    i1 = i1 + 1
                    ' The list grows in steps of 50. ApartFlag is sized anew for each entity,
                    ' so it follows n1.
                    If i1 > n1 Then
                        n1 = n1 + 50
                        ReDim Preserve BoardXY1(n1)
                    End If

                    BoardXY1(i1).acExts.Set(b.MinPoint, b.MaxPoint)
                End If

            End Using
        Next

        Dim TmpNoUse As Integer = 0
        For e = 0 To i1
            If BoardXY1(e).flagNoUse Then
                TmpNoUse = TmpNoUse - 1
            End If
        Next
        ' i1 minus the number of flagged slots is the upper bound ReDim needs: with i1 = 4 and one
        ' flagged slot the result runs from 0 to 3, four frames.
        TmpNoUse = TmpNoUse + i1
        ReDim outBox(TmpNoUse)

        Dim j As Integer
        j = 0
        For e = 0 To i1
            If BoardXY1(e).flagNoUse = False Then
                outBox(j).Set(BoardXY1(e).acExts.MinPoint, BoardXY1(e).acExts.MaxPoint)
                j = j + 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Groups boxes just like the array overload, but writes the frames straight into BoardXY and
    ''' sets Boards, replacing any earlier entries instead of appending. The collection needs at
    ''' least one id.
    ''' </summary>
    Public Sub FindBoardsFromSS(oIdCollection As ObjectIdCollection)
        Dim i As Integer

        Dim n1 As Integer = 50
        Dim BoardXY1(n1) As boxFlag
        Dim i1 As Integer = -1

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acEnt As Entity

        Dim b As Extents3d

        Dim acTransMan As DatabaseServices.TransactionManager = db.TransactionManager
        Using acTrans As Transaction = acTransMan.StartTransaction()
            acEnt = acTransMan.GetObject(oIdCollection(0), OpenMode.ForRead, True)
            b = acEnt.Bounds.GetValueOrDefault()
            BoardXY1(0).acExts.Set(b.MinPoint, b.MaxPoint)
            i1 = i1 + 1
        End Using
        Dim n As Long
        Dim e As Long
        n = oIdCollection.Count

        For e = 1 To n - 1
            Using acTrans As Transaction = acTransMan.StartTransaction()
                acEnt = acTransMan.GetObject(oIdCollection(e), OpenMode.ForRead, True)
                b = acEnt.Bounds.GetValueOrDefault()

                Dim ApartFlag(n1) As Boolean
                Dim tookOverGroup As Boolean
                tookOverGroup = False
                For i = 0 To i1
                    If vallatro_seperate.AbhB(b, BoardXY1(i).acExts) Then
                        If tookOverGroup = False Then


                            BoardXY1(i).acExts.Set(b.MinPoint, b.MaxPoint)
                            tookOverGroup = True
                        Else
                            BoardXY1(i).flagNoUse = True
                        End If
                    Else
                        If vallatro_seperate.AflB(b, BoardXY1(i).acExts) Then
                            ApartFlag(i) = True
                        End If
                    End If
                Next

                Dim apartFromAll As Boolean
                apartFromAll = True
                For i = 0 To i1

                    apartFromAll = apartFromAll And ApartFlag(i)
                Next
                If apartFromAll Then
                    i1 = i1 + 1
                    If i1 > n1 Then
                        n1 = n1 + 50
                        ReDim Preserve BoardXY1(n1)
                    End If

                    BoardXY1(i1).acExts.Set(b.MinPoint, b.MaxPoint)
                End If

            End Using
        Next

        Dim TmpNoUse As Integer = 0
        For e = 0 To i1
            If BoardXY1(e).flagNoUse Then
                TmpNoUse = TmpNoUse - 1
            End If
        Next
        ' Five recorded boxes with one flagged give Boards = -1 + 4 + 1 = 4.
        vallatro_seperate.Boards = TmpNoUse + i1 + 1

        Dim j As Integer
        j = 0
        For e = 0 To i1
            If BoardXY1(e).flagNoUse = False Then
                ' BoardXY keeps at most 255 boards, the limit of FindBoards1 and FindBoards2.
                If j > 254 Then vallatro_seperate.Boards = j : Exit Sub
                vallatro_seperate.BoardXY(j).Set(BoardXY1(e).acExts.MinPoint, BoardXY1(e).acExts.MaxPoint)
                j = j + 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Works out the corners of the current viewport from its centre and size. When FrenceWindow
    ''' returns True, it groups the ids in the collection passed to it into BoardXY.
    ''' </summary>
    Public Sub findBoardsXXX()
        Dim docMdi As Document
        docMdi = Application.DocumentManager.MdiActiveDocument
        Dim dbMdi As Database = docMdi.Database
        Dim aTrans As Transaction = dbMdi.TransactionManager.StartTransaction
        Dim aViewRec As ViewportTableRecord
        Dim minP, maxP As Point2d
        Dim height, width As Double
        Dim centerP As Point2d
        Dim oId As ObjectIdCollection

        Try
            'select view
            aViewRec = aTrans.GetObject(docMdi.Editor.CurrentViewportObjectId, OpenMode.ForWrite)
            height = aViewRec.Height
            width = aViewRec.Width
            centerP = aViewRec.CenterPoint

            ' Each corner lies half the view width and height from the centre: a view 400 by 300
            ' centred on (200,150) spans (0,0) to (400,300).
            minP = New Point2d(centerP.X - width / 2, centerP.Y - height / 2)
            maxP = New Point2d(centerP.X + width / 2, centerP.Y + height / 2)
            aTrans.Commit()
        Finally
            If aTrans IsNot Nothing Then
                aTrans.Dispose()
            End If
        End Try

        oId = New ObjectIdCollection
        If FrenceWindow(oId) Then

            FindBoardsFromSS(oId)
        End If
    End Sub
    ''' <summary>
    ''' Prompts for one entity and returns its id, or ObjectId.Null for anything other than a pick.
    ''' </summary>
    Public Function SelectAnEntity(strPrompt As String) As ObjectId
        Err.Clear()
        On Error Resume Next
        Dim ed As Editor = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        Dim acEntPrompt As PromptEntityResult
        Dim acEntPrOpt As PromptEntityOptions =
               New PromptEntityOptions(strPrompt)
        Do
            acEntPrompt = ed.GetEntity(acEntPrOpt)
            ' Repeated prompts use a shorter message.
            acEntPrOpt.Message = vbLf & "请点取>"
            ' Only these four statuses end the loop; any other status, such as a keyword reply,
            ' asks again.
            If acEntPrompt.Status = PromptStatus.Cancel Or
                 acEntPrompt.Status = PromptStatus.OK Or
                 acEntPrompt.Status = PromptStatus.Error Or
                 acEntPrompt.Status = PromptStatus.None Then Exit Do
        Loop

        If (acEntPrompt.Status = PromptStatus.OK) Then
            ed.WriteMessage(vbCrLf)
            SelectAnEntity = acEntPrompt.ObjectId

        Else
            SelectAnEntity = ObjectId.Null
            Exit Function
        End If


    End Function
    ''' <summary>
    ''' Reads a value from HKEY_LOCAL_MACHINE\SOFTWARE\VALLATRO_SP. When the subkey is missing,
    ''' OpenSubKey returns Nothing, GetValue then throws, and the Catch gives an empty string; a
    ''' missing value returns Nothing.
    ''' </summary>
    Public Function readRegStr(ByVal item As String) As String
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine

        Try

            Using reg1 As Microsoft.Win32.RegistryKey = reg.OpenSubKey("SOFTWARE")
                Using reg2 As Microsoft.Win32.RegistryKey = reg1.OpenSubKey("VALLATRO_SP")
                    readRegStr = reg2.GetValue(item)
                End Using
            End Using
        Catch
            readRegStr = ""
        End Try

    End Function
    ''' <summary>
    ''' Stores strValue under item in HKEY_LOCAL_MACHINE\SOFTWARE\VALLATRO_SP, creating the subkey
    ''' when absent. Writing below HKEY_LOCAL_MACHINE usually needs elevated rights; any exception
    ''' is reported in a message box and the value is not written.
    ''' </summary>
    Public Sub writeRegStr(ByVal item As String, ByVal strValue As String)
        '写到HKEY_LOCAL_MACHINE
        Try
            Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            Dim reg1 As Microsoft.Win32.RegistryKey = reg.CreateSubKey("VALLATRO_SP")
            reg1.SetValue(item, strValue)
        Catch
            MsgBox("写注册表错误")
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Loads the BlockNames registry value into BlockNames for FindBoards2 and returns False when
    ''' there is nothing to load.
    ''' </summary>
    Public Function ReadBlockNames() As Boolean
        Err.Clear()
        On Error Resume Next


        Dim str As String
        str = readRegStr("BlockNames")
        ' In VB a Nothing string compares equal to "", so a missing value also ends here.
        If str = "" Then
            ReadBlockNames = False
            Exit Function
        End If
        Dim tmpstr As String
        Dim strArray() As String
        ' Values are separated by |, and empty pieces are skipped. Names are appended, so
        ' BlockNames keeps its earlier entries.
        strArray = Split(str, "|")
        For i As Integer = 0 To UBound(strArray)
            tmpstr = strArray(i)
            If tmpstr <> "" Then
                BlockNames.Add(tmpstr)
            End If
        Next
        ReadBlockNames = True




    End Function
    ''' <summary>
    ''' Orders the boards into columns from left to right, each read from top to bottom. It sorts on
    ''' the left edge, cuts the list into columns, and then sorts each column by its top edge.
    ''' </summary>
    Sub SortBoardsByW()
        Err.Clear()
        On Error Resume Next

        If Boards <= 1 Then Exit Sub
        Dim i, k As Integer
        For i = 0 To Boards - 1
            For k = i + 1 To Boards - 1
                If BoardXY(i).MinPoint.X > BoardXY(k).MinPoint.X Then
                    Dim extTmp As Extents3d
                    extTmp = BoardXY(i)
                    BoardXY(i) = BoardXY(k)
                    BoardXY(k) = extTmp
                End If
            Next
        Next

        ' BoardsW holds the start index of each column plus a final entry equal to Boards that
        ' closes the last column; 257 slots cover 256 boards and that end mark.
        Dim BoardsW(256) As Integer
        Dim y As Integer
        y = 0
        For i = 0 To Boards - 1
            Dim wTmp As Double
            wTmp = BoardXY(i).MaxPoint.X - BoardXY(i).MinPoint.X
            ' A board starts a new column when its left edge lies right of the column's first
            ' board's right edge minus a tenth of its own width. Boards at X 0-420, 0-420 and
            ' 430-850 give columns starting at 0 and 2, since 430 exceeds 420 - 42 = 378.
            If BoardXY(i).MinPoint.X > BoardXY(BoardsW(y)).MaxPoint.X - wTmp / 10 Then
                y = y + 1
                BoardsW(y) = i
            End If
        Next
        y = y + 1
        BoardsW(y) = Boards
        For k = 0 To y - 1
            For i = BoardsW(k) To BoardsW(k + 1) - 1
                For j As Integer = i + 1 To BoardsW(k + 1) - 1
                    ' Inside a column, the higher top edge comes first.
                    If BoardXY(i).MaxPoint.Y < BoardXY(j).MaxPoint.Y Then
                        Dim extTmp As Extents3d
                        extTmp = BoardXY(i)
                        BoardXY(i) = BoardXY(j)
                        BoardXY(j) = extTmp
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Orders the boards into rows from top to bottom, each read from left to right. It sorts on
    ''' the top edge, cuts the list into rows, and then sorts each row by its right edge.
    ''' </summary>
    Sub SortBoardsByZ()
        Err.Clear()
        On Error Resume Next

        If Boards <= 1 Then Exit Sub
        Dim i, k As Integer
        For i = 0 To Boards - 1
            For k = i + 1 To Boards - 1
                If BoardXY(i).MaxPoint.Y < BoardXY(k).MaxPoint.Y Then
                    Dim extTmp As Extents3d
                    extTmp = BoardXY(i)
                    BoardXY(i) = BoardXY(k)
                    BoardXY(k) = extTmp
                End If
            Next
        Next

        Dim BoardsW(256) As Integer
        Dim y As Integer
        y = 0
        For i = 0 To Boards - 1
            Dim wTmp As Double
            wTmp = BoardXY(i).MaxPoint.Y - BoardXY(i).MinPoint.Y
            ' A board starts a new row when its top edge lies below the row's first board's bottom
            ' edge plus a tenth of its own height. Two boards spanning Y 300-600 and one spanning
            ' 0-290 put the third in a second row, since 290 is below 300 + 29 = 329.
            If BoardXY(i).MaxPoint.Y < BoardXY(BoardsW(y)).MinPoint.Y + wTmp / 10 Then
                y = y + 1
                BoardsW(y) = i
            End If
        Next
        y = y + 1
        BoardsW(y) = Boards
        For k = 0 To y - 1
            For i = BoardsW(k) To BoardsW(k + 1) - 1
                For j As Integer = i + 1 To BoardsW(k + 1) - 1
                    ' Inside a row, the smaller right edge comes first.
                    If BoardXY(i).MaxPoint.X > BoardXY(j).MaxPoint.X Then
                        Dim extTmp As Extents3d
                        extTmp = BoardXY(i)
                        BoardXY(i) = BoardXY(j)
                        BoardXY(j) = extTmp
                    End If
                Next
            Next
        Next

    End Sub


End Module
End Namespace
