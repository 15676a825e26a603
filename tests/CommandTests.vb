Imports System.Diagnostics
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.PlottingServices
Imports DWG_seperate2014
Imports Xunit

''' <summary>The commands typed at the stand-in's command line, and the public plot call.</summary>
Public Class CommandTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes into a fresh temporary folder
    ''' of its own.
    ''' </summary>
    Private ReadOnly folder As String = Cad.NewFolder()

    ''' <summary>Two A3 frames with a line in each, and a line beside them on no frame.</summary>
    Private Function TwoFrames(name As String) As String
        ' The frames span 0,0 to 420,297 and 500,0 to 920,297, each holding one line, while the
        ' line from 1000,0 to 1100,100 lies outside both and must never reach any output.
        Return Cad.Drawing(Path.Combine(folder, name), "LAYOUT|Model|0", Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|40,60|380,250",
                           Cad.Frame(500, 0, 920, 297), "LINE|DETAIL|256|560,100|860,100", "LINE|DETAIL|256|1000,0|1100,100")
    End Function

    <Fact>
    Public Sub PlugInLoadsAndItsCommandsRunWhenTyped()
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""", Path.Combine(here, "AcadStandIn.exe"), Path.Combine(here, "App.dll"), TwoFrames("a.dwg"))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using standIn = Process.Start(start)
            ' The lower-case nnn must be accepted; closing the input lets the command loop reach
            ' its end and exit with code 0.
            standIn.StandardInput.Write("nnn" & vbLf & "NOSUCH" & vbLf)
            standIn.StandardInput.Close()
            ' Each typed line is echoed after a prompt, and the last bare prompt is the one that
            ' met the end of input; output is read in full before WaitForExit so a full pipe
            ' cannot stall the child.
            Assert.Equal("Command: nnn" & vbLf & "Command: NOSUCH" & vbLf & "Unknown command ""NOSUCH""." & vbLf & "Command: ", standIn.StandardOutput.ReadToEnd())
            Assert.DoesNotContain("eDuplicateKey", standIn.StandardError.ReadToEnd())
            standIn.WaitForExit()
            Assert.Equal(0, standIn.ExitCode)
        End Using
        Cad.Open(TwoFrames("a.dwg"))
        ' Typing fg here must add marks only to the DWG_seperate2014 list that Cad.Marks reads,
        ' two of them, one per frame, while the other version's list keeps the count taken here.
        Dim otherMarks = DWG_seperate_space.vallatro_seperate.oIdC_MarkSquar.Count
        Cad.Command("fg")
        Assert.Equal(2, Cad.Marks().Length)
        Assert.Equal(otherMarks, DWG_seperate_space.vallatro_seperate.oIdC_MarkSquar.Count)
    End Sub

    <Fact>
    Public Sub FGOutlinesEachFrameInRedOnALayerThatDoesNotPlot()
        Dim doc = Cad.Open(TwoFrames("a.dwg"))
        Cad.Command("FG")
        Dim outlines = Cad.Marks()
        ' The extents are sorted as text so the order of adding does not matter; each outline
        ' matches its frame's corners exactly.
        Assert.Equal({"((0,0,0),(420,297,0))", "((500,0,0),(920,297,0))"}, outlines.Select(Function(p) p.GeometricExtents.ToString()).OrderBy(Function(s) s))
        Assert.All(outlines, Sub(p)
                                 Assert.Equal("VALLATRO_NoPlot", p.Layer)
                                 Assert.Equal(1, p.ColorIndex)
                                 Assert.True(p.Closed)
                             End Sub)
        Dim layers = DirectCast(doc.Database.LayerTableId.GetObject(OpenMode.ForRead), LayerTable)
        ' The layer's plottable flag is off, which keeps these outlines out of plots, as the BBB
        ' test checks.
        Assert.False(DirectCast(layers("VALLATRO_NoPlot").GetObject(OpenMode.ForRead), LayerTableRecord).IsPlottable)
    End Sub

    <Fact>
    Public Sub BBBPlotsEachFrameToAPdfUnderE1()
        Dim drawing = TwoFrames(Path.Combine("sub", "a.dwg"))
        Cad.Open(drawing)
        Dim name = Cad.Ui(Function() vallatro_seperate.AskDwgNameWithSubPath())
        ' The plug-in's own backslash-joined name, ending in \sub\a, is turned into local
        ' separators under E:\1, where BBB writes; that folder must exist first.
        Dim target = Path.Combine("E:", "1", name.Replace("\"c, Path.DirectorySeparatorChar))
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        Try
            Cad.Command("BBB")
            ' BBB shows one message box whose text is the frame count, and no third file may
            ' appear for the stray line.
            Assert.Equal({"2"}, Cad.Messages)
            Dim first = File.ReadAllLines(target & "_1.PDF")
            Assert.Contains("Device: DWG To PDF.pc3", first)
            Assert.Contains("Media: ANSI_A_(8.50_x_11.00_Inches)", first)
            Assert.Contains("Rotation: Degrees090", first)
            Assert.Contains("Style sheet: 未用", first)
            Assert.Contains("LINE|DETAIL|256|40,60|380,250", first)
            Assert.DoesNotContain(first, Function(l) l.Contains("VALLATRO_NoPlot") OrElse l.Contains("560,100"))
            Assert.Contains("LINE|DETAIL|256|560,100|860,100", File.ReadAllLines(target & "_2.PDF"))
            Assert.False(File.Exists(target & "_3.PDF"))
        Finally
            ' Finally removes E: even after a failed assertion, so a rerun starts without old plot
            ' files.
            Directory.Delete("E:", True)
        End Try
    End Sub

    <Fact>
    Public Sub BFFOpensEachPickedDrawingInTurnAndClosesItUnsaved()
        Dim doc = Cad.Open(TwoFrames("a.dwg"))
        Dim view = Cad.Ui(Function() DirectCast(doc.Editor.CurrentViewportObjectId.GetObject(OpenMode.ForWrite), ViewportTableRecord))
        ' The width set before BFF is checked again at the end, so visiting other drawings must
        ' leave the active drawing's view alone.
        view.Width = 1
        ' Several paths go in one answer, each quoted, which is how a multi-select file dialog
        ' takes them.
        Cad.Answers.Enqueue("""" & TwoFrames("b.dwg") & """ """ & TwoFrames("c.dwg") & """")
        Cad.Command("BFF")
        Assert.Equal({"OK", "OK"}, Cad.Messages)
        ' The first drawing is active again because each picked drawing was closed.
        Assert.Same(doc, Cad.DocumentManager().MdiActiveDocument)
        Cad.Answers.Enqueue(TwoFrames("d.dwg"))
        Cad.Ui(Sub() Call New DWG_seperate_space.C_test().BatchFiles())
        Assert.Equal({"OK", "OK", "OK"}, Cad.Messages)
        Assert.Equal("", Cad.Output.ToString())
        Assert.Equal(1, view.Width)
    End Sub

    <Fact>
    Public Sub LayoutListShowsEachLayoutThenListsThemInTabOrder()
        Cad.Open(Cad.Drawing(Path.Combine(folder, "a.dwg"), "LAYOUT|Model|0", "LAYOUT|B-plan|1", "LAYOUT|A-plan|2"))
        Cad.Command("LayoutList")
        ' The message boxes come in name order, while the printed list follows tab order 0, 1, 2
        ' with CRLF line ends.
        Assert.Equal({"A-plan", "B-plan", "Model"}, Cad.Messages)
        Assert.Equal("Model" & vbCrLf & "B-plan" & vbCrLf & "A-plan" & vbCrLf, Cad.Output.ToString())
        Assert.Equal("Model", Cad.Ui(Function() LayoutManager.Current.CurrentLayout))
    End Sub

    <Fact>
    Public Sub NNNWorksOutTheNameWithItsSubFolderAndShowsNothing()
        Cad.Open(TwoFrames(Path.Combine("sub", "a.dwg")))
        Cad.Command("NNN")
        Assert.Equal("", Cad.Output.ToString())
        Assert.Empty(Cad.Messages)
        ' For a folder /tmp/vallatro-tests/abc, the slash found from index 1 is the one after tmp,
        ' so the expected name is vallatro-tests\abc\sub\a, without the extension.
        Dim expected = folder.Substring(folder.IndexOf("/"c, 1) + 1).Replace("/"c, "\"c) & "\sub\a"
        Assert.Equal(expected, Cad.Ui(Function() vallatro_seperate.AskDwgNameWithSubPath()))
    End Sub

    <Fact>
    Public Sub ExpiryChecksPassAsWritten()
        Cad.Open(TwoFrames("a.dwg"))
        Assert.False(Cad.Ui(Function() DWG_seperate2012.vallatro_expiredCheck.DLL_Expired()))
        Assert.False(Cad.Ui(Function() DWG_seperate2012.vallatro_expiredCheck.DWG_Expired()))
    End Sub

    <Fact>
    Public Sub PlotWindow2PlotsAWindowOfTheCurrentLayoutToPdf()
        Cad.Open(TwoFrames("a.dwg"))
        Dim pdf = Path.Combine(folder, "w.pdf")
        Assert.True(Cad.Ui(Function() C_test.plotWindow2(New Extents2d(0, 0, 420, 297), pdf)))
        Assert.Equal({"Device: DWG To PDF.pc3", "Media: ANSI_A_(8.50_x_11.00_Inches)", "Style sheet: ", "Plot type: Window", "Rotation: Degrees000",
                      "Layout: Model", "Window: (0,0)-(420,297)", Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|40,60|380,250"}, File.ReadAllLines(pdf))
        ' The other version overwrites the same file; Skip(3) drops the device, media and style
        ' sheet lines, so only the lines after them are compared.
        Assert.True(Cad.Ui(Function() DWG_seperate_space.C_test.plotWindow2(New Extents2d(500, 0, 920, 297), pdf)))
        Assert.Equal({"Plot type: Window", "Rotation: Degrees000", "Layout: Model", "Window: (500,0)-(920,297)", Cad.Frame(500, 0, 920, 297), "LINE|DETAIL|256|560,100|860,100"},
                     File.ReadAllLines(pdf).Skip(3))
    End Sub

    <Fact>
    Public Sub APlotThatFailsOrFindsAnotherRunningSaysSoAndWritesNothing()
        Cad.Open(TwoFrames("a.dwg"))
        Dim window As New Extents2d(0, 0, 420, 297)
        Dim pdf = Path.Combine(folder, "w.pdf")
        ' With Letter as the media the call returns False and writes nothing, while the same call
        ' with ISO_A3 succeeds at the end once nothing is plotting.
        Assert.False(Cad.Ui(Function() vallatro_plot.plotWindow(window, pdf, "DWG To PDF.pc3", "Letter", "acad.ctb")))
        Assert.False(File.Exists(pdf))
        ' PlotFactory.State is shared across tests, so Finally sets it back to NotPlotting even
        ' when an assertion fails.
        PlotFactory.State = ProcessPlotState.BackgroundPlotInProgress
        Try
            Assert.False(Cad.Ui(Function() vallatro_plot.plotWindow(window, pdf, "DWG To PDF.pc3", "ISO_A3_(420.00_x_297.00_MM)", "acad.ctb")))
            Assert.False(Cad.Ui(Function() C_test.plotWindow2(window, pdf)))
            PlotFactory.State = ProcessPlotState.ForegroundPlotInProgress
            Assert.False(Cad.Ui(Function() DWG_seperate_space.C_test.plotWindow2(window, pdf)))
        Finally
            PlotFactory.State = ProcessPlotState.NotPlotting
        End Try
        Assert.False(File.Exists(pdf))
        Assert.True(Cad.Ui(Function() vallatro_plot.plotWindow(window, pdf, "DWG To PDF.pc3", "ISO_A3_(420.00_x_297.00_MM)", "acad.ctb")))
        Assert.True(File.Exists(pdf))
    End Sub
End Class
