Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports DWG_seperate2014
Imports Microsoft.Win32
Imports Xunit

''' <summary>The main dialog that SMPLOT opens, driven as a user drives it.</summary>
Public Class DialogTests
    Private ReadOnly folder As String = Cad.NewFolder()
    ''' <summary>
    ''' The save folder is created only by SaveTo, so Written sees nothing but the plug-in's output.
    ''' </summary>
    Private ReadOnly saveFolder As String = Path.Combine(folder, "out")

    Private Shared Function Items(box As ComboBox) As String()
        Return Cad.Ui(Function() box.Items.Cast(Of String)().ToArray())
    End Function

    ''' <summary>Picks the save folder in the folder dialog that the dialog's AssignDir button opens.</summary>
    Private Sub SaveTo(assignDir As Button)
        Directory.CreateDirectory(saveFolder)
        ' The answer is queued before the click because Click waits until the modal folder dialog
        ' returns, and Cad's timer answers that dialog from the queue in the meantime.
        Cad.Answers.Enqueue(saveFolder)
        Cad.Click(assignDir)
    End Sub

    ''' <summary>Picks DWG output for the current drawing, and starts.</summary>
    Private Sub SplitThisDrawing(dialog As vallatro_Form1)
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub()
                   dialog.rb_DWG.Checked = True
                   dialog.ThisDWG.Checked = True
               End Sub)
        ' Start runs the whole job inside the click, so the output files exist once Click returns.
        Cad.Click(dialog.Start)
    End Sub

    ''' <summary>The names of the files in the save folder, in order.</summary>
    Private Function Written() As String()
        Return Directory.GetFiles(saveFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>The entity records of a drawing or plot file.</summary>
    Private Function Content(file As String) As String()
        ' Layer and layout header lines and any line without a bar are dropped, which leaves only
        ' the entity records.
        Return System.IO.File.ReadAllLines(Path.Combine(saveFolder, file)).Where(Function(l) Not l.StartsWith("LAYER") AndAlso l.Contains("|") AndAlso Not l.StartsWith("LAYOUT")).ToArray()
    End Function

    Private Shared Function MarkColours() As Integer()
        Return Cad.Marks().Select(Function(p) p.ColorIndex).ToArray()
    End Function

    ''' <summary>Frames at (0,0), (500,0) and (1000,0), one row; frame n holds a line n*10 long from its corner (10,10).</summary>
    Private Function ThreeFrames(name As String, ParamArray more As String()) As String
        Dim records As New List(Of String) From {"LAYOUT|Model|0"}
        For n = 0 To 2
            records.Add(Cad.Frame(n * 500, 0, n * 500 + 420, 297))
            ' For n = 1, the frame runs from 500,0 to 920,297 with a line from 510,10 to 530,10,
            ' which is 20 long, so each output file can be told apart by its line.
            records.Add(String.Format("LINE|DETAIL|256|{0},10|{1},10", n * 500 + 10, n * 500 + 10 + (n + 1) * 10))
        Next
        Return Cad.Drawing(Path.Combine(folder, name), records.Concat(more).ToArray())
    End Function

    <Fact>
    Public Sub SmPlotOpensOneDialogThatListsTheChoicesAndRestoresTheLastOnes()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim first = Cad.SmPlot()
        Assert.True(Cad.Ui(Function() first.Visible))
        ' While the dialog is open, SMPLOT hands back the same instance rather than opening a
        ' second dialog.
        Assert.Same(first, Cad.SmPlot())
        Assert.Equal(3, Items(first.Cbb_Seperate).Length)
        Assert.Equal({"DWG To PDF.pc3"}, Items(first.Cbb_plottor))
        Assert.Equal(6, Items(first.Cbb_Size).Length)
        ' Open deleted the registry key, so these are the defaults: A1 size and the monochrome.ctb
        ' style.
        Assert.Equal("A1 (841.00 x 594.00 MM)", Cad.Ui(Function() first.Cbb_Size.Text))
        Assert.Equal({"acad.ctb", "Grayscale.ctb", "monochrome.ctb"}, Items(first.Cbb_PlotStyle))
        Assert.Equal("monochrome.ctb", Cad.Ui(Function() first.Cbb_PlotStyle.Text))

        Cad.Ui(Sub() first.Close())
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\VALLATRO_SP")
            ' Closing the dialog lets the next SMPLOT build a new one, which turns the short
            ' stored values A3 and acad into the matching list items.
            key.SetValue("plotsize", "A3")
            key.SetValue("plotstyle", "acad")
            key.SetValue("LayerName", "FRAME")
        End Using
        Dim second = Cad.SmPlot()
        Assert.NotSame(first, second)
        Assert.Equal("A3 (420.00 x 297.00 MM)", Cad.Ui(Function() second.Cbb_Size.Text))
        Assert.Equal("acad.ctb", Cad.Ui(Function() second.Cbb_PlotStyle.Text))
        Assert.Equal("FRAME", vallatro_seperate.LayerName)
    End Sub

    <Fact>
    Public Sub PlottersFollowTheOutputType()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        For Each choice In {(dialog.rb_DWF, "DWF6 ePlot.pc3"), (dialog.rb_JPG, "PublishToWeb JPG.pc3"), (dialog.rb_PNG, "PublishToWeb PNG.pc3"),
                            (dialog.rb_Real, "Office Laser Printer"), (dialog.rb_PDF, "DWG To PDF.pc3")}
            ' Each output type leaves exactly one plotter in the list, while all six sizes stay.
            Cad.Ui(Sub() choice.Item1.Checked = True)
            Assert.Equal({choice.Item2}, Items(dialog.Cbb_plottor))
            Assert.Equal(6, Items(dialog.Cbb_Size).Length)
        Next
    End Sub

    <Fact>
    Public Sub DrawingListTakesEachDrawingOnceAndClears()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        Dim a = ThreeFrames("a.dwg"), b = ThreeFrames("b.dwg"), c = ThreeFrames("c.dwg")
        Cad.Answers.Enqueue("""" & a & """ """ & b & """")
        Cad.Click(dialog.Add_DWG)
        Cad.Answers.Enqueue("""" & b & """ """ & c & """")
        Cad.Click(dialog.Add_DWG)
        ' Adding b twice still leaves one row for it; the rows are numbered 1 to 3, and the status
        ' cell is empty, hence the trailing space.
        Assert.Equal({"1 " & a & " ", "2 " & b & " ", "3 " & c & " "}, Cad.Rows(dialog))
        Cad.Click(dialog.ClearList)
        Assert.Empty(Cad.Rows(dialog))
        Assert.False(Cad.Ui(Function() dialog.Start.Enabled))
    End Sub

    <Fact>
    Public Sub SaveFolderIsRememberedAndStartWaitsForDrawingsAndAFolder()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        SaveTo(dialog.AssignDir)
        ' The picked folder is shown and stored under LastPath, both with a trailing backslash.
        Assert.Equal(saveFolder & "\", Cad.Ui(Function() dialog.path_save.Text))
        Assert.Equal(saveFolder & "\", vallatro_seperate.readRegStr("LastPath"))
        ' Start stays off while there is a folder but no drawing, and turns on once a drawing is
        ' listed.
        Assert.False(Cad.Ui(Function() dialog.Start.Enabled))
        Cad.Answers.Enqueue(ThreeFrames("b.dwg"))
        Cad.Click(dialog.Add_DWG)
        Assert.True(Cad.Ui(Function() dialog.Start.Enabled))
    End Sub

    <Fact>
    Public Sub FrameMode1TakesThePolylinesOnThePickedLayer()
        ' The typed point 420,100 answers the plug-in's pick prompt; it lies on frame one's right
        ' edge, so the picked layer is FRAME and the closed DETAIL rectangle at 0,400 plays no
        ' part.
        Cad.Open(ThreeFrames("a.dwg", "LWPOLYLINE|DETAIL|256|1|0,400|420,400|420,697|0,697"), "420,100")
        Dim dialog = Cad.SmPlot()
        Cad.Ui(Sub() dialog.Cbb_Seperate.SelectedIndex = 1)
        Cad.Click(dialog.LayerBlockSet)
        Assert.Equal({"已指定的图层[FRAME]"}, Cad.Messages)
        ' The layer is confirmed in a message and stored in the registry, and three drawings are
        ' written, one per FRAME polyline.
        Assert.Equal("FRAME", vallatro_seperate.readRegStr("LayerName"))
        SplitThisDrawing(dialog)
        Assert.Equal({"a_1.dwg", "a_2.dwg", "a_3.dwg"}, Written())
    End Sub

    <Fact>
    Public Sub FrameMode2TakesTheInsertsOfTheBlocksListedInTheBlockDialog()
        ' The typed point 1920,500 lies on the right edge of the *U1 insert at 1500,400, whose
        ' frame runs to 1500+420, yet the block list ends up holding only TK.
        Cad.Open(ThreeFrames("a.dwg", "BLOCK|TK", Cad.Frame(0, 0, 420, 297), "BLOCK|*U1|TK", Cad.Frame(0, 0, 420, 297), "LAYOUT|Model|0",
                             "INSERT|0|256|TK|0,400", "INSERT|0|256|TK|1000,400", "INSERT|0|256|*U1|1500,400"), "1920,500")
        Dim dialog = Cad.SmPlot()
        Cad.Ui(Sub() dialog.Cbb_Seperate.SelectedIndex = 2)
        ' Later is needed because the button opens a modal block dialog that Cad leaves
        ' unanswered; waiting on it through Ui would block until the minute's timeout.
        Cad.Later(Sub() dialog.LayerBlockSet.PerformClick())
        Cad.WaitFor(Function() Application.OpenForms.OfType(Of vallatro_Form2)().Any())
        Dim blocks = Cad.Ui(Function() Application.OpenForms.OfType(Of vallatro_Form2)().Single())
        Cad.Click(blocks.ButtonSel)
        Assert.Equal({"TK"}, Cad.Ui(Function() blocks.ListBox1.Items.Cast(Of String)().ToArray()))
        Cad.Click(blocks.ButtonOK)
        ' After OK the test waits until the block dialog is gone and the main dialog is visible
        ' before splitting.
        Cad.WaitFor(Function() Not Application.OpenForms.OfType(Of vallatro_Form2)().Any() AndAlso dialog.Visible)
        ' The block names are stored with a leading bar, here |TK.
        Assert.Equal("|TK", vallatro_seperate.readRegStr("BlockNames"))
        SplitThisDrawing(dialog)
        ' Only the two TK inserts count as frames, so two files are written; the insert at 0,400
        ' lands at 0,0 in a_1, moved by its frame's lower-left corner.
        Assert.Equal({"a_1.dwg", "a_2.dwg"}, Written())
        Assert.Contains("INSERT|0|256|TK|0,0", Content("a_1.dwg"))
    End Sub

    <Fact>
    Public Sub PdfPlotsEachFrameWithTheSheetTurnedToSuitIt()
        Cad.Open(Cad.Drawing(Path.Combine(folder, "a.dwg"), "LAYOUT|Model|0", Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|10,10|20,10",
                             Cad.Frame(500, 0, 710, 297), "LINE|DETAIL|256|510,10|520,10"))
        Dim dialog = Cad.SmPlot()
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub() dialog.ThisDWG.Checked = True)
        Cad.Click(dialog.Start)
        ' With no output type chosen a PDF is written, on A1 with monochrome.ctb; the landscape
        ' 420 by 297 frame plots unturned, while the portrait 210 by 297 frame is turned 90
        ' degrees.
        Assert.Equal({"Device: DWG To PDF.pc3", "Media: ISO_A1_(841.00_x_594.00_MM)", "Style sheet: monochrome.ctb", "Plot type: Window",
                      "Rotation: Degrees000", "Layout: Model", "Window: (0,0)-(420,297)", Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|10,10|20,10"},
                     System.IO.File.ReadAllLines(Path.Combine(saveFolder, "a_1.PDF")))
        Assert.Contains("Rotation: Degrees090", System.IO.File.ReadAllLines(Path.Combine(saveFolder, "a_2.PDF")))
        Assert.Equal({1, 1}, MarkColours())
        Assert.Equal("A1 (841.00 x 594.00 MM)", vallatro_seperate.readRegStr("plotsize"))
    End Sub

    <Fact>
    Public Sub DwfJpgAndPngPlotThroughTheirPlotters()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub() dialog.ThisDWG.Checked = True)
        For Each choice In {(dialog.rb_DWF, "a_1.DWF", "DWF6 ePlot.pc3"), (dialog.rb_JPG, "a_1.JPG", "PublishToWeb JPG.pc3"), (dialog.rb_PNG, "a_1.PNG", "PublishToWeb PNG.pc3")}
            Cad.Ui(Sub()
                       choice.Item1.Checked = True
                       ' The plotter list changes with each output type, so its first entry is
                       ' picked again on every round, and the file's device line shows which
                       ' plotter ran.
                       dialog.Cbb_plottor.SelectedIndex = 0
                   End Sub)
            Cad.Click(dialog.Start)
            Assert.Equal("Device: " & choice.Item3, System.IO.File.ReadAllLines(Path.Combine(saveFolder, choice.Item2))(0))
        Next
    End Sub

    <Fact>
    Public Sub DwgOutputWritesEachFrameAndMarksWhatBecameOfIt()
        Dim drawing = ThreeFrames("a.dwg", "ACAD_PROXY_ENTITY|DETAIL|256|600,100|700,100")
        ' A folder named a_3.dwg blocks the third save, and the proxy entity sits inside frame
        ' two.
        Directory.CreateDirectory(Path.Combine(saveFolder, "a_3.dwg"))
        Cad.Open(drawing)
        SplitThisDrawing(Cad.SmPlot())
        Assert.Equal({Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|10,10|20,10"}, Content("a_1.dwg"))
        ' Frame two is still written, but without the proxy entity; the coordinates in each file
        ' start from its frame's corner.
        Assert.Equal({Cad.Frame(0, 0, 420, 297), "LINE|DETAIL|256|10,10|30,10"}, Content("a_2.dwg"))
        ' The three frames end with three different mark colours, one for each outcome: a plain
        ' save, a save that dropped the proxy, and a failed save.
        Assert.Equal({3, 2, 1}, MarkColours())
        Assert.Contains("成功保存。黄色标记", Cad.Output.ToString())
        Cad.Open(Path.Combine(saveFolder, "a_1.dwg"))
    End Sub

    <Fact>
    Public Sub ThisDrawingIsSplitInItsCurrentSpace()
        Cad.Open(ThreeFrames("a.dwg", "LAYOUT|Sheet1|1", Cad.Frame(0, 0, 210, 297), "LINE|DETAIL|256|10,10|50,10"))
        ' With Sheet1 current, only its frame is split, so the one file holds the Sheet1 line and
        ' the three model frames give no files.
        Cad.Ui(Sub() LayoutManager.Current.CurrentLayout = "Sheet1")
        SplitThisDrawing(Cad.SmPlot())
        Assert.Equal({"a_1.dwg"}, Written())
        Assert.Contains("LINE|DETAIL|256|10,10|50,10", Content("a_1.dwg"))
    End Sub

    <Fact>
    Public Sub TheListIsSplitInModelAndPaperSpaceWithAStatusEach()
        Cad.Open(ThreeFrames("a.dwg"))
        ' a and b name b.dwg and c.dwg; c's Empty layout has no frame, and gone is deleted after
        ' it has been listed.
        Dim a = ThreeFrames("b.dwg", "LAYOUT|Sheet1|1", Cad.Frame(0, 0, 210, 297)), b = ThreeFrames("c.dwg", "LAYOUT|Empty|1"), gone = ThreeFrames("d.dwg")
        Dim dialog = Cad.SmPlot()
        Cad.Answers.Enqueue("""" & a & """ """ & b & """ """ & gone & """")
        Cad.Click(dialog.Add_DWG)
        System.IO.File.Delete(gone)
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub()
                   dialog.rb_DWG.Checked = True
                   dialog.rb_both.Checked = True
               End Sub)
        Cad.Click(dialog.Start)
        ' Each status gives M and then P, each with OK or Error: c's empty layout gives PError,
        ' and the missing file fails both.
        Assert.Equal({"1 " & a & " MOK.POK", "2 " & b & " MOK.PError", "3 " & gone & " MError.PError"}, Cad.Rows(dialog))
        ' Paper space files carry their layout's name, as b_Sheet1_1.dwg does, and a.dwg is active
        ' again afterwards.
        Assert.Equal({"b_1.dwg", "b_2.dwg", "b_3.dwg", "b_Sheet1_1.dwg", "c_1.dwg", "c_2.dwg", "c_3.dwg"},
                     Written())
        Assert.EndsWith("a.dwg", Cad.DocumentManager().MdiActiveDocument.Name)
        Assert.EndsWith("完成" & vbCrLf, Cad.Output.ToString())
    End Sub

    <Fact>
    Public Sub TheListPlotsPaperSpaceFramesFromTheirLayout()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim b = ThreeFrames("b.dwg", "LAYOUT|Sheet1|1", Cad.Frame(0, 0, 210, 297), "LINE|DETAIL|256|10,10|50,10")
        Dim dialog = Cad.SmPlot()
        Cad.Answers.Enqueue(b)
        Cad.Click(dialog.Add_DWG)
        SaveTo(dialog.AssignDir)
        ' With only paper space chosen, the status shows P alone and only the Sheet1 frame is
        ' plotted.
        Cad.Ui(Sub() dialog.RB_PS.Checked = True)
        Cad.Click(dialog.Start)
        Assert.Equal({"1 " & b & " POK"}, Cad.Rows(dialog))
        Assert.Equal({"b_Sheet1_1.PDF"}, Written())
        ' Skip(5) passes over the device, media, style sheet, plot type and rotation lines.
        Assert.Equal({"Layout: Sheet1", "Window: (0,0)-(210,297)", Cad.Frame(0, 0, 210, 297), "LINE|DETAIL|256|10,10|50,10"}, System.IO.File.ReadAllLines(Path.Combine(saveFolder, "b_Sheet1_1.PDF")).Skip(5))
    End Sub

    <Fact>
    Public Sub StopEndsTheListBetweenDrawings()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim a = ThreeFrames("b.dwg"), b = ThreeFrames("c.dwg")
        Dim dialog = Cad.SmPlot()
        Cad.Answers.Enqueue("""" & a & """ """ & b & """")
        Cad.Click(dialog.Add_DWG)
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub() dialog.rb_DWG.Checked = True)
        AddHandler dialog.BtStop.VisibleChanged, Sub()
                                                     ' When Stop appears as the job starts, its click is
                                                     ' posted with Later; the first drawing gets MOK. and
                                                     ' the second keeps an empty status.
                                                     If dialog.BtStop.Visible Then Cad.Later(Sub() dialog.BtStop.PerformClick())
                                                 End Sub
        Cad.Click(dialog.Start)
        Assert.Equal({"1 " & a & " MOK.", "2 " & b & " "}, Cad.Rows(dialog))
    End Sub

    <Fact>
    Public Sub FramesAreNumberedInColumnsOrInRows()
        Dim records As New List(Of String) From {"LAYOUT|Model|0"}
        For n = 0 To 3
            ' The frames for n = 0 to 3 sit at 0,0, 500,0, 0,400 and 500,400, and frame n's line
            ' ends at x + 20 + n*10, so its length names the frame.
            Dim x = (n Mod 2) * 500, y = (n \ 2) * 400
            records.Add(Cad.Frame(x, y, x + 420, y + 297))
            records.Add(String.Format("LINE|DETAIL|256|{0},{1}|{2},{1}", x + 10, y + 10, x + 20 + n * 10))
        Next
        Cad.Open(Cad.Drawing(Path.Combine(folder, "a.dwg"), records.ToArray()))
        Dim dialog = Cad.SmPlot()
        Cad.Ui(Sub() dialog.RB_W.Checked = True)
        SplitThisDrawing(dialog)
        Assert.Contains("LINE|DETAIL|256|10,10|20,10", Content("a_2.dwg"))
        Cad.Ui(Sub() dialog.RB_Z.Checked = True)
        Cad.Click(dialog.Start)
        Assert.Contains("LINE|DETAIL|256|10,10|50,10", Content("a_2.dwg"))
    End Sub

    <Fact>
    Public Sub StartRefusesAMissingPlotterStylePaperSizeOrFolder()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        Cad.Ui(Sub() dialog.ThisDWG.Checked = True)
        For Each box In {dialog.Cbb_plottor, dialog.Cbb_PlotStyle, dialog.Cbb_Size}
            ' Each box is emptied in turn, Start is clicked, and the box is restored, so each
            ' click meets only one missing choice; the last click lacks only the save folder.
            Cad.Ui(Sub() box.SelectedIndex = -1)
            Cad.Click(dialog.Start)
            Cad.Ui(Sub() box.SelectedIndex = 0)
        Next
        Cad.Click(dialog.Start)
        Assert.Equal({"请先选择打印机！", "请先选择打印样式！", "请先选择输出图幅！", "请先指定存储的文件夹！"}, Cad.Messages)
        ' Four messages arrive, in that order, and no job ran: IsDoing is False and no marks were
        ' added.
        Assert.False(vallatro_seperate.IsDoing)
        Assert.Empty(Cad.Marks())
    End Sub

    <Fact>
    Public Sub TheOtherVersionsDialogRefusesADriveRootMarksADrawingItCannotOpenAndPlotsPng()
        Cad.Open(ThreeFrames("a.dwg"))
        Cad.Ui(Sub() Call New DWG_seperate_space.vallatro_Form1().doitCommand())
        Dim dialog = DirectCast(DWG_seperate_space.vallatro_seperate.Maindlg, DWG_seperate_space.vallatro_Form1)
        ' A drive root picked for Add_dir is refused with a single message.
        Cad.Answers.Enqueue("C:\")
        Cad.Click(dialog.Add_dir)
        Assert.Equal(1, Cad.Messages.Count)
        Assert.StartsWith("处理整个逻辑盘中所有文件", Cad.Messages(0))
        Dim b = ThreeFrames("b.dwg"), gone = ThreeFrames("c.dwg")
        Cad.Answers.Enqueue("""" & b & """ """ & gone & """")
        Cad.Click(dialog.Add_DWG)
        System.IO.File.Delete(gone)
        SaveTo(dialog.AssignDir)
        Cad.Ui(Sub() dialog.rb_DWG.Checked = True)
        Cad.Click(dialog.Start)
        ' This version's status has only a model part, and the deleted file gets MError.
        Assert.Equal({"1 " & b & " MOK.", "2 " & gone & " MError."}, Cad.Rows(dialog))
        Assert.Equal({"b_1.dwg", "b_2.dwg", "b_3.dwg"}, Written())
        Cad.Ui(Sub()
                   dialog.ThisDWG.Checked = True
                   dialog.rb_PDF.Checked = True
                   ' PNG is checked last and becomes the output type, as the device line of
                   ' a_1.PNG shows, and its plotter is picked.
                   dialog.rb_PNG.Checked = True
                   dialog.Cbb_plottor.SelectedIndex = 0
               End Sub)
        Cad.Click(dialog.Start)
        Assert.Equal("Device: PublishToWeb PNG.pc3", System.IO.File.ReadAllLines(Path.Combine(saveFolder, "a_1.PNG"))(0))
        Assert.Equal(3, DWG_seperate_space.vallatro_seperate.oIdC_MarkSquar.Count)
    End Sub

    <Fact>
    Public Sub AClickOnTheDialogErasesTheMarksUnlessAJobRuns()
        Cad.Open(ThreeFrames("a.dwg"))
        Dim dialog = Cad.SmPlot()
        Cad.Answers.Enqueue(ThreeFrames("b.dwg"))
        Cad.Click(dialog.Add_DWG)
        SaveTo(dialog.AssignDir)
        Cad.Click(dialog.Start)
        Cad.Command("FG")
        Dim marks = Cad.Ui(Function() Enumerable.Range(0, vallatro_seperate.oIdC_MarkSquar.Count).Select(Function(i) vallatro_seperate.oIdC_MarkSquar(i)).ToArray())
        ' OnMouseClick is protected, so it is invoked through reflection to stand for a click on
        ' the dialog's surface.
        Dim clickDialog As Action = Sub() GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        ' IsDoing is set from the test thread; while it is True, the click keeps all three marks.
        vallatro_seperate.IsDoing = True
        Cad.Ui(clickDialog)
        vallatro_seperate.IsDoing = False
        Assert.Equal(3, vallatro_seperate.oIdC_MarkSquar.Count)
        Cad.Ui(clickDialog)
        Assert.Equal(0, vallatro_seperate.oIdC_MarkSquar.Count)
        ' After the second click the list is empty and every saved id throws on GetObject, so the
        ' marks were erased, not just dropped from the list.
        Assert.All(marks, Sub(id) Assert.Throws(Of InvalidOperationException)(Sub() id.GetObject(OpenMode.ForRead)))
    End Sub
End Class
