' Finds the drawing frames in the active AutoCAD drawing, records their extents in the shared
' BoardXY array with their count in Boards, orders them, and then writes each one out as its own
' DWG or passes it to plotWindow. DoJob drives a run in four steps: it resets Boards, calls
' FindBoards to fill the array by one of three detection modes, sorts with SortBoardsByW or
' SortBoardsByZ, and then loops over the boards. RecBoard and RecBoard1 decide what enters the
' array, using IsNotIn and AbhB to reject boxes already enclosed by a recorded frame. Each frame
' that is handled gets a coloured, non-plotting marker rectangle. The marker ids are kept in
' oIdC_MarkSquar, and eraseMarkSquar removes those markers later. FindBoardsFromSS takes the
' bounds of any set of entities and groups them into frames by containment and separation.
Imports System.IO
Imports System.Collections.Specialized
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Acet = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.ApplicationServices.Application

Namespace DWG_seperate2014
Module vallatro_seperate
    Public Maindlg As Object       '//主窗体对象
    ''' <summary>
    ''' Layer whose polylines FindBoards1 accepts as frames. It must be set before FindBoards runs
    ''' in mode 1.
    ''' </summary>
    Public LayerName As String
    ''' <summary>
    ''' While True, eraseMarkSquar returns at once and leaves the markers in place.
    ''' </summary>
    Public IsDoing As Boolean

    ''' <summary>
    ''' Block names that FindBoards2 matches. ReadBlockNames appends names to this list from the
    ''' registry.
    ''' </summary>
    Public BlockNames As StringCollection = New StringCollection

    ''' <summary>
    ''' Only indices 0 to Boards - 1 of BoardXY are current. DoJob resets this count without
    ''' clearing the array.
    ''' </summary>
    Public Boards As Integer = 0                                  '//边框数
    ''' <summary>
    ''' An upper bound of 255 gives 256 slots. FindBoards1 and FindBoards2 refuse selections of more
    ''' than 255 items, and the ObjectIdCollection overload of FindBoardsFromSS stops filling at
    ''' index 254.
    ''' </summary>
    Public BoardXY(255) As Extents3d                      '//图框对面点的坐标数组

    ''' <summary>
    ''' AddLightweightPolyline adds ids to this collection, and eraseMarkSquar empties it.
    ''' </summary>
    Public oIdC_MarkSquar As New ObjectIdCollection        '//加颜色的标记方框实体

    '-----------------------------------------------------------------------------
    '//删除颜色标记框
    Public Sub eraseMarkSquar()
        ' Erases every marker recorded by AddLightweightPolyline, using one transaction for each
        ' id, and then empties the id list so the same markers are not erased twice.
        If IsDoing Then Exit Sub
        If oIdC_MarkSquar Is Nothing Then Exit Sub
        ' The ids are opened through the active drawing's database, so they must belong to the
        ' drawing that is active now.
        Dim acDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim acEnt As DatabaseServices.Entity
        Dim i As Integer
        With acDb.TransactionManager
            For i = 0 To oIdC_MarkSquar.Count - 1
                Using myt As Transaction = .StartTransaction
                    ' 使用标记方框的objectID，打开该实体
                    acEnt = .GetObject(oIdC_MarkSquar(i), DatabaseServices.OpenMode.ForWrite, False)
                    acEnt.Erase(True)
                    myt.Commit()
                End Using
            Next
        End With
        oIdC_MarkSquar.Clear()
    End Sub


    '-------------------------------------------------------------------------------
    '//获得本图的文件名，带子路径
    Public Function AskDwgNameWithSubPath() As String
        ' Returns the file path without its first segment and without its last four characters.
        ' Errors are skipped by On Error Resume Next.
        Err.Clear()
        On Error Resume Next
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDb As Database = acDoc.Database
        Dim fName As String = acDb.Filename
        ' DWGTITLED is 0 while the drawing has never been named. In that case the fixed unnamed
        ' placeholder is returned instead of a path.
        If Convert.ToInt16(GetSystemVariable("DWGTITLED")) = 0 Then
            AskDwgNameWithSubPath = "未命名"
            Exit Function
        End If
        ' Compares the length after the last backslash with the length before the first one. For
        ' C:\dwg\a.dwg the values are 5 and 2, so the Else branch cuts twice, giving dwg\a.dwg and
        ' then a.dwg. Dropping four characters then leaves a. For C:\x\y\a.dwg the same steps give
        ' y\a. The final Left call drops four characters, which removes the extension only when it
        ' is ".dwg" or another extension of that length.
        If Len(fName) - InStrRev(fName, "\") = InStr(fName, "\") - 1 Then
            fName = Right(fName, Len(fName) - InStr(fName, "\"))
            AskDwgNameWithSubPath = Left(fName, Len(fName) - 4)
        Else
            fName = Right(fName, Len(fName) - InStr(fName, "\"))
            fName = Right(fName, Len(fName) - InStr(fName, "\"))
            AskDwgNameWithSubPath = Left(fName, Len(fName) - 4)
        End If
    End Function

    '-------------------------------------------------------------------------------
    '//获得本图的文件名,不带子路径
    Public Function AskDwgNameWithNoPath() As String
        ' Uses the same untitled check as AskDwgNameWithSubPath. Otherwise
        ' GetFileNameWithoutExtension removes both the folder and the extension, so C:\x\y\a.dwg
        ' gives a.
        Err.Clear()
        On Error Resume Next
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDb As Database = acDoc.Database
        Dim fName As String = acDb.Filename
        If Convert.ToInt16(GetSystemVariable("DWGTITLED")) = 0 Then
            AskDwgNameWithNoPath = "未命名"
            Exit Function
        End If
        AskDwgNameWithNoPath = System.IO.Path.GetFileNameWithoutExtension(fName)
    End Function
    '----------------------------------------------------------------------------
    '//添加LWPOLYLINE 函数
    Public Sub AddLightweightPolyline(ByVal acExts As Extents3d, col As Integer)
        ' Adds a closed rectangle around acExts to model space as a marker, in ACI colour col.
        ' Callers pass 1, 2 and 3, which are red, yellow and green. The rectangle goes on the
        ' non-plotting layer that CreatLayerNP creates or updates first. Its id is stored for
        ' eraseMarkSquar. Errors are skipped, so a failure can leave no marker.
        Err.Clear()
        On Error Resume Next
        CreatLayerNP()
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
        Using acTrans
            ' 打开块表以进行读操作
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

            ' 打开模型空间块表记录以进行写操作
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject( _
                acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' 创建并添加LWPOLYLINE实体
            Dim acPt2d1 As New Point2d(acExts.MinPoint.X, acExts.MinPoint.Y)
            ' Corners are added in the order minimum, lower-right, maximum, upper-left, so the
            ' outline runs around the box without crossing itself.
            Dim acPt2d2 As New Point2d(acExts.MinPoint.X, acExts.MaxPoint.Y)
            Dim acPt2d3 As New Point2d(acExts.MaxPoint.X, acExts.MinPoint.Y)
            Dim acPt2d4 As New Point2d(acExts.MaxPoint.X, acExts.MaxPoint.Y)

            ' The segment width is one twentieth of the box width, so the marker scales with the
            ' frame. A frame 420 units wide gets sides 21 units wide.
            Dim baseWidth As Double = (acExts.MaxPoint.X - acExts.MinPoint.X) / 20
            Dim acPoly2d As New Polyline
            acPoly2d.SetDatabaseDefaults()

            acPoly2d.AddVertexAt(0, acPt2d1, 0, baseWidth, baseWidth)
            acPoly2d.AddVertexAt(1, acPt2d3, 0, baseWidth, baseWidth)
            acPoly2d.AddVertexAt(2, acPt2d4, 0, baseWidth, baseWidth)
            acPoly2d.AddVertexAt(3, acPt2d2, 0, baseWidth, baseWidth)
            acPoly2d.Closed = True
            acPoly2d.ColorIndex = col
            acPoly2d.Layer = "VALLATRO_NoPlot"
            '下述一行保存标记框的ID
            oIdC_MarkSquar.Add(acBlkTblRec.AppendEntity(acPoly2d))

            ' Registers the new polyline with the transaction, so it is committed along with the
            ' transaction.
            acTrans.AddNewlyCreatedDBObject(acPoly2d, True)

            ' 提交数据库的改变...
            acTrans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Makes sure the layer VALLATRO_NoPlot exists and is not plottable. A missing layer is added
    ''' with ACI colour 1. An existing layer is opened for write and its IsPlottable is set back to
    ''' False. Either way, markers on that layer never appear on plots.
    ''' </summary>
    Private Sub CreatLayerNP()
        Err.Clear()
        On Error Resume Next
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
        Using acTrans
            'If the layer table has the layer then
            'create an object reference to it for
            'use in this procedure.
            Dim acLyrTbl As LayerTable = acTrans.GetObject(acCurDb.LayerTableId, OpenMode.ForRead)
            Dim acLyrTblRec As LayerTableRecord
            Dim strLayerName As String = "VALLATRO_NoPlot"
            acLyrTblRec = New LayerTableRecord
            'If layer not in table then add it
            If Not acLyrTbl.Has(strLayerName) Then
                acLyrTblRec.Color = Color.FromColorIndex(ColorMethod.ByAci, 1)
                acLyrTblRec.Name = strLayerName
                acLyrTblRec.IsPlottable = False
                ' The layer table was opened for read, so UpgradeOpen switches it to write before
                ' Add.
                acLyrTbl.UpgradeOpen()
                acLyrTbl.Add(acLyrTblRec)
                acTrans.AddNewlyCreatedDBObject(acLyrTblRec, True)
            Else
                acLyrTblRec = acTrans.GetObject(acLyrTbl(strLayerName), OpenMode.ForWrite)
                acLyrTblRec.IsPlottable = False
            End If
            acTrans.Commit()
        End Using

    End Sub
    '----------------------------------------------------------------------------
    '//新建函数，用于精确计算图块对象的包围盒
    '//函数会再次打开对象，计算其WOrldDraw的包围盒，而不是缩略点的包围盒，以防止以外的情况
    '//函数依赖外边的事物处理
    Public Function CalBoundingBox2(idarray() As ObjectId) As Extents3d
        ' Merges the geometric extents of each entity into one box. Each entity is opened in its
        ' own short transaction, which is disposed without Commit because nothing is written. If
        ' reading an entity fails, the box is reset to a zero-size box at the origin, and later
        ' entities are added onto that box.
        Dim outBox = New Extents3d
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tm As DatabaseServices.TransactionManager = db.TransactionManager
        For Each oId As ObjectId In idarray
            Dim myt As Transaction = tm.StartTransaction
            Try
                Dim acEnt As Entity = tm.GetObject(oId, OpenMode.ForRead, True)
                outBox.AddExtents(acEnt.GeometricExtents)
            Catch
                outBox.Set(New Point3d(0.0, 0.0, 0.0), New Point3d(0.0, 0.0, 0.0))
            Finally
                myt.Dispose()
            End Try
        Next
        Return outBox
    End Function
    '----------------------------------------------------------------------------
    '//新建函数，用于计算图块对象的包围盒
    '//函数需要在外边调用者构建整体包围盒的集合对象，本函数处理后的对象自动加入集合，但不负责集合的初始化
    '//函数返回参数是包围盒的对角点
    Public Function CalBoundingBox(ByVal idarray() As ObjectId) As Extents3d
        ' Builds the union of the entities' extents by tracking six minima and maxima, seeded by
        ' the first readable entity. Entities whose extents cannot be read are skipped. If none
        ' can be read, the variables keep their default of 0, so the result is the all-zero box
        ' that RecBoard and RecBoard1 ignore. Example: (0,0)-(10,5) and (8,-2)-(20,4) give
        ' (0,-2)-(20,5).
        Dim outBox = New Extents3d
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tm As DatabaseServices.TransactionManager = db.TransactionManager

        ' One transaction covers every read. It is disposed without Commit because nothing is
        ' changed.
        Using myT As Transaction = tm.StartTransaction
            Dim bFirst As Boolean = True
            Dim maxX As Double
            Dim maxY As Double
            Dim maxZ As Double
            Dim minX As Double
            Dim minY As Double
            Dim minZ As Double
            Dim tmpExts As Extents3d
            For Each oId As ObjectId In idarray
                Dim hasExtents As Boolean = True
                Try
                    ' The True argument lets an erased object be opened as well.
                    Dim acEnt As Entity = tm.GetObject(oId, OpenMode.ForRead, True)
                    tmpExts = acEnt.GeometricExtents
                Catch
                    hasExtents = False
                Finally
                End Try
                If hasExtents Then
                    If bFirst Then
                        minX = tmpExts.MinPoint.X
                        minY = tmpExts.MinPoint.Y
                        minZ = tmpExts.MinPoint.Z
                        maxX = tmpExts.MaxPoint.X
                        maxY = tmpExts.MaxPoint.Y
                        maxZ = tmpExts.MaxPoint.Z
                        bFirst = False
                    Else
                        If tmpExts.MinPoint.X < minX Then minX = tmpExts.MinPoint.X
                        If tmpExts.MinPoint.Y < minY Then minY = tmpExts.MinPoint.Y
                        If tmpExts.MinPoint.Z < minZ Then minZ = tmpExts.MinPoint.Z
                        If tmpExts.MaxPoint.X > maxX Then maxX = tmpExts.MaxPoint.X
                        If tmpExts.MaxPoint.Y > maxY Then maxY = tmpExts.MaxPoint.Y
                        If tmpExts.MaxPoint.Z > maxZ Then maxZ = tmpExts.MaxPoint.Z
                    End If
                End If
            Next

            Dim temppt1 As Point3d = New Point3d(minX, minY, minZ)
            Dim temppt2 As Point3d = New Point3d(maxX, maxY, maxZ)
            outBox.Set(temppt1, temppt2)
        End Using
        Return outBox
    End Function

    '------------------------------------
    Public Function CalBoundingBox(oId As ObjectId) As Extents3d
        ' Returns the geometric extents of one entity. There is no handler here, so an entity
        ' without extents raises an exception to the caller.
        Dim outBox = New Extents3d
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tm As DatabaseServices.TransactionManager = db.TransactionManager
        Dim myT As Transaction
        myT = tm.StartTransaction
        Using myT
            Dim acEnt As Entity = tm.GetObject(oId, OpenMode.ForRead, True)
            outBox = acEnt.GeometricExtents
        End Using
        Return outBox
    End Function

    '------------------------------
    '//新函数，用于标记文字边框，不抛出任何异常
    Public Sub DrawTmpSquar(acExts As Extents3d)
        ' Draws the box outline and both diagonals as temporary, highlighted editor vectors in
        ' colour 1. These vectors are not database entities, so there is nothing to erase
        ' afterwards. The two built corners get Z 0, while the minimum and maximum points keep
        ' their own Z.
        Err.Clear()
        On Error Resume Next
        Dim pt1 As Point3d = acExts.MinPoint
        Dim pt2 As Point3d = New Point3d(acExts.MaxPoint.X, acExts.MinPoint.Y, 0)
        Dim pt3 As Point3d = acExts.MaxPoint
        Dim pt4 As Point3d = New Point3d(acExts.MinPoint.X, acExts.MaxPoint.Y, 0)
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor
        ed = Application.DocumentManager.MdiActiveDocument.Editor
        ed.DrawVector(pt1, pt2, 1, True)
        ed.DrawVector(pt2, pt3, 1, True)
        ed.DrawVector(pt4, pt3, 1, True)
        ed.DrawVector(pt4, pt1, 1, True)
        ed.DrawVector(pt3, pt1, 1, True)
        ed.DrawVector(pt4, pt2, 1, True)
    End Sub

    '-------------------------------------
    '//获得用户的输入参数
    Public Sub AskExt(ByRef minP As Point3d, ByRef maxP As Point3d)
        ' Returns the corners of the area to search. When a paper-space layout is current, these
        ' are that layout's extents; otherwise they are the model-space Extmin and Extmax stored
        ' in the database. On an error the ByRef points keep whatever the caller passed in.
        Err.Clear()
        On Error Resume Next
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
        Dim lay As Layout
        Dim layMrg As LayoutManager
        Using acTrans
            layMrg = LayoutManager.Current
            lay = acTrans.GetObject(layMrg.GetLayoutId(layMrg.CurrentLayout), OpenMode.ForRead)
            ' UCase makes the comparison with the model layout's name case-insensitive.
            If UCase(lay.LayoutName) <> "MODEL" Then
                '在布局空间中如果选择了所有图形
                maxP = lay.Extents.MaxPoint
                minP = lay.Extents.MinPoint
            Else
                minP = acCurDb.Extmin
                maxP = acCurDb.Extmax
            End If
            acTrans.Commit()
        End Using

        Exit Sub
    End Sub

    '--------------------------------------
    '//Zoom Extend
    Public Sub ZoomE()
        ' Makes a late-bound call on the COM application object. Any failure is ignored.
        Err.Clear()
        On Error Resume Next
        AcadApplication.ZoomExtents()
    End Sub


    '-------------------------------------
    '// 检查ACAD实体中有无代理实体用的函数
    Public Function hasProxy(aBox As Extents3d) As Boolean
        ' Reports whether the window given by aBox contains any proxy entity, using a window
        ' selection filtered on the ACAD_PROXY_ENTITY type. An Error status from the selection, or
        ' any other error, gives False.
        Err.Clear()
        On Error Resume Next
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim typValsXsf As TypedValue() = New TypedValue() {New TypedValue(DxfCode.Start, "ACAD_PROXY_ENTITY")}
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectWindow(aBox.MinPoint, aBox.MaxPoint, sfw)
        If psr.Status = PromptStatus.Error Then
            hasProxy = False
            Exit Function
        End If
        Dim ss As SelectionSet = psr.Value
        If ss.Count > 0 Then
            hasProxy = True
            Exit Function
        Else
            hasProxy = False
            Exit Function
        End If
    End Function


    '-----------------------------
    '//使用窗口选择集设置，对图形进行截取
    Public Sub Wblock(aBox As Extents3d, blkname As String)
        ' Writes the non-proxy entities that lie wholly inside aBox to the new drawing file
        ' blkname, using the minimum corner of aBox as the base point. It then marks the frame
        ' green (3) when the window holds no proxy, yellow (2) when proxies were left out, and red
        ' (1) when writing failed. If the selection returns Error, the sub exits with no file and
        ' no marker.
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim localDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        ' The <NOT ... NOT> pair excludes proxy entities. hasProxy checks for those separately
        ' below.
        Dim typValsXsf As TypedValue() = New TypedValue() {New TypedValue(DxfCode.Operator, "<NOT"), New TypedValue(DxfCode.Start, "ACAD_PROXY_ENTITY"), New TypedValue(DxfCode.Operator, "NOT>")}
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectWindow(aBox.MinPoint, aBox.MaxPoint, sfw)

        If psr.Status = PromptStatus.Error Then
            Exit Sub
        End If
        Dim ss As SelectionSet = psr.Value
        Dim idc As New ObjectIdCollection
        Dim count As Long = ss.Count
        Dim ind As Long
        ' hasProxy runs a second window selection over the same box, this time keeping only
        ' proxies.
        Dim bProxy As Boolean = hasProxy(aBox)
        Try
            For ind = 0 To count - 1
                ' The ids are copied one by one into an ObjectIdCollection, which is the form
                ' Database.Wblock accepts.
                idc.Add(ss.GetObjectIds()(ind))
            Next
            ' Database.Wblock copies the listed entities into a new database. SaveAs writes it in
            ' the AC1015 format, and Using disposes it afterwards.
            Using tmpDB As Database = localDb.Wblock(idc, aBox.MinPoint)
                tmpDB.SaveAs(blkname, DwgVersion.AC1015)
            End Using
            If bProxy Then
                AddLightweightPolyline(aBox, 2)
                ed.WriteMessage("图纸" & blkname & "成功保存。黄色标记的图纸包含不能复制的代理实体，请注意！" + vbCrLf)
            Else
                AddLightweightPolyline(aBox, 3)
                ed.WriteMessage("图纸" & blkname & "成功保存。" + vbCrLf)
            End If
        Catch ex As System.Exception
            AddLightweightPolyline(aBox, 1)
            ed.WriteMessage("红色标记的图纸存盘错误！常见原因是存在不能克隆的代理实体" + vbCrLf)
        End Try

    End Sub


    '----------------------------------------------------------
    '//交叉窗口处理函数
    Public Function CrossWindow(minP As Point3d, maxP As Point3d, ByRef outExts As Extents3d) As Boolean
        ' Runs a crossing selection of polylines and block references between minP and maxP, and
        ' returns their combined bounding box in outExts. It returns False and leaves outExts
        ' untouched in two cases: the window lies inside an already recorded board, or the
        ' selection reports Error. FindBoards0 calls it with two points that share the same X.
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim oIdarray() As ObjectId
        '   ===============================
        If Boards > 0 Then
            Dim indx As Integer
            For indx = 1 To Boards
                ' AbhB(board, window) is True only when the board encloses the window and is
                ' larger. Windows inside frames already found are therefore skipped, which saves
                ' FindBoards0 repeat selections.
                If AbhB(BoardXY(indx - 1), New Extents3d(minP, maxP)) Then
                    CrossWindow = False
                    Exit Function
                End If
            Next
        End If

        ' Inside the <OR ... OR> group, an entity matches when it is LWPOLYLINE, POLYLINE or
        ' INSERT.
        Dim typValsXsf As TypedValue() = New TypedValue() { _
            New TypedValue(DxfCode.Operator, "<OR"), New TypedValue(DxfCode.Start, "LWPOLYLINE"), New TypedValue(DxfCode.Start, "POLYLINE"), _
            New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.Operator, "OR>")}
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectCrossingWindow(minP, maxP, sfw)
        If psr.Status = PromptStatus.Error Then
            CrossWindow = False
        Else
            Dim ss As SelectionSet = psr.Value
            oIdarray = ss.GetObjectIds()

            '函数内部生成包围盒，保存到outExts中,并返回成功
            outExts = CalBoundingBox(oIdarray)
            CrossWindow = True
        End If
        '   ===============================

    End Function

    '----------------------------------
    '//窗口处理函数
    Public Function Window(minP As Point3d, maxP As Point3d, ByRef outExts As Extents3d) As Boolean
        ' Works like CrossWindow, but with a plain window selection, so only entities lying wholly
        ' inside the window count. It also draws the diagonal from minP to maxP as a temporary
        ' vector. RecBoard uses this function to recompute a box.
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim oIdarray() As ObjectId
        '   ===============================
        If Boards > 0 Then
            Dim indx As Integer
            For indx = 1 To Boards
                If AbhB(BoardXY(indx - 1), New Extents3d(minP, maxP)) Then
                    Window = False
                    Exit Function
                End If
            Next
        End If
        ed.DrawVector(minP, maxP, 1, True)
        Dim typValsXsf As TypedValue() = New TypedValue() { _
            New TypedValue(DxfCode.Operator, "<OR"), New TypedValue(DxfCode.Start, "LWPOLYLINE"), New TypedValue(DxfCode.Start, "POLYLINE"), _
                                New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.Operator, "OR>")}
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectWindow(minP, maxP, sfw)
        If psr.Status = PromptStatus.Error Then
            Window = False
        Else
            Dim ss As SelectionSet = psr.Value
            oIdarray = ss.GetObjectIds()

            '函数内部生成包围盒，保存到outExts中,并返回成功
            outExts = CalBoundingBox(oIdarray)
            Window = True
        End If
        '   ===============================
    End Function


    '-----------------------------------
    '//识别图框的主处理函数
    Public Sub FindBoards(FindBoardsMode As Integer)
        ' Runs the detector chosen by FindBoardsMode: 0 is the grid scan, 1 takes polylines on
        ' LayerName, and 2 takes block references named in BlockNames. Any other value leaves
        ' BoardXY unchanged.
        Err.Clear()
        On Error Resume Next
        Select Case FindBoardsMode
            Case 0
                FindBoards0()
                Exit Sub
            Case 1
                FindBoards1()
                Exit Sub
            Case 2
                FindBoards2()
                Exit Sub
        End Select
    End Sub

    '-----------------------------------
    '//识别图框的主处理函数
    Public Sub FindBoards0()
        ' Scans the drawing extents as a 30 by 30 grid. For each cell it selects along the cell's
        ' right edge, one cell high, and records the resulting box if its sides are within a 2:1
        ' ratio. Otherwise it moves the line left by one fifth of that box's width, tries once
        ' more, and records whatever the retry gives. RecBoard drops boxes that are already
        ' covered.
        Err.Clear()
        On Error Resume Next
        Dim outEx As Extents3d
        '//读取整个图形四个点的坐标
        Dim minP As Point3d
        Dim maxP As Point3d

        Call AskExt(minP, maxP)

        Dim y As Double = maxP.Y - minP.Y
        '//左右查找
        Dim i As Integer
        Dim j As Integer
        Dim tmp, tmp2 As Point3d
        Dim dx As Double = maxP.X - minP.X
        For i = 0 To 29
            For j = 0 To 29
                ' Example: extents of 3000 by 1500 give cells 100 by 50. For i = 0 and j = 0, the
                ' segment runs at X = minX + 100 from minY to minY + 50, and the last column lands
                ' exactly on maxX.
                tmp = New Point3d(minP.X + i * dx / 30 + dx / 30, minP.Y + j * y / 30, 0)
                tmp2 = New Point3d(tmp.X, tmp.Y + y / 30, 0)
                Dim suc As Boolean = CrossWindow(tmp, tmp2, outEx)
                If Not suc Then Continue For
                If boxSharp(outEx) = False Then
                    Dim bigX As Double = outEx.MaxPoint.X - outEx.MinPoint.X
                    ' Example: if the first box found is 900 wide, the line moves 180 to the left
                    ' before the retry.
                    tmp = New Point3d(minP.X + i * dx / 30 + dx / 30 - bigX / 5, minP.Y + j * y / 30, 0)
                    tmp2 = New Point3d(tmp.X, tmp.Y + y / 30, 0)
                    suc = CrossWindow(tmp, tmp2, outEx)
                    If suc Then
                        RecBoard(outEx)
                    End If
                Else
                    RecBoard(outEx)
                End If

            Next
        Next
    End Sub


    '-----------------------------------------
    '//识别图块模式的处理函数
    Public Sub FindBoards1()
        ' Takes every LWPOLYLINE or POLYLINE on LayerName that crosses the drawing extents as a
        ' frame, and passes each one's extents to RecBoard1. Nothing is recorded when the
        ' selection fails, when it is empty, or when it holds more than 255 items.
        Err.Clear()
        On Error Resume Next
        Dim outEx As Extents3d
        Dim minP As Point3d
        Dim maxP As Point3d
        ' AskExt fills its first argument with the lower corner, so here maxP holds the lower
        ' corner and minP the upper one. SelectCrossingWindow receives them in the same order, so
        ' the window still spans the whole extents.
        Call AskExt(maxP, minP)
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Build the filter list so that only polylines on the
        ' provided layer are selected
        Dim typValsXsf As TypedValue() = New TypedValue() { _
                New TypedValue(DxfCode.Operator, "<OR"), New TypedValue(DxfCode.Start, "LWPOLYLINE"), New TypedValue(DxfCode.Start, "POLYLINE"), _
                                    New TypedValue(DxfCode.Operator, "OR>"), New TypedValue(DxfCode.LayerName, LayerName)}
        ' Entries outside the OR group are combined with AND, so the layer-name test applies to
        ' both polyline types.
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectCrossingWindow(maxP, minP, sfw)
        If psr.Status = PromptStatus.Error Then
            Exit Sub
        End If

        ' Do our stuff with the selection set
        Dim ss As SelectionSet = psr.Value
        Dim oIdArray() As ObjectId = ss.GetObjectIds()
        Dim indx As Integer
        Dim noBoards As Integer = ss.Count
        If noBoards > 255 Or noBoards <= 0 Then
            Exit Sub
        End If
        For indx = 0 To noBoards - 1
            ' Each selected polyline's own extents become one candidate frame.
            outEx = CalBoundingBox(oIdArray(indx))
            RecBoard1(outEx)
        Next
    End Sub


    '-----------------------------------------
    '//识别块名数组内的图块框，识别图块模式的处理函数
    Public Sub FindBoards2()
        ' Takes block references whose name is in BlockNames and that cross the drawing extents as
        ' frames, and records each one's extents with RecBoard. The same 1 to 255 count limits as
        ' FindBoards1 apply.
        Err.Clear()
        On Error Resume Next
        Dim outEx As Extents3d
        Dim minP As Point3d
        Dim maxP As Point3d
        Call AskExt(maxP, minP)
        ' Names are joined with commas, which the block-name filter reads as alternatives. For the
        ' names A and B this builds A,B.
        Dim str As String = ""
        If BlockNames.Count > 0 Then str = BlockNames(0)
        For i As Integer = 1 To BlockNames.Count - 1
            str = str & "," & BlockNames(i)
        Next
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Build the filter list so that only entities of the provided
        ' block names are selected
        Dim typValsXsf As TypedValue() = New TypedValue() { _
                New TypedValue(DxfCode.Start, "Insert"), New TypedValue(DxfCode.BlockName, str)}
        Dim sfw As SelectionFilter = New SelectionFilter(typValsXsf)
        Dim psr As PromptSelectionResult = ed.SelectCrossingWindow(maxP, minP, sfw)
        If psr.Status = PromptStatus.Error Then
            Exit Sub
        End If

        ' Do our stuff with the selection set
        Dim ss As SelectionSet = psr.Value
        Dim oIdArray() As ObjectId = ss.GetObjectIds()
        Dim indx As Integer
        Dim noBoards As Integer = ss.Count
        If noBoards > 255 Or noBoards <= 0 Then
            Exit Sub
        End If
        For indx = 0 To noBoards - 1
            outEx = CalBoundingBox(oIdArray(indx))
            RecBoard(outEx)
        Next

    End Sub


    '-----------------------------------
    '//判断窗口是否长宽比符合要求的函数
    Public Function boxSharp(aBox As Extents3d)
        ' Returns True when neither side is more than twice the other. Example: 420 by 297 gives
        ' True, while 900 by 297 gives False because 900 > 594.
        Dim x As Double
        Dim y As Double
        x = aBox.MaxPoint.X - aBox.MinPoint.X
        y = aBox.MaxPoint.Y - aBox.MinPoint.Y
        If x > (2 * y) Or y > 2 * x Then
            boxSharp = False
        Else
            boxSharp = True
        End If
    End Function

    '-----------------------------------
    '//主处理函数
    Public Function DoJob(FindBoardsMode As Integer, job As String, savePath As String, plottor As String, plotsize As String, plotstyle As String, sortType As Boolean, fname As String) As Boolean
        'findBoards
        Err.Clear()
        ' Runs a whole job: it clears the board count, finds frames with the chosen mode, sorts
        ' them column-wise when sortType is False or row-wise when it is True, and handles each
        ' board in that order. job selects DWG output through Wblock, or a plot through plotWindow
        ' for PDF, DWF, JPG, PNG or REAL; REAL plots with no file name. It returns False only when
        ' no frame was found, so an unrecognised job still returns True after doing nothing.
        On Error Resume Next
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Boards = 0
        Call FindBoards(FindBoardsMode)
        If sortType = False Then
            SortBoardsByW()
        Else
            SortBoardsByZ()
        End If
        '======================================================
        '   以上 为了保证正确的顺序 BoardXY(i)  ，处理时又太，i值很大程度上影响图号。
        '======================================================

        If Boards = 0 Then
            ed.WriteMessage(vbCrLf & "本图中未发现图框！")
            DoJob = False
            Exit Function
        Else
            Dim ii As Integer
            Dim tmpExts As Extents2d
            For ii = 0 To Boards - 1
                ' plotWindow takes a 2D window, so the Z values are dropped here.
                tmpExts = New Extents2d(BoardXY(ii).MinPoint.X, BoardXY(ii).MinPoint.Y, BoardXY(ii).MaxPoint.X, BoardXY(ii).MaxPoint.Y)
                Select Case (job)
                    Case "DWG"
                        ' Each file name is savePath, then fname, an underscore and the board
                        ' number counted from 1. With savePath out\ and fname plan, the third
                        ' board becomes out\plan_3.dwg. savePath must therefore end with a
                        ' separator.
                        Wblock(BoardXY(ii), savePath & fname & "_" & CStr(ii + 1) & ".dwg")
                    Case "PDF"
                        ' Every plot job marks each board in red (colour 1) before plotting it.
                        AddLightweightPolyline(BoardXY(ii), 1)
                        plotWindow(tmpExts, savePath & fname & "_" & CStr(ii + 1) & ".PDF", plottor, plotsize, plotstyle)
                    Case "DWF"
                        AddLightweightPolyline(BoardXY(ii), 1)
                        plotWindow(tmpExts, savePath & fname & "_" & CStr(ii + 1) & ".DWF", plottor, plotsize, plotstyle)
                    Case "JPG"
                        AddLightweightPolyline(BoardXY(ii), 1)
                        plotWindow(tmpExts, savePath & fname & "_" & CStr(ii + 1) & ".JPG", plottor, plotsize, plotstyle)
                    Case "PNG"
                        AddLightweightPolyline(BoardXY(ii), 1)
                        plotWindow(tmpExts, savePath & fname & "_" & CStr(ii + 1) & ".PNG", plottor, plotsize, plotstyle)
                    Case "REAL"
                        AddLightweightPolyline(BoardXY(ii), 1)
                        plotWindow(tmpExts, Nothing, plottor, plotsize, plotstyle)
                End Select
            Next
            Return True
        End If
    End Function

    '------------------------------------------------------
    '//识别框算法记录函数
    Public Sub RecBoard(aBox As Extents3d)
        ' Adds aBox to BoardXY unless it is the all-zero box or lies inside a recorded board. If
        ' aBox encloses a smaller recorded board, aBox is first recomputed by a window selection
        ' of what lies above that board within aBox's width. The enclosed board stays recorded.
        ' Each box added is also drawn as a temporary square with diagonals.
        Err.Clear()
        On Error Resume Next
        Dim i As Integer
        Dim pnt1 As Point3d
        If aBox.MinPoint.X = 0 And aBox.MinPoint.Y = 0 And aBox.MaxPoint.X = 0 And aBox.MaxPoint.Y = 0 Then Exit Sub
        If Boards = 0 Then '当还没有识别到框时
            Boards = 1
            BoardXY(0) = aBox
            DrawTmpSquar(aBox)
        Else        '//如果已经识别到框
            If IsNotIn(aBox) Then       '//并且当前窗口没有被包含在已经识别到的框中
                For i = 1 To Boards     '//尝试左右合并
                    If AbhB(aBox, BoardXY(i - 1)) Then
                        ' The new window runs from aBox's left edge at the enclosed board's top up
                        ' to aBox's maximum corner. Example: aBox (0,0)-(420,600) around board
                        ' (0,0)-(420,297) gives the window (0,297)-(420,600). aBox is a ByVal
                        ' copy, so the ByRef result from Window changes only this local box.
                        pnt1 = New Point3d(aBox.MinPoint.X, BoardXY(i - 1).MaxPoint.Y, 0)
                        Window(pnt1, aBox.MaxPoint, aBox)

                    End If
                Next
                '//最后 如果没有被 AbhB 合并 ， 则并入boards
                If IsNotIn(aBox) Then
                    BoardXY(Boards) = aBox
                    Boards = Boards + 1
                    DrawTmpSquar(aBox)
                End If
            End If
        End If
    End Sub

    '//识别块算法记录函数
    Public Sub RecBoard1(aBox As Extents3d)
        ' Works like RecBoard, except that a box enclosing a smaller recorded board overwrites the
        ' first such board in place instead of being recomputed. Nested frames therefore collapse
        ' to the outer one. Example: with (0,0)-(420,297) recorded, the box (-10,-10)-(430,307) is
        ' not inside it, AbhB is True, and slot 0 is overwritten.
        Err.Clear()
        On Error Resume Next
        Dim i As Integer
        If aBox.MinPoint.X = 0 And aBox.MinPoint.Y = 0 And aBox.MaxPoint.X = 0 And aBox.MaxPoint.Y = 0 Then Exit Sub
        If Boards = 0 Then '当还没有识别到框时
            Boards = 1
            BoardXY(0) = aBox
            DrawTmpSquar(aBox)
        Else        '//如果已经识别到框
            If IsNotIn(aBox) Then       '//并且当前窗口没有被包含在已经识别到的框中
                For i = 0 To Boards - 1
                    If AbhB(aBox, BoardXY(i)) Then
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

    '---------------------------------------------------
    '//判断指定窗口是否已经被识别到图框中的函数
    Public Function IsNotIn(aBox As Extents3d) As Boolean
        ' Returns False when aBox's X and Y ranges lie within any recorded board, edges included,
        ' so a box equal to a recorded one is also rejected. Z is ignored. With Boards = 0 it
        ' returns True.
        Err.Clear()
        On Error Resume Next
        Dim i As Integer
        For i = 0 To Boards - 1
            If aBox.MinPoint.X >= BoardXY(i).MinPoint.X And aBox.MinPoint.Y >= BoardXY(i).MinPoint.Y And aBox.MaxPoint.X <= BoardXY(i).MaxPoint.X And aBox.MaxPoint.Y <= BoardXY(i).MaxPoint.Y Then
                Return False
            End If
        Next
        Return True
    End Function


    '//判断两窗口是否相邻的函数AbhB
    Public Function AbhB(aBox As Extents3d, bBox As Extents3d) As Boolean
        ' Returns True when aBox encloses bBox in X and Y, edges included, and has a strictly
        ' larger area. Identical boxes give False because their areas are equal. Example:
        ' (0,0)-(420,297) against (10,10)-(410,287) gives True; with the two swapped it gives
        ' False.
        Err.Clear()
        On Error Resume Next
        If aBox.MinPoint.X <= bBox.MinPoint.X And aBox.MinPoint.Y <= bBox.MinPoint.Y And aBox.MaxPoint.X >= bBox.MaxPoint.X And aBox.MaxPoint.Y >= bBox.MaxPoint.Y _
            And (aBox.MaxPoint.Y - aBox.MinPoint.Y) * (aBox.MaxPoint.X - aBox.MinPoint.X) > ((bBox.MaxPoint.Y - bBox.MinPoint.Y) * (bBox.MaxPoint.X - bBox.MinPoint.X)) Then
            Return True
        End If
        Return False
    End Function

    Public Function AdyB(aBox As Extents3d, bBox As Extents3d) As Boolean
        ' Returns True only when both boxes have exactly the same X and Y bounds. Z is not
        ' compared.
        Err.Clear()
        On Error Resume Next
        If aBox.MinPoint.X = bBox.MinPoint.X And aBox.MinPoint.Y = bBox.MinPoint.Y And aBox.MaxPoint.X = bBox.MaxPoint.X And aBox.MaxPoint.Y = bBox.MaxPoint.Y Then
            Return True
        End If
        Return False
    End Function

    '//判断两个窗口正交的函数AjcB

    Public Function AjcB(aBox As Extents3d, bBox As Extents3d) As Boolean
        ' Returns True when aBox differs from bBox in at least one X or Y bound and at least one
        ' corner of aBox lies strictly inside bBox. Example: (5,5)-(20,20) against (0,0)-(10,10)
        ' gives True through the corner (5,5). (20,20)-(30,30) gives False because none of its
        ' corners is inside.
        Err.Clear()
        On Error Resume Next
        Dim haSbig As Boolean
        Dim haSsmall As Boolean
        Dim test As Boolean = aBox.MinPoint.X < bBox.MinPoint.X Or aBox.MinPoint.Y < bBox.MinPoint.Y Or aBox.MaxPoint.X > bBox.MaxPoint.X Or aBox.MaxPoint.Y > bBox.MaxPoint.Y
        If test Then
            haSbig = True
        ElseIf aBox.MinPoint.X > bBox.MinPoint.X Or aBox.MinPoint.Y > bBox.MinPoint.Y Or aBox.MaxPoint.X < bBox.MaxPoint.X Or aBox.MaxPoint.Y < bBox.MaxPoint.Y Then
            haSbig = True
        End If
        If aBox.MinPoint.X > bBox.MinPoint.X And aBox.MinPoint.Y > bBox.MinPoint.Y And aBox.MinPoint.X < bBox.MaxPoint.X And aBox.MinPoint.Y < bBox.MaxPoint.Y Then
            haSsmall = True
        ElseIf aBox.MinPoint.X > bBox.MinPoint.X And aBox.MaxPoint.Y > bBox.MinPoint.Y And aBox.MinPoint.X < bBox.MaxPoint.X And aBox.MaxPoint.Y < bBox.MaxPoint.Y Then
            haSsmall = True
        ElseIf aBox.MaxPoint.X > bBox.MinPoint.X And aBox.MaxPoint.Y > bBox.MinPoint.Y And aBox.MaxPoint.X < bBox.MaxPoint.X And aBox.MaxPoint.Y < bBox.MaxPoint.Y Then
            haSsmall = True
        ElseIf aBox.MaxPoint.X > bBox.MinPoint.X And aBox.MinPoint.Y > bBox.MinPoint.Y And aBox.MaxPoint.X < bBox.MaxPoint.X And aBox.MinPoint.Y < bBox.MaxPoint.Y Then
            haSsmall = True
        End If
        If haSbig And haSsmall Then
            Return True
        End If
        Return False
    End Function

    '//判断指定窗口是窗口A是否与窗口B相离
    '//当两个窗口的中心点在X向的距离不小于它们宽度的平均值，或在Y向的距离不小于高度的平均值时认定相离
    Public Function AflB(aBox As Extents3d, bBox As Extents3d) As Boolean
        Err.Clear()
        On Error Resume Next
        Dim ax, ay, bx, by As Double
        ax = aBox.MaxPoint.X - aBox.MinPoint.X
        ay = aBox.MaxPoint.Y - aBox.MinPoint.Y
        bx = bBox.MaxPoint.X - bBox.MinPoint.X
        by = bBox.MaxPoint.Y - bBox.MinPoint.Y
        ' The test uses >=, so boxes that only touch count as apart. Two boxes 420 wide whose
        ' centres are exactly 420 apart in X give True.
        Dim tmpPoint1 As Point2d = New Point2d((aBox.MinPoint.X + aBox.MaxPoint.X) / 2, (aBox.MaxPoint.Y + aBox.MinPoint.Y) / 2)
        Dim tmpPoint2 As Point2d = New Point2d((bBox.MinPoint.X + bBox.MaxPoint.X) / 2, (bBox.MaxPoint.Y + bBox.MinPoint.Y) / 2)
        ' Either condition is enough. Example: two 420 x 297 boxes whose centres are 500 apart along
        ' X are apart, because 500 >= (420 + 420) / 2.
        If Math.Abs(tmpPoint1.X - tmpPoint2.X) >= (ax + bx) / 2 Or Math.Abs(tmpPoint1.Y - tmpPoint2.Y) >= (ay + by) / 2 Then Return True
        Return False
    End Function

    '//新建函数，根据提供的对象集合identity检查的最大包围盒，然后调用合适的函数查找图框
    '适用于AutoCAD2008以后的版本

    Public Sub FindBoardsFromSS(idarray() As ObjectId, ByRef outBox() As Extents3d)
        ' Groups the bounds of the given entities into frame boxes and returns them in outBox,
        ' without touching BoardXY. The first entity seeds group 0. A later entity that encloses
        ' groups takes over the first one and flags the others as unused. An entity that is apart
        ' from every group starts a new group. An entity that overlaps a group without enclosing
        ' it is dropped. idarray must hold at least one id.
        Dim maxBox As Integer = 50
        ' The index of the last group; the seed below makes it 0.
        Dim boardNumber As Integer = -1
        ' yBoxFlag starts with 51 slots, indices 0 to maxBox, and grows by 50 whenever a new group
        ' index passes maxBox.
        Dim yBoxFlag(maxBox) As boxFlag

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tm As DatabaseServices.TransactionManager = db.TransactionManager
        Dim i As Integer
        Dim j As Integer
        Dim k As Long
        Dim myT As Transaction
        Dim outExt As Extents3d
        Dim ent As Entity
        myT = tm.StartTransaction
        Try
            ent = tm.GetObject(idarray(0), OpenMode.ForRead, True)
            ' Bounds is nullable, so GetValueOrDefault gives a default box for an entity without
            ' bounds.
            outExt = ent.Bounds.GetValueOrDefault()
            yBoxFlag(0).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
            boardNumber = boardNumber + 1
        Finally
            myT.Dispose()
        End Try

        Dim entnumber As Long = idarray.GetLength(0)
        For k = 1 To entnumber - 1
            myT = tm.StartTransaction
            Try
                ent = tm.GetObject(idarray(k), OpenMode.ForRead, True)
                outExt = ent.Bounds.GetValueOrDefault()
                ' Because it is declared inside the loop, AflastB is a fresh all-False array for
                ' each entity, sized to the current maxBox.
                Dim AflastB(maxBox) As Boolean
                Dim tookOverGroup As Boolean = False
                ' Example: group 0 is (0,0)-(420,297). The box (300,0)-(420,50) is smaller, and
                ' its centre is 150 and 123.5 away from the group's centre, below the averages 270
                ' and 173.5, so it is dropped. The box (500,0)-(920,297) has a centre 500 away in
                ' X, which is at least 420, so it starts group 1.
                For i = 0 To boardNumber
                    If AbhB(outExt, yBoxFlag(i).acExts) Then
                        If tookOverGroup = False Then
                            yBoxFlag(i).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
                            tookOverGroup = True
                        Else
                            yBoxFlag(i).flagNoUse = True
                        End If
                    ElseIf AflB(outExt, yBoxFlag(i).acExts) Then
                        AflastB(i) = True
                    End If
                Next
                ' The AND over all groups is True only when the entity is apart from every group.
                ' Taking over a group leaves that group's flag False, so the same entity cannot
                ' also start a new group.
                Dim AflastBt As Boolean = True
                For i = 0 To boardNumber
                    AflastBt = AflastBt And AflastB(i)
                Next
                If AflastBt Then
                    boardNumber = boardNumber + 1
                    If boardNumber > maxBox Then
                        maxBox = maxBox + 50
                        ReDim Preserve yBoxFlag(maxBox)
                    End If
                    yBoxFlag(boardNumber).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
                End If
            Finally
                myT.Dispose()
            End Try
        Next

        Dim jud As Integer = 0
        ' ReDim takes an upper bound: boardNumber less the groups flagged unused gives one slot for
        ' each group left.
        For k = 0 To boardNumber
            If yBoxFlag(k).flagNoUse Then
                jud = jud - 1
            End If
        Next
        jud = jud + boardNumber
        ReDim outBox(jud)
        j = 0
        For k = 0 To boardNumber
            If yBoxFlag(k).flagNoUse = False Then
                outBox(j).Set(yBoxFlag(k).acExts.MinPoint, yBoxFlag(k).acExts.MaxPoint)
                j = j + 1
            End If
        Next

    End Sub


    '//新建函数，根据提供的对象集合identity检查的最大包围盒，然后调用合适的函数查找图框
    '//适用于AutoCAD2007以前的版本

    Public Sub FindBoardsFromSS(oIdCollection As ObjectIdCollection)
        ' Uses the same grouping as the array overload, but reads the ids from an
        ' ObjectIdCollection and writes the surviving groups straight into BoardXY, with Boards
        ' set to their count. The collection must hold at least one id.
        Dim maxBox As Integer = 50
        Dim boardNumber As Integer = -1
        Dim yBoxFlag(maxBox) As boxFlag

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tm As DatabaseServices.TransactionManager = db.TransactionManager
        Dim i, j As Integer
        Dim k As Long
        Dim myT As Transaction
        Dim outExt As Extents3d
        Dim ent As Entity
        myT = tm.StartTransaction
        Try
            ent = tm.GetObject(oIdCollection(0), OpenMode.ForRead, True)
            outExt = ent.Bounds.GetValueOrDefault()
            yBoxFlag(0).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
            boardNumber = boardNumber + 1
        Finally
            myT.Dispose()
        End Try

        Dim entnumber As Long = oIdCollection.Count

        For k = 1 To entnumber - 1
            myT = tm.StartTransaction
            Try
                ent = tm.GetObject(oIdCollection(k), OpenMode.ForRead, True)
                outExt = ent.Bounds.GetValueOrDefault()
                Dim AflastB(maxBox) As Boolean
                Dim tookOverGroup As Boolean = False
                For i = 0 To boardNumber
                    If AbhB(outExt, yBoxFlag(i).acExts) Then
                        If tookOverGroup = False Then
                            yBoxFlag(i).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
                            tookOverGroup = True
                        Else
                            yBoxFlag(i).flagNoUse = True
                        End If
                    ElseIf AflB(outExt, yBoxFlag(i).acExts) Then
                        AflastB(i) = True
                    End If
                Next
                Dim AflastBt As Boolean = True
                For i = 0 To boardNumber
                    AflastBt = AflastBt And AflastB(i)
                Next
                If AflastBt Then
                    boardNumber = boardNumber + 1
                    If boardNumber > maxBox Then
                        maxBox = maxBox + 50
                        ReDim Preserve yBoxFlag(maxBox)
                    End If
                    yBoxFlag(boardNumber).acExts.Set(outExt.MinPoint, outExt.MaxPoint)
                End If
            Finally
                myT.Dispose()
            End Try
        Next

        Dim jud As Integer = 0
        For k = 0 To boardNumber
            If yBoxFlag(k).flagNoUse Then
                jud = jud - 1
            End If
        Next
        ' Boards is the number of groups kept. Example: three groups (boardNumber = 2) with one
        ' flagged give -1 + 2 + 1 = 2.
        Boards = jud + boardNumber + 1
        j = 0
        For k = 0 To boardNumber
            If yBoxFlag(k).flagNoUse = False Then
                ' BoardXY keeps at most 255 boards, the limit of FindBoards1 and FindBoards2.
                If j > 254 Then Boards = j : Exit Sub
                BoardXY(j).Set(yBoxFlag(k).acExts.MinPoint, yBoxFlag(k).acExts.MaxPoint)
                j += 1
            End If
        Next

    End Sub



    '//定义图框边框查找函数
    Public Sub findBoardsXXX()
        ' Reads the current viewport's size and centre, then passes an empty ObjectIdCollection to
        ' FrenceWindow. When FrenceWindow returns True, the ids it collected are grouped into
        ' BoardXY by FindBoardsFromSS.
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = acDoc.Database
        Dim myT As Transaction
        myT = db.TransactionManager.StartTransaction
        Dim maxpnt2d As Point2d
        Dim minpnt2d As Point2d
        '获得当前视口
        Using myT
            Dim viewTableRecord As ViewportTableRecord = myT.GetObject(acDoc.Editor.CurrentViewportObjectId, OpenMode.ForWrite)
            Dim height As Double = viewTableRecord.Height
            Dim width As Double = viewTableRecord.Width
            Dim cntpnt2d As Point2d = viewTableRecord.CenterPoint
            ' Each corner is the centre plus or minus half the width and height. A centre of
            ' (100,50) with width 200 and height 100 gives (0,0) and (200,100).
            minpnt2d = New Point2d(cntpnt2d.X - (width / 2), cntpnt2d.Y - (height / 2))
            maxpnt2d = New Point2d(cntpnt2d.X + (width / 2), cntpnt2d.Y + (height / 2))
            myT.Commit()
        End Using
        Dim VallatroPlotSet As New ObjectIdCollection

        Dim bSucc As Boolean
        bSucc = FrenceWindow(VallatroPlotSet)
        If bSucc Then FindBoardsFromSS(VallatroPlotSet)
    End Sub

    '//用于选择实体的函数
    Public Function SelectAnEntity(ByVal strPrompt As String) As ObjectId
        ' Prompts for one entity and returns its id. It returns ObjectId.Null when the prompt ends
        ' in Error, None or Cancel. Any other status repeats the prompt with the shorter message
        ' set inside the loop.
        Err.Clear()
        On Error Resume Next

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim enRes As PromptEntityResult
        Dim enOpt As New PromptEntityOptions(strPrompt)

        Do
            enRes = ed.GetEntity(enOpt)
            ' Change the message in case the user selects
            ' an invalid object
            enOpt.Message = vbLf + "请点取>"
        Loop Until enRes.Status = PromptStatus.Error Or _
            enRes.Status = PromptStatus.None Or _
            enRes.Status = PromptStatus.Cancel Or _
            enRes.Status = PromptStatus.OK
        ' If an entity was selected, return it

        If enRes.Status = PromptStatus.OK Then
            ed.WriteMessage(vbCrLf)
            Return enRes.ObjectId
        End If

        ' We got here because a valid entity was not
        ' selected, so return Null
        Return ObjectId.Null
    End Function

    '//从注册表读取字符串数据的函数
    Public Function readRegStr(ByVal item As String) As String
        ' Reads the named value under HKEY_LOCAL_MACHINE\SOFTWARE\VALLATRO_SP as a string. Any
        ' failure ends in the Catch and returns an empty string, including a missing key, where
        ' OpenSubKey gives Nothing.
        Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Try
            Using ouKey As Microsoft.Win32.RegistryKey = myReg.OpenSubKey("SOFTWARE")
                Using inKey As Microsoft.Win32.RegistryKey = ouKey.OpenSubKey("VALLATRO_SP")
                    Return CStr(inKey.GetValue(item))
                End Using
            End Using
        Catch
            Return ""
        Finally

        End Try
    End Function

    '//向注册表写字符串数据的函数
    Public Sub writeRegStr(ByVal item As String, ByVal strValue As String)
        ' Writes strValue under HKEY_LOCAL_MACHINE\SOFTWARE\VALLATRO_SP, creating the subkey when
        ' it is missing. Passing True to OpenSubKey requests write access. Any failure, such as
        ' lacking that access, shows a message box instead of raising an error.
        Try
            Dim ouKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            Dim inKey As Microsoft.Win32.RegistryKey = ouKey.CreateSubKey("VALLATRO_SP")
            inKey.SetValue(item, strValue)
        Catch
            MsgBox("写注册表错误")
        End Try
    End Sub

    '//用于从注册表中读取缺省块名的函数
    Public Function ReadBlockNames() As Boolean
        ' Fills BlockNames from the BlockNames registry value for use by FindBoards2. It returns
        ' False when nothing is stored, and True otherwise, even if every piece was empty.
        Err.Clear()
        On Error Resume Next
        Dim tmpStr As String = readRegStr("BlockNames")
        If tmpStr = "" Then Return False
        ' Names are stored separated by "|". Empty pieces are skipped, and names are appended to
        ' BlockNames without clearing it first.
        Dim tmpStr1() As String = Split(tmpStr, "|")
        Dim tmp As String
        ' Example: a stored value of A||B splits into A, an empty piece and B, and only A and B
        ' are added.
        For i = 0 To (UBound(tmpStr1))
            tmp = tmpStr1(i)
            If tmp <> "" Then BlockNames.Add(tmp)
        Next
        Return True
    End Function

    '//对已经选择到的图块按文字从左到右排序
    Public Sub SortBoardsByW()
        ' Orders the boards column by column from left to right, and from top to bottom within
        ' each column. This order fixes the numbers that DoJob puts in the output names. The steps
        ' are: order by left edge, cut the list into columns, then order each column by top edge,
        ' highest first.
        Err.Clear()
        On Error Resume Next
        If (Boards <= 1) Then Return
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To Boards - 1
            For j = i + 1 To Boards - 1
                If BoardXY(i).MinPoint.X > BoardXY(j).MinPoint.X Then
                    Dim tmp As Extents3d = BoardXY(i)
                    BoardXY(i) = BoardXY(j)
                    BoardXY(j) = tmp
                End If
            Next
        Next
        ' rows(k) holds the start index of column k. The 257 slots cover up to 256 boards plus the
        ' end marker.
        Dim rows(0 To 256) As Integer
        k = 0
        For i = 0 To Boards - 1
            Dim dist As Double = BoardXY(i).MaxPoint.X - BoardXY(i).MinPoint.X
            ' A board opens a new column when its left edge lies right of the column's first
            ' board's right edge minus a tenth of the new board's width. Example: after
            ' (0,300)-(420,597), the board (0,0)-(420,297) fails 0 > 378 and stays in the same
            ' column. The board (500,0)-(920,297) passes 500 > 378 and opens a column at index 2.
            If BoardXY(i).MinPoint.X > BoardXY(rows(k)).MaxPoint.X - dist / 10 Then
                k = k + 1
                rows(k) = i
            End If
        Next
        k = k + 1
        ' Boards closes the last column, so column i spans rows(i) to rows(i+1) - 1.
        rows(k) = Boards
        For i = 0 To k - 1
            For j = rows(i) To rows(i + 1) - 1
                For l As Integer = j + 1 To rows(i + 1) - 1
                    ' Within a column, the board with the higher MaxPoint.Y comes first. The
                    ' example above ends in the order (0,300)-(420,597), (0,0)-(420,297),
                    ' (500,0)-(920,297).
                    If BoardXY(j).MaxPoint.Y < BoardXY(l).MaxPoint.Y Then
                        Dim tmp As Extents3d = BoardXY(j)
                        BoardXY(j) = BoardXY(l)
                        BoardXY(l) = tmp
                    End If

                Next
            Next
        Next

    End Sub

    '//对已经选择到的图块按文字从上到下排序
    Public Sub SortBoardsByZ()
        ' Orders the boards row by row from top to bottom, and from left to right within each row.
        ' The steps are: order by top edge, highest first, cut the list into rows, then order each
        ' row by right edge, ascending.
        Err.Clear()
        On Error Resume Next
        If (Boards <= 1) Then Return
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To Boards - 1
            For j = i + 1 To Boards - 1
                If BoardXY(i).MaxPoint.Y < BoardXY(j).MaxPoint.Y Then
                    Dim tmp As Extents3d = BoardXY(i)
                    BoardXY(i) = BoardXY(j)
                    BoardXY(j) = tmp
                End If
            Next
        Next
        ' rows(k) holds the start index of row k, and rows(k+1) is the end marker after the loop.
        Dim rows(0 To 256) As Integer
        k = 0
        For i = 0 To Boards - 1
            Dim dist As Double = BoardXY(i).MaxPoint.Y - BoardXY(i).MinPoint.Y
            ' A board opens a new row when its top lies below the row's first board's bottom plus
            ' a tenth of the new board's height. Example: sorted order B (500,310)-(920,607), A
            ' (0,300)-(420,597), C (0,0)-(420,297). A's 597 is not below 310 + 29.7, so A joins
            ' B's row. C's 297 is below 310 + 29.7 = 339.7, so C starts row 2. Sorting by
            ' MaxPoint.X then gives A, B, C.
            If BoardXY(i).MaxPoint.Y < BoardXY(rows(k)).MinPoint.Y + dist / 10 Then
                k = k + 1
                rows(k) = i
            End If
        Next
        k = k + 1
        rows(k) = Boards
        For i = 0 To k - 1
            For j = rows(i) To rows(i + 1) - 1
                For l As Integer = j + 1 To rows(i + 1) - 1
                    If BoardXY(j).MaxPoint.X > BoardXY(l).MaxPoint.X Then
                        Dim tmp As Extents3d = BoardXY(j)
                        BoardXY(j) = BoardXY(l)
                        BoardXY(l) = tmp
                    End If

                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Holds one candidate group for FindBoardsFromSS: its current box, and a flag. The flag is set
    ''' when an entity encloses this group but took over an earlier group instead, and it keeps the
    ''' group out of the output.
    ''' </summary>
    Public Structure boxFlag
        Public acExts As Extents3d
        Public flagNoUse As Boolean
    End Structure

End Module
End Namespace
