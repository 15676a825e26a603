Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports acapp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports ads = Autodesk.AutoCAD.ApplicationServices
Imports adb = Autodesk.AutoCAD.DatabaseServices
Imports aed = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Colors

Namespace DWG_seperate2014
Public Class C_test
    <CommandMethod("NNN")> Public Sub DwgNameWithSubPath()
        AskDwgNameWithSubPath()
    End Sub

    <CommandMethod("FG")> Public Sub doDwgSeperate()
        Boards = 0
        FindBoards0()
        ' Only entries 0 to Boards - 1 of BoardXY are read, and the loop runs zero times when no
        ' frame was found.
        For i = 0 To Boards - 1
            AddLightweightPolyline(BoardXY(i), 1)
        Next
    End Sub

    ''' <summary>
    ''' The Session flag runs this command in the application context rather than inside one
    ''' drawing, which is what lets it open and close other documents in turn.
    ''' </summary>
    <CommandMethod("BFF", CommandFlags.Session)>
    Public Sub BatchFiles()


        Dim dlg As New System.Windows.Forms.OpenFileDialog()
        dlg.Multiselect = True
        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            For Each fn As String In dlg.FileNames
                Dim dm As DocumentCollection = acapp.DocumentManager
                Dim acDoc As Document = dm.Open(fn, False)
                Using acLckDocument As DocumentLock = acDoc.LockDocument()
                    ' A string sent to the command line would run only after this command, once the
                    ' drawing is closed, so the opened (active) drawing is zoomed here.
                    Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ZoomAll()

                End Using

                MsgBox("OK")

                ' The drawing closes without saving, so nothing done to it while open is written
                ' back to the file.
                acDoc.CloseAndDiscard()


            Next
        End If


    End Sub

    ''' <summary>
    ''' Returns True whenever the transaction block completes; False when another plot was already
    ''' running and nothing was plotted.
    ''' </summary>
    Public Shared Function plotWindow2(E2d As Extents2d, outFname As String) As Boolean
        plotWindow2 = False
        Dim acDoc As Document = ads.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start a transaction in the current database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            ' Get the current layout
            Dim acLayout As Layout
            Dim acLayoutMgr As LayoutManager
            acLayoutMgr = LayoutManager.Current

            ' The window in E2d is read in the coordinates of whichever layout is current when
            ' this runs.
            acLayout = CType(acTrans.GetObject(acLayoutMgr.GetLayoutId(acLayoutMgr.CurrentLayout), OpenMode.ForRead), _
                             Layout)

            ' Create a PlotInfo object to link the layout to the PlotSettings and
            ' set the printer or plotter
            Dim acPlInfo As PlotInfo = New PlotInfo()
            acPlInfo.Layout = acLayout.ObjectId

            ' Cannot modify Standard ModelType PlotSettings directly
            Dim acPlSet As New PlotSettings(acLayout.ModelType)

            ' Starting from the layout's own settings means anything not set below keeps the
            ' layout's values.
            acPlSet.CopyFrom(acLayout)

            ' Update the PlotSettings object
            Dim acPlSetVdr As PlotSettingsValidator = PlotSettingsValidator.Current

            ' Set the plot type
            acPlSetVdr.SetPlotType(acPlSet, _
                                    Autodesk.AutoCAD.DatabaseServices.PlotType.Window)

            ' Set the plot area
            acPlSetVdr.SetPlotWindowArea(acPlSet, E2d)

            ' Set the standard plot scale
            acPlSetVdr.SetUseStandardScale(acPlSet, True)
            ' Scale to fit makes each frame fill the sheet, whatever its drawn size.
            acPlSetVdr.SetStdScaleType(acPlSet, StdScaleType.ScaleToFit)

            'Center the plot
            acPlSetVdr.SetPlotCentered(acPlSet, True)

            ' Set the printer or plotter
            acPlSetVdr.SetPlotConfigurationName(acPlSet, "DWG To PDF.pc3", _
                                                "ANSI_A_(8.50_x_11.00_Inches)")

            ' The override applies to this plot only, and the layout's stored settings stay
            ' untouched.
            acPlInfo.OverrideSettings = acPlSet

            ' Validate the plot info
            Dim acPlInfoVdr As New PlotInfoValidator()
            ' Lets the validator match the requested paper name against the device's media list.
            acPlInfoVdr.MediaMatchingPolicy = MatchingPolicy.MatchEnabled
            acPlInfoVdr.Validate(acPlInfo)

            ' Check to see if a plot is already in progress
            If PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting Then
                ' Forces a foreground plot, so the PDF is finished before this function returns.
                acapp.SetSystemVariable("BACKGROUNDPLOT", 0)

                While (PlotFactory.ProcessPlotState = ProcessPlotState.ForegroundPlotInProgress)
                    System.Threading.Thread.Sleep(10)
                End While
                ' Create a Progress dialog to give the user some idea about the
                ' plot progress
                Using acPlEng As PlotEngine = PlotFactory.CreatePublishEngine()
                    ' Not a preview, one sheet, with a cancel-sheet button.
                    Dim acPlProgDlg As New PlotProgressDialog(False, 1, True)

                    ' Track the plot progress with the Progress dialog
                    Using acPlProgDlg
                        ' Define the status messages to display when plotting
                        ' starts
                        acPlProgDlg.PlotMsgString(PlotMessageIndex.DialogTitle) = "打印进度"
                        acPlProgDlg.PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage) = "取消打印"
                        acPlProgDlg.PlotMsgString(PlotMessageIndex.SheetProgressCaption) = "打印进度"

                        ' Set the sheet progress range
                        acPlProgDlg.LowerPlotProgressRange = 0
                        acPlProgDlg.UpperPlotProgressRange = 100
                        acPlProgDlg.PlotProgressPos = 0

                        ' Display the Progress dialog
                        acPlProgDlg.OnBeginPlot()
                        acPlProgDlg.IsVisible = True


                        ' Start the publish operation
                        acPlEng.BeginPlot(acPlProgDlg, Nothing)

                        ' this routine plot the current layout
                        acPlEng.BeginDocument(acPlInfo, acDoc.Name, Nothing, 1, True, outFname)
                        ' Indicate the current sheet in the progress dialog
                        acPlProgDlg.PlotMsgString(PlotMessageIndex.Status) = _
                                "正在打印 " & acDoc.Name & " - " & acLayout.LayoutName

                        ' Reset the sheet progress bar
                        acPlProgDlg.OnBeginSheet()
                        acPlProgDlg.LowerSheetProgressRange = 0
                        acPlProgDlg.UpperSheetProgressRange = 100
                        acPlProgDlg.SheetProgressPos = 0


                        ' Create a PlotPageInfo object to store information
                        ' about the sheet being plotted
                        Dim acPlPageInfo As New PlotPageInfo()

                        ' Publish (plot) the sheet
                        acPlEng.BeginPage(acPlPageInfo, acPlInfo, True, Nothing)

                        ' The engine calls must nest in this order: plot, document, page,
                        ' graphics, then closed in reverse; BeginDocument was given plot-to-file
                        ' with outFname as the target.
                        acPlEng.BeginGenerateGraphics(Nothing)
                        acPlEng.EndGenerateGraphics(Nothing)

                        ' Finish plotting the sheet
                        acPlEng.EndPage(Nothing)
                        acPlProgDlg.SheetProgressPos = 100

                        ' Finish the sheet
                        acPlProgDlg.OnEndSheet()

                        ' Finish plotting the document
                        acPlEng.EndDocument(Nothing)

                        ' Update the overall progress
                        acPlProgDlg.PlotProgressPos = 100

                        ' Close the overall progress dialog
                        acPlProgDlg.OnEndPlot()

                        acPlEng.EndPlot(Nothing)
                    End Using
                End Using

            Else
                ' If the current plot status is not NotPlotting, inform
                ' the user and abort 
                MsgBox("正在打印中，请稍等...")
                Exit Function
            End If

        End Using
        plotWindow2 = True
    End Function

    <CommandMethod("BBB")> Public Sub DoJob2()
        Dim ed As Editor = acapp.DocumentManager.MdiActiveDocument.Editor
        Boards = 0
        FindBoards0()
        Dim strDWGName As String = AskDwgNameWithSubPath()
        ' Boards and BoardXY are shared state filled by FindBoards0, which is why Boards is reset
        ' first.
        MsgBox(Boards)

        If Boards = 0 Then
            ed.WriteMessage(vbCrLf & "本图中未发现图框！")
            Exit Sub


        End If
        For i = 0 To Boards - 1
            AddLightweightPolyline(BoardXY(i), 1)

            ' Only X and Y of the frame's extents are kept; Z is dropped.
            Dim pdfExtent As New adb.Extents2d(BoardXY(i).MinPoint.X, BoardXY(i).MinPoint.Y, BoardXY(i).MaxPoint.X, BoardXY(i).MaxPoint.Y)


            ' File numbers start at 1, so the third frame of drawing A goes to E:\1\A_3.PDF.
            plotWindow(pdfExtent, "E:\1\" & strDWGName & "_" & (i + 1) & ".PDF", "DWG To PDF.pc3", "ANSI_A_(8.50_x_11.00_Inches)", "未用")
        Next
    End Sub
    <CommandMethod("LayoutList")> Public Sub LayoutTabList()
        Dim acDoc As ads.Document = ads.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDB As adb.Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        ' Add throws on a duplicate key, so two layouts with the same tab order would stop the
        ' loop; the Model layout has tab order 0 and comes first.
        Dim layoutNames As New SortedDictionary(Of Integer, String)

        Using acLckDocument As ads.DocumentLock = acDoc.LockDocument()
            Using acTrans As Transaction = acCurDB.TransactionManager.StartTransaction()
                'Defines variable dictID as the layout dictionary, and uses that object for our dictionary with which to work
                Dim dictID As ObjectId = acCurDB.LayoutDictionaryId
                ' GetObject without a transaction uses the top transaction, so this must stay
                ' inside acTrans.
                Dim dictObject As DBDictionary = dictID.GetObject(OpenMode.ForRead)


                For Each kvp As DBDictionaryEntry In dictObject
                    dictID = kvp.Value
                    Dim acLayout As Layout = dictID.GetObject(OpenMode.ForRead)

                    ' layoutNames keeps the layouts sorted by tab order, whatever order they are read in.
                    layoutNames.Add(acLayout.TabOrder, acLayout.LayoutName)

                    'This is what actually makes the change on screen
                    LayoutManager.Current.CurrentLayout = acLayout.LayoutName
                    ' The message box pauses after each layout switch, so every tab is shown in
                    ' turn.
                    MsgBox(acLayout.LayoutName)
                Next
                acTrans.Commit()
            End Using


            ' Write the message to the command line
            For Each layoutName As String In layoutNames.Values
                acEd.WriteMessage(layoutName & vbCrLf)
            Next

        End Using


    End Sub

End Class
End Namespace
