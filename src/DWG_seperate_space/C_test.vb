' Commands that find drawing frames in the active drawing, outline each one with a polyline and
' plot each frame's window to a numbered PDF file. There are also commands that open chosen
' drawings one at a time and zoom them, and that list layouts in tab order. The frame commands
' share the Boards count and the BoardXY extents array with vallatro_seperate. Each frame command
' sets Boards to zero and calls FindBoards0 before it reads BoardXY(n) for n from 0 to Boards - 1.
' plotWindow2 drives the plot engine directly for one window and reports whether it plotted.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.PlottingServices
Imports System.Threading

Namespace DWG_seperate_space
Public Class C_test

    ''' <summary>
    ''' Calls AskDwgNameWithSubPath on its own and ignores the name it returns, which DoJob2 uses to
    ''' build file names.
    ''' </summary>
    <CommandMethod("NNN")>
    Sub DwgNameWithSubPath()

        Call vallatro_seperate.AskDwgNameWithSubPath()

    End Sub

    <CommandMethod("FG")>
    Sub doDwgSeperate()
        ' The reset means the loop sees only the count left by FindBoards0 in this run, not one
        ' from an earlier command.
        Boards = 0
        Call vallatro_seperate.FindBoards0()
        For n = 0 To Boards - 1
            Call vallatro_seperate.AddLightweightPolyline(BoardXY(n), 1)
        Next
    End Sub

    ''' <summary>
    ''' Session context lets the command open and close documents, so each opened drawing must be
    ''' locked explicitly before it is changed.
    ''' </summary>
    <CommandMethod("BFF", CommandFlags.Session)> _
    Public Sub BatchFiles()
        ' Multiselect keeps its default of False, so FileNames holds one path and the loop runs
        ' once.
        Dim openFileDialog As New System.Windows.Forms.OpenFileDialog()
        If openFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            For Each fileName As String In openFileDialog.FileNames
                Dim dm As DocumentCollection = Application.DocumentManager
                ' The second argument False opens the drawing writable, and it becomes the active
                ' document that ZoomAll acts on.
                Dim doc As Document = dm.Open(fileName, False)
                Using doclock As DocumentLock = doc.LockDocument()
                    ' A string sent to the command line would run only after this command, once the
                    ' drawing is closed, so the opened (active) drawing is zoomed here.
                    Application.AcadApplication.ZoomAll()

                End Using
                ' The message box blocks until it is dismissed, so the zoomed drawing stays
                ' visible until then; CloseAndDiscard then drops any change, including the zoom.
                MsgBox("OK")
                doc.CloseAndDiscard()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns True whenever no exception is raised; False when the plot state was not NotPlotting
    ''' and nothing was plotted.
    ''' </summary>
    Shared Function plotWindow2(ByVal E2d As Extents2d, ByVal outFname As String) As Boolean

        ' The result starts as False, so the early Exit Function below returns False.
        plotWindow2 = False
        Dim DocMain As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = DocMain.Database
        ' The transaction is never committed because the layout is only read.
        Dim Tr As Transaction = db.TransactionManager.StartTransaction
        Using (Tr)
            Dim Lm As LayoutManager = LayoutManager.Current
            Dim Lo As Layout = Tr.GetObject(Lm.GetLayoutId(Lm.CurrentLayout), OpenMode.ForRead)

            Dim pi As New PlotInfo
            pi.Layout = Lo.ObjectId

            Dim piv As New PlotInfoValidator
            ' Starting from a copy of the layout's own settings keeps every value not overridden
            ' below.
            Dim ps As New PlotSettings(Lo.ModelType)
            ps.CopyFrom(Lo)

            Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
            psv.SetPlotType(ps, Autodesk.AutoCAD.DatabaseServices.
                          PlotType.Window)
            psv.SetPlotWindowArea(ps, E2d)         '沿用上面设置的图块范围
            psv.SetUseStandardScale(ps, True)      'UsStandardScale和StdScale属性为布局打印的指定设置1:1
            psv.SetStdScaleType(ps, StdScaleType.StdScale1To1)
            psv.SetPlotCentered(ps, True)  '设置“居中打印”   
            psv.SetPlotConfigurationName(ps, "DWG To PDF.pc3", "ANSI_A_(8.50_x_11.00_Inches)")
            pi.OverrideSettings = ps
            ' Media matching lets validation substitute matching media when the named paper size
            ' fits.
            piv.MediaMatchingPolicy = MatchingPolicy.MatchEnabled
            piv.Validate(pi)

            ' Foreground plotting makes the engine calls below finish before the function returns;
            ' the loop polls every 10 ms while an earlier background job is still running.
            Application.SetSystemVariable("BACKGROUNDPLOT", 0)
            While PlotFactory.ProcessPlotState = ProcessPlotState.BackgroundPlotInProgress
                Thread.Sleep(10)
            End While
            ' Plotting starts only when no plot is active; otherwise the function exits with
            ' False.
            If PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting Then
                Dim pe As PlotEngine = PlotFactory.CreatePublishEngine()

                Using (pe)
                    ' Not a preview, one sheet, with the cancel-sheet button shown.
                    Using ppd As New PlotProgressDialog(False, 1, True)
                        ppd.PlotMsgString(PlotMessageIndex.DialogTitle) = "打印进度"
                        ppd.PlotMsgString(PlotMessageIndex.CancelJobButtonMessage) = "取消打印"
                        ppd.PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage) = "取消打印"
                        ppd.PlotMsgString(PlotMessageIndex.SheetSetProgressCaption) = "打印进度"
                        ppd.LowerPlotProgressRange = 0
                        ppd.UpperPlotProgressRange = 100
                        ppd.PlotProgressPos = 0
                        '显示并开始打印
                        ppd.OnBeginPlot()
                        ppd.IsVisible = True
                        ' Plot, document, page and graphics are opened in that order and closed in
                        ' reverse, each bracketed by the matching dialog event.
                        pe.BeginPlot(ppd, Nothing)

                        ' One copy is written to outFname rather than sent to the device.
                        pe.BeginDocument(pi, DocMain.Name, Nothing, 1, True, outFname)
                        ppd.PlotMsgString(PlotMessageIndex.SheetName) =
                           "正在打印 " + DocMain.Name + " - " + Lo.LayoutName
                        ppd.OnBeginSheet()
                        ppd.LowerSheetProgressRange = 0
                        ppd.UpperSheetProgressRange = 100
                        ppd.SheetProgressPos = 0
                        Dim ppi As New PlotPageInfo
                        pe.BeginPage(ppi, pi, True, Nothing)
                        pe.BeginGenerateGraphics(Nothing)
                        pe.EndGenerateGraphics(Nothing)
                        pe.EndPage(Nothing)
                        ppd.SheetProgressPos = 100
                        ppd.OnEndSheet()
                        pe.EndDocument(Nothing)
                        ppd.PlotProgressPos = 100
                        ppd.OnEndPlot()
                        pe.EndPlot(Nothing)
                    End Using
                End Using
            Else
                Exit Function
            End If
        End Using

        plotWindow2 = True

    End Function

    <CommandMethod("BBB")>
    Public Sub DoJob2()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim dwgName As String
        Dim outFname As String
        Dim n As Integer
        Dim E2D As Extents2d

        ' Only if Boards stays at zero after the search is the message shown and the command
        ' ended.
        Boards = 0
        Call vallatro_seperate.FindBoards0()
        dwgName = vallatro_seperate.AskDwgNameWithSubPath()
        MsgBox(Boards)
        If Boards = 0 Then
            Call ed.WriteMessage(vbCrLf + "本图中未发现图框！")
            Return
        End If

        For n = 0 To Boards - 1
            Call vallatro_seperate.AddLightweightPolyline(BoardXY(n), 1)
            ' The plot window is the 2D min and max corners of frame n's extents.
            E2D = New Extents2d(BoardXY(n).MinPoint.X, BoardXY(n).MinPoint.Y, BoardXY(n).MaxPoint.X, BoardXY(n).MaxPoint.Y)

            ' For dwgName "A" and n = 0 the file is E:\1\A_1.PDF; numbering starts at 1.
            outFname = "E:\1\" + dwgName + "_" + CStr(n + 1) + ".PDF"
            plotWindow(E2D, outFname, "DWG To PDF.pc3", "ANSI_A_(8.50_x_11.00_Inches)", "未用")

        Next


    End Sub

    <CommandMethod("LayoutList")>
    Public Sub LayoutTabList()
        Dim Acaddoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = Acaddoc.Database
        Dim ed As Editor = Acaddoc.Editor
        ' Keying by TabOrder prints names in tab order whatever the dictionary order is; Add
        ' throws if two layouts share a tab order.
        Dim layoutNames As New SortedDictionary(Of Integer, String)

        Using Acaddoc.LockDocument
            Using trans As Transaction = db.TransactionManager.StartTransaction()
                Dim layoutDict As DBDictionary = TryCast(db.LayoutDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)
                For Each layoutDictEntry As DBDictionaryEntry In layoutDict
                    Dim acLayout As Layout = TryCast(layoutDictEntry.Value.GetObject(OpenMode.ForRead), Layout)
                    layoutNames.Add(acLayout.TabOrder, acLayout.LayoutName)
                    ' Each layout is made current in turn, so the last one iterated stays current
                    ' afterwards.
                    LayoutManager.Current.CurrentLayout = acLayout.LayoutName

                    MsgBox(acLayout.LayoutName)
                Next
                trans.Commit()
            End Using
            ' The names are written after the transaction ends, from the sorted copy.
            For Each layoutName As String In layoutNames.Values
                ed.WriteMessage(layoutName & vbCrLf)
            Next
        End Using

    End Sub


End Class
End Namespace
