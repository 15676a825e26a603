' Plots a window of the current layout to a file through the AutoCAD plotting API. plotWindow
' copies the layout's plot settings into a new PlotSettings and sets the window, scale to fit,
' centring, style sheet, rotation and device on it through PlotSettingsValidator. It then hands
' these to PlotInfo as overrides, so the stored layout is not changed. NeedRotate chooses the
' rotation from the media bounds of PlotConfigManager.CurrentConfig, so the plotter has to be made
' current before NeedRotate is called. The plot then runs in the foreground through a publish
' engine, with begin and end calls nested as plot, document, page and graphics.
Imports System
Imports System.Threading
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Colors
Imports AcCo = Autodesk.AutoCAD.Colors
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcRx = Autodesk.AutoCAD.Runtime
Imports AcPl = Autodesk.AutoCAD.PlottingServices
Imports AcAp = Autodesk.AutoCAD.ApplicationServices
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcEd = Autodesk.AutoCAD.EditorInput

Namespace DWG_seperate2014
Public Module vallatro_plot

    Public CanonicalMedlist As Specialized.StringCollection

    ''' <summary>
    ''' Plots window E2d of the current layout to file outFname. True once the sheet is plotted;
    ''' False when a step fails or another plot is running, and then nothing more is done.
    ''' </summary>
    Public Function plotWindow(ByVal E2d As Extents2d, ByVal outFname As String, ByVal plottor As String, ByVal plotsize As String, ByVal plotstyle As String) As Boolean
        Err.Clear()
        ' Any runtime error jumps to PlotFailed and skips the line that sets True, so every
        ' failure returns False.
        On Error GoTo PlotFailed

        plotWindow = False
        Dim acDoc As Document
        acDoc = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database
        acCurDb = acDoc.Database

        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            ' 获取当前布局
            Dim acLayoutMgr As LayoutManager
            acLayoutMgr = LayoutManager.Current
            Dim acLayout As Layout
            acLayout = acTrans.GetObject(acLayoutMgr.GetLayoutId(acLayoutMgr.CurrentLayout), _
                                OpenMode.ForRead)

            ' 创建打印信息
            Dim acPlInfo As New PlotInfo()

            ' 将配置好的布局载入PlotInfo
            acPlInfo.Layout = acLayout.ObjectId

            ' 为配置好的布局再额外创建一个PlotSettings(使之可修改)
            Dim acPlSet As New PlotSettings(acLayout.ModelType)
            ' Starting from a copy keeps every setting that is not changed below, while the
            ' layout, opened only for reading, stays as stored.
            acPlSet.CopyFrom(acLayout)

            ' 获取PlotSettings的校验器
            Dim acPlSetVdr As PlotSettingsValidator
            acPlSetVdr = PlotSettingsValidator.Current

            ' 设置打印窗口
            acPlSetVdr.SetPlotWindowArea(acPlSet, E2d)
            ' 设置打印范围为窗口
            acPlSetVdr.SetPlotType(acPlSet, Autodesk.AutoCAD.DatabaseServices.PlotType.Window)
            ' 刷新打印机设备的设置列表。
            acPlSetVdr.RefreshLists(acPlSet)

            ' 选择打印样式
            acPlSetVdr.SetCurrentStyleSheet(acPlSet, plotstyle)

            '设置打印比例
            acPlSetVdr.SetUseStandardScale(acPlSet, True)
            ' ScaleToFit sizes the window to the paper's printable area, and centring places it in
            ' the middle, so a window of any size fits on one sheet.
            acPlSetVdr.SetStdScaleType(acPlSet, StdScaleType.ScaleToFit)
            acPlSetVdr.SetPlotCentered(acPlSet, True)

            '按窗口中的偏转正确放置plotrotation
            ' NeedRotate reads the media bounds of the current plot configuration, so that is made
            ' the requested plotter first.
            PlotConfigManager.SetCurrentConfig(plottor)
            If NeedRotate(E2d, plotsize) Then
                acPlSetVdr.SetPlotRotation(acPlSet, PlotRotation.Degrees090)
            Else
                acPlSetVdr.SetPlotRotation(acPlSet, PlotRotation.Degrees000)
            End If

            ' 设置打印设备
            acPlSetVdr.SetPlotConfigurationName(acPlSet, plottor, plotsize)
            ' OverrideSettings makes this plot use acPlSet while the layout keeps its own
            ' settings.
            acPlInfo.OverrideSettings = acPlSet

            ' 校验最新数据
            Dim acPlInfoVdr As New PlotInfoValidator()
            acPlInfoVdr.MediaMatchingPolicy = MatchingPolicy.MatchEnabled
            ' Validate completes PlotInfo against the chosen device; an error it raises sends
            ' control to PlotFailed.
            acPlInfoVdr.Validate(acPlInfo)


            ' 同步打印
            Core.Application.SetSystemVariable("BACKGROUNDPLOT", 0)


            ' 检查是否有活动的打印作业
            While (PlotFactory.ProcessPlotState = ProcessPlotState.ForegroundPlotInProgress)
                ' Polls every 10 ms until a running foreground plot ends. BACKGROUNDPLOT 0, set
                ' above, keeps this plot from being handed to a background job.
                System.Threading.Thread.Sleep(10)
            End While
            ' In any other state nothing is plotted, and the function returns False.
            If (PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting) Then
                ' Using disposes the engine when the block ends, after EndPlot.
                Using acPlEng As PlotEngine = PlotFactory.CreatePublishEngine()

                    ' 开始打印
                    Using acPlProgDlg As New PlotProgressDialog(False, 1, True)
                        ' The dialog is created as not a preview and for one sheet, and it is
                        ' hidden below; it is still stepped through OnBeginPlot, OnBeginSheet and
                        ' their end calls alongside the engine.
                        With acPlProgDlg
                            ' 设定对话框中显示的文字
                            acPlProgDlg.set_PlotMsgString(PlotMessageIndex.DialogTitle, "打印进度")
                            acPlProgDlg.set_PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage, "取消打印")
                            acPlProgDlg.set_PlotMsgString(PlotMessageIndex.SheetProgressCaption, "打印进度")

                            acPlProgDlg.LowerPlotProgressRange = 0
                            acPlProgDlg.UpperPlotProgressRange = 100
                            acPlProgDlg.PlotProgressPos = 0

                            ' 进行打印前拉出对话框
                            acPlProgDlg.OnBeginPlot()
                            acPlProgDlg.IsVisible = False

                            ' “打印”循环开始
                            acPlEng.BeginPlot(acPlProgDlg, Nothing)


                            ' The True and outFname arguments send the output to that file instead
                            ' of the device; 1 is the copy count.
                            acPlEng.BeginDocument(acPlInfo, _
                                    acDoc.Name, Nothing, _
                                    1, True, outFname)

                            ' 显示打印状态
                            acPlProgDlg.set_PlotMsgString(PlotMessageIndex.Status, _
                                                                "正在打印 " & acDoc.Name & _
                                                                " - " & acLayout.LayoutName)
                            acPlProgDlg.OnBeginSheet()

                            acPlProgDlg.LowerSheetProgressRange = 0
                            acPlProgDlg.UpperSheetProgressRange = 100
                            acPlProgDlg.SheetProgressPos = 0

                            ' 获取下一页
                            Dim acPlPageInfo As New PlotPageInfo()
                            ' True marks this page as the last one, because only one sheet is
                            ' plotted.
                            acPlEng.BeginPage(acPlPageInfo, acPlInfo, True, Nothing)

                            acPlEng.BeginGenerateGraphics(Nothing)

                            acPlEng.EndGenerateGraphics(Nothing)

                            ' 置空 EndPage
                            acPlEng.EndPage(Nothing)
                            acPlProgDlg.SheetProgressPos = 100

                            ' The end calls close in reverse order of the begin calls: page, then
                            ' document, then plot.
                            acPlProgDlg.OnEndSheet()
                            ' 置空 EndDocument
                            acPlEng.EndDocument(Nothing)

                            ' 打印终止
                            acPlProgDlg.PlotProgressPos = 100
                            acPlProgDlg.OnEndPlot()
                            acPlEng.EndPlot(Nothing)

                        End With
                    End Using

                End Using
            Else
                Exit Function
            End If

        End Using
        ' Reached only when no error occurred; the transaction is never committed, because the
        ' layout was only read.
        plotWindow = True

' Errors land here with the return value still False.
PlotFailed:
    End Function

    ''' <summary>
    ''' Returns True when the window and the printable area differ in orientation. Media bounds come
    ''' from PlotConfigManager.CurrentConfig, which plotWindow sets to its plotter. For example,
    ''' printable 287 x 200 with window 100 x 300 gives True; a square side never rotates.
    ''' </summary>
    Private Function NeedRotate(ByVal E2d As Extents2d, ByVal plotsize As String) As Boolean
        NeedRotate = False

        Dim acPlCfg As PlotConfig = PlotConfigManager.CurrentConfig

        ' plotsize is looked up as a media name of the current configuration. NeedRotate has no
        ' error handler of its own, so an error here passes to plotWindow's handler and gives
        ' False.
        Dim acMnInfo As MediaBounds = acPlCfg.GetMediaBounds(plotsize)

        Dim LLPoint2d As Point2d = acMnInfo.LowerLeftPrintableArea
        Dim URPoint2d As Point2d = acMnInfo.UpperRightPrintableArea

        Dim paper_x, paper_y, Window_x, Window_y As Double

        ' Only the sizes matter, so Math.Abs makes the result the same whichever way the corners
        ' are ordered.
        paper_x = Math.Abs(URPoint2d.X - LLPoint2d.X)
        paper_y = Math.Abs(URPoint2d.Y - LLPoint2d.Y)

        Window_x = Math.Abs(E2d.MaxPoint.X - E2d.MinPoint.X)
        Window_y = Math.Abs(E2d.MaxPoint.Y - E2d.MinPoint.Y)

        ' And binds tighter than Or, so this reads: landscape area with portrait window, or
        ' portrait area with landscape window.
        If paper_x > paper_y And Window_x < Window_y Or paper_x < paper_y And Window_x > Window_y Then
            NeedRotate = True
        End If

    End Function

End Module
End Namespace
