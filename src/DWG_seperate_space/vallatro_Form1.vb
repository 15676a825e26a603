' Runs a modeless AutoCAD dialog, opened by the SmPlot command, that gathers DWG files into a
' grid. Files can be picked one by one or found by scanning folders recursively. For each file it
' opens the drawing, switches to model space and/or each paper-space layout, zooms to extents, and
' passes the view to DoJob with the chosen plotter, media, plot style and separation mode. The
' list lives in parallel state: DWGfilenames and FILE_total mirror the grid rows, and DWGSubDir
' keeps each file's folder relative to its chosen root so the output mirrors the source tree under
' path_save. Plotter, media and style lists are rebuilt from the plot configuration manager
' whenever the output type or plotter changes, and the last choices go through writeRegStr and
' come back through readRegStr.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports AcadBase = Autodesk.AutoCAD
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace DWG_seperate_space
Public Class vallatro_Form1
    ''' <summary>
    ''' Number of files added so far, which is also the highest used index of DWGfilenames because
    ''' filling starts at 1. Grid row FILE_total - 1 shows the same file. Only ClearList resets it.
    ''' </summary>
    Private FILE_total As Integer
    ''' <summary>
    ''' Indices 0..1024, filled from 1 up to FILE_total by add_a_file and add_a_fileByDir alike.
    ''' </summary>
    Private DWGfilenames(1024) As String
    ''' <summary>
    ''' Written at index FILE_total - 1, which is the grid row index, because Start_Click reads it
    ''' by row. Only add_a_fileByDir writes it, so files picked individually get no sub-folder and
    ''' are written straight into path_save.
    ''' </summary>
    Private DWGSubDir(1024) As String
    ''' <summary>
    ''' Root folders already scanned, used from index 1 so Add_dir_Click can refuse the same folder
    ''' twice.
    ''' </summary>
    Private DWGMainDir(256) As String
    ''' <summary>
    ''' Chooses the language of the progress title shown while folders are scanned.
    ''' </summary>
    Private Chinese_version As Boolean
    ''' <summary>
    ''' Set by BtStop_Click and tested before each grid row in Start_Click, so a stop takes effect
    ''' between files, never in the middle of one.
    ''' </summary>
    Private StopClicked As Boolean
    Private DestDir As String
    Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent 调用后添加任何初始化。
    End Sub
#Region "Required COMMAND"
    ''' <summary>
    ''' The Session flag runs the command in application context, which Start_Click needs because it
    ''' opens, switches and closes documents.
    ''' </summary>
    <CommandMethod("SmPlot", CommandFlags.Session)> _
    Public Sub doitCommand()
        ' Maindlg holds the single form instance: the command reuses it while it exists, and the
        ' Disposed handler clears it so the next call builds a new one.
        If Maindlg Is Nothing Then Maindlg = New vallatro_Form1
        Maindlg.Show()
    End Sub
#End Region
    ''' <summary>
    ''' Clearing the shared reference here is what lets SmPlot create a fresh form after this one
    ''' has been closed and disposed.
    ''' </summary>
    Private Sub vallatro_Form1_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Maindlg = Nothing
    End Sub

    Private Sub vallatro_Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The item order fixes the index meanings used by Cbb_Seperate_SelectedIndexChanged,
        ' LayerBlockSet_Click and DoJob's k: 0 automatic frame detection, 1 polylines on a set
        ' layer, 2 frame blocks.
        Cbb_Seperate.Items.Add("智能判断图框")
        Cbb_Seperate.Items.Add("特定图层多段线")
        Cbb_Seperate.Items.Add("根据图框图块")
        LayerName = readRegStr("LayerName")
        ' Setting the index raises Cbb_Seperate_SelectedIndexChanged, which hides the layer/block
        ' button for mode 0.
        Cbb_Seperate.SelectedIndex = 0
        Start.Enabled = False

        '设置默认的设备

        ListPloters()
        ' Must follow ListPloters, because ListPaperSize reads the plotter already selected in
        ' Cbb_plottor.
        ListPaperSize()
        ListPlotStyle()
    End Sub

    ''' <summary>
    ''' Linear search over indices 1..FILE_total. Only add_a_file calls it, so add_a_fileByDir can
    ''' list a path that is already present.
    ''' </summary>
    Function isInfilesArray(ByVal tmp As String) As Boolean
        Err.Clear()
        On Error Resume Next
        Dim i As Integer
        For i = 1 To FILE_total
            If DWGfilenames(i) = tmp Then
                isInfilesArray = True
                Exit Function
            End If
        Next
        isInfilesArray = False
    End Function
    ''' <summary>
    ''' Adds every .dwg in fd through add_a_fileByDir, keeping SelectedFd as the root for relative
    ''' sub-folders, then recurses into each subfolder. The counter n is passed by reference through
    ''' the whole recursion, so one chosen root yields at most 1024 files.
    ''' </summary>
    Sub ListAFolder(ByVal SelectedFd As String, ByVal fd As String, ByRef n As Integer)
        Err.Clear()
        On Error Resume Next
        Dim folder, fso As Object
        Dim FileExt As String

        ' A bare drive such as "C:" or "C:\" is refused.
        If Len(fd.TrimEnd("\"c)) = 2 Then
            Maindlg.topmost = False
            MsgBox("处理整个逻辑盘中所有文件，将可能耗费极长时间，暂不建议！" + vbCrLf + vbCrLf + "请重新选择下一层文件夹.")
            Maindlg.topmost = True
            Exit Sub
        End If
        ' The Scripting runtime's FileSystemObject is used through late binding, so its members
        ' are resolved only at run time.
        fso = CreateObject("Scripting.FileSystemObject")
        Dim file_item, FD_item As Object

        folder = fso.GetFolder(fd)
        For Each file_item In folder.Files
            ' The extension is the text after the last dot, lowercased: "Plan.A.DWG" gives "dwg".
            ' A name without a dot makes InStrRev return 0, so the whole name is compared.
            FileExt = LCase(Strings.Right(file_item.name, Len(file_item.name) - InStrRev(file_item.name, ".")))
            If FileExt = "dwg" Then
                add_a_fileByDir(file_item.path, SelectedFd)
                n = n + 1
                ' This leaves only the current level. Each caller's loop checks n again before
                ' entering the next subfolder.
                If n >= 1024 Then
                    Exit Sub
                End If
            End If
        Next
        For Each FD_item In folder.SubFolders
            Err.Clear()
            ' From here on, an error while walking subfolders jumps to the label at the end, which
            ' abandons this folder, including its refresh.
            On Error GoTo 100
            If Chinese_version Then
                Me.Text = "正在搜索 >>> " & FD_item.path
            Else
                Me.Text = "Searching >>> " & FD_item.path
            End If
            If n >= 1024 Then Exit Sub
            ListAFolder(SelectedFd, FD_item.path, n)
        Next
        DataGridView1.Refresh()
        Me.Refresh()
        fso = Nothing
        folder = Nothing
        FD_item = Nothing
        file_item = Nothing
        Exit Sub
100:
    End Sub

    ''' <summary>
    ''' Builds the path one level at a time: "D:\Out\B" splits into "D:", "Out" and "B", and "D:\",
    ''' "D:\Out\" and "D:\Out\B\" are created in turn if missing. Errors are swallowed, so failure
    ''' shows only through Err.Number at the end.
    ''' </summary>
    Public Function CreateDir(ByVal strPath As String) As Boolean
        On Error Resume Next
        Dim strDir As Object
        ' Refuses names with neither a backslash nor a colon, such as a bare "Out".
        If InStr(strPath, "\") <= 0 And InStr(strPath, ":") <= 0 Then
            CreateDir = False
            Exit Function
        End If
        Dim MyPath As Object
        Dim FSO As Object
        Dim i As Object
        Dim j As Object
        FSO = CreateObject("Scripting.FileSystemObject")
        If FSO Is Nothing Then
            CreateDir = True
            Exit Function '此时退出函数
        End If

        If FSO.FolderExists(strPath) Then
            CreateDir = True
            Exit Function
        End If

        strDir = Split(strPath, "\") '把路径分割成数组
        j = UBound(strDir) '数组上边界值
        MyPath = ""
        For i = 0 To j '循环创建目录
            MyPath = MyPath & strDir(i) & "\"
            If Not FSO.FolderExists(MyPath) Then FSO.CreateFolder(MyPath)
        Next
        FSO = Nothing
        If Err.Number = 0 Then
            CreateDir = True
        Else
            CreateDir = False
        End If
    End Function


    ''' <summary>
    ''' Each chosen file goes through add_a_file, which drops duplicates and enforces the limit.
    ''' RowCount above 1 is the test this form uses everywhere for a non-empty list, and Start is
    ''' enabled only when a save folder is also set.
    ''' </summary>
    Private Sub Add_DWG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_DWG.Click
        Err.Clear()
        On Error Resume Next
        OpenFileDialog1.Filter = "AutoCAD DWG (*.dwg)|*.dwg"
        OpenFileDialog1.FilterIndex = 0
        OpenFileDialog1.DefaultExt = ".dwg"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "Please select AutoCAD dwg files(one or more)"
        OpenFileDialog1.Multiselect = True
        OpenFileDialog1.ShowDialog()
        Dim i As Integer
        Dim fns As String() = OpenFileDialog1.FileNames()
        ' Cancelling the dialog leaves FileNames empty, which ends the handler here.
        If fns.Length = 0 Then
            DataGridView1.Refresh()
            Exit Sub
        End If
        For i = 0 To fns.Length
            add_a_file(fns(i))
        Next
        DataGridView1.Refresh()
        If DataGridView1.RowCount > 1 And path_save.Text <> "" Then
            Start.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' The Static flag survives between calls: once the limit notice has been shown, every later
    ''' call returns at once for the life of this form, even after ClearList.
    ''' </summary>
    Private Sub add_a_file(ByVal fn As String)
        Static max_number_Notice As Boolean
        Err.Clear()
        On Error Resume Next
        If max_number_Notice Then Exit Sub
        If FILE_total > 1024 Then
            Maindlg.topmost = False
            MsgBox("Too more files selected.")
            Maindlg.topmost = True
            max_number_Notice = True
            Exit Sub
        End If
        If isInfilesArray(fn) Then Exit Sub
        If fn <> "" Then
            FILE_total = FILE_total + 1
            DWGfilenames(FILE_total) = fn
            DataGridView1.Rows.Add()
            ' Cell 0 gets the 1-based sequence number and cell 1 the full path, in row FILE_total
            ' - 1.
            DataGridView1.Rows(FILE_total - 1).Cells(0).Value = FILE_total
            DataGridView1.Rows(FILE_total - 1).Cells(1).Value = fn
        End If
    End Sub
    ''' <summary>
    ''' Appends like add_a_file but with no duplicate check and no notice. It also records the
    ''' file's folder relative to the root fd.
    ''' </summary>
    Private Sub add_a_fileByDir(ByVal fn As String, ByVal fd As String)
        Err.Clear()
        On Error Resume Next
        Dim MainDir As String, FileDir As String
        If FILE_total > 1024 Then
            Exit Sub
        End If
        If fn <> "" Then
            FILE_total = FILE_total + 1
            DWGfilenames(FILE_total) = fn
            DataGridView1.Rows.Add()
            DataGridView1.Rows(FILE_total - 1).Cells(0).Value = FILE_total
            DataGridView1.Rows(FILE_total - 1).Cells(1).Value = fn
            ' Keeps the path up to and including the last backslash, so the folder part ends with
            ' "\".
            FileDir = Strings.Left(fn, InStrRev(fn, "\"))
            MainDir = fd + "\"
            ' Relative part of the file's folder. Example: chosen folder C:\A and file
            ' C:\A\B\x.dwg give FileDir "C:\A\B\" and MainDir "C:\A\", so SubDir is "B\".
            Dim SubDir As String = Strings.Right(FileDir, Len(FileDir) - Len(MainDir))
            DWGSubDir(FILE_total - 1) = SubDir
        End If
    End Sub

    ''' <summary>
    ''' nDir is Static and counts roots added. The duplicate test scans DWGMainDir(1..nDir+1). After
    ''' 256 roots it wraps to 0, so later roots overwrite from index 1. ClearList empties the array
    ''' but does not reset nDir.
    ''' </summary>
    Private Sub Add_dir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_dir.Click
        Static nDir As Integer
        On Error GoTo 100
        Dim path As String
        Dim fbd As New FolderBrowserDialog
        fbd.ShowNewFolderButton = False
        fbd.Description = "Select a path:"

        If (fbd.ShowDialog() = DialogResult.OK) Then
            path = fbd.SelectedPath
            If path = "" Then
                Maindlg.topmost = False
                MsgBox("Path not selected... ")
                Maindlg.topmost = True
                Exit Sub
            End If
        Else
            Maindlg.topmost = False
            MsgBox("Path not selected...")
            Maindlg.topmost = True
            Exit Sub
        End If

        '查找同一路径中是否已经添加过
        Dim i As Integer
        For i = 1 To nDir + 1
            If path = DWGMainDir(i) Then
                Maindlg.topmost = False
                MsgBox("该文件夹已选中！")
                Maindlg.topmost = True
                Exit Sub
            End If
        Next
        DWGMainDir(nDir + 1) = path
        nDir = nDir + 1
        If nDir > 255 Then
            nDir = 0
        End If
        Dim oldtitle As String = Me.Text
        Dim n As Integer
        ' n starts at 0 for each chosen root, so the 1024 cap in ListAFolder applies per root, not
        ' to the whole list.
        ListAFolder(path, path, n)
        ' ListAFolder overwrites the title with the folder being searched, so the saved title is
        ' put back here.
        Me.Text = oldtitle
        If DataGridView1.RowCount > 1 And path_save.Text <> "" Then
            Start.Enabled = True
        End If
        Exit Sub
100:
        DataGridView1.Refresh()
    End Sub


    ''' <summary>
    ''' Empties the grid and all three arrays and resets FILE_total. The Static counters inside
    ''' Add_dir_Click and add_a_file are left as they are.
    ''' </summary>
    Private Sub ClearList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearList.Click
        Err.Clear()
        On Error Resume Next
        DataGridView1.Rows.Clear()
        Dim i As Integer
        For i = LBound(DWGfilenames) To UBound(DWGfilenames)
            DWGfilenames(i) = ""
            DWGSubDir(i) = ""
        Next
        For i = LBound(DWGMainDir) To UBound(DWGMainDir)
            DWGMainDir(i) = ""
        Next
        FILE_total = 0
        Start.Enabled = False
    End Sub

    ''' <summary>
    ''' A trailing backslash is added because Start_Click builds output folders by plain
    ''' concatenation: "D:\Out\" &amp; "B\" gives "D:\Out\B\".
    ''' </summary>
    Private Sub AssignDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignDir.Click
        Err.Clear()
        On Error Resume Next
        Dim oFolder As New FolderBrowserDialog
        oFolder.Description = "选择用于保存的文件夹:"
        ' Browsing starts at the folder saved under "LastPath" by an earlier run of this handler.
        oFolder.SelectedPath = readRegStr("LastPath")
        oFolder.ShowNewFolderButton = True
        Dim path As Object
        If (oFolder.ShowDialog() = DialogResult.OK) Then
            path = oFolder.SelectedPath
            If path = "" Then
                Maindlg.topmost = False
                MsgBox("Path not selected...")
                Maindlg.topmost = True
                Exit Sub
            End If
        Else
            Maindlg.topmost = False
            MsgBox("Path not selected... Exiting!!")
            Maindlg.topmost = True
            Exit Sub
        End If
        If path <> "" Then
        Else
            Maindlg.topmost = False
            MsgBox("Sorry! No folder to restore files is assigned!")
            Maindlg.topmost = True
        End If
        If Strings.Right(path, 1) <> "\" Then
            path = path & "\"
        End If
        If path <> "" Then
            path_save.Text = path
        End If
        DestDir = path
        writeRegStr("LastPath", path)

        If DataGridView1.RowCount > 1 Then
            Start.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Each radio button selects devices by name. PDF takes names containing "PDF" (case-sensitive)
    ''' but not "ADOBE" (any case). DWF, JPG and PNG match by substring. Real takes names containing
    ''' none of PDF, DWF, JPG, PNG, TIFF, TGA or BMP. And binds tighter than Or, so each "... And
    ''' rb_X.Checked" group is a separate alternative.
    ''' </summary>
    Private Sub ListPloters()
        Err.Clear()
        On Error Resume Next
        Cbb_plottor.Items.Clear()
        Dim piCol As Autodesk.AutoCAD.PlottingServices.PlotConfigInfoCollection = _
                Autodesk.AutoCAD.PlottingServices.PlotConfigManager.Devices
        Dim i As Integer, nCount As Integer = piCol.Count
        For i = 0 To nCount
            If InStr(piCol.Item(i).DeviceName, "PDF") > 0 And InStr(piCol.Item(i).DeviceName.ToUpper, "ADOBE") <= 0 And rb_PDF.Checked Or InStr(piCol.Item(i).DeviceName, "DWF") > 0 And rb_DWF.Checked Or InStr(piCol.Item(i).DeviceName, "JPG") > 0 And rb_JPG.Checked Or InStr(piCol.Item(i).DeviceName, "PNG") > 0 And rb_PNG.Checked Or InStr(piCol.Item(i).DeviceName, "PDF") = 0 And InStr(piCol.Item(i).DeviceName, "DWF") = 0 And InStr(piCol.Item(i).DeviceName, "JPG") = 0 And InStr(piCol.Item(i).DeviceName, "PNG") = 0 And InStr(piCol.Item(i).DeviceName, "TIFF") = 0 And InStr(piCol.Item(i).DeviceName, "TGA") = 0 And InStr(piCol.Item(i).DeviceName, "BMP") = 0 And rb_Real.Checked Then
                Cbb_plottor.Items.Add(piCol.Item(i).DeviceName)
            End If
        Next
        Dim plottor_last As String = readRegStr("plottor")
        If plottor_last <> "" Then
            ' FindString picks the first item starting with the saved text, ignoring case, or -1
            ' when none does. Setting the index raises Cbb_plottor_SelectedIndexChanged, which
            ' lists the media again.
            Cbb_plottor.SelectedIndex = Cbb_plottor.FindString(plottor_last)
        Else

            Cbb_plottor.SelectedIndex = 0

        End If
        Cbb_plottor.Refresh()
    End Sub

    ''' <summary>
    ''' Makes the selected plotter the current configuration and stores its canonical media names in
    ''' CanonicalMedlist. The localized names are added in the same order, so a Cbb_Size index is
    ''' also a CanonicalMedlist index; Start_Click relies on this to turn the selection into a
    ''' canonical name.
    ''' </summary>
    Private Sub ListPaperSize()
        Err.Clear()
        On Error Resume Next
        Cbb_Size.Items.Clear()
        If Cbb_plottor.Items.Count = 0 Then Exit Sub
        Autodesk.AutoCAD.PlottingServices.PlotConfigManager.SetCurrentConfig(Cbb_plottor.SelectedItem.ToString())
        Dim pc As Autodesk.AutoCAD.PlottingServices.PlotConfig
        pc = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.CurrentConfig
        CanonicalMedlist = pc.CanonicalMediaNames
        Dim i As Integer
        For i = 0 To CanonicalMedlist.Count - 1
            Cbb_Size.Items.Add(pc.GetLocalMediaName(CanonicalMedlist.Item(i)))
        Next
        Dim plotsize_last As String = readRegStr("plotsize")
        If plotsize_last <> "" Then
            Cbb_Size.SelectedIndex = Cbb_Size.FindString(plotsize_last)
        Else
            ' With nothing saved, the first size whose localized name starts with "A1" is
            ' selected, if any.
            Cbb_Size.SelectedIndex = Cbb_Size.FindString("A1")
        End If

        Cbb_Size.Refresh()
    End Sub

    ''' <summary>
    ''' Lists only colour-dependent plot styles. Each full path is cut back to its file name, so
    ''' "...\monochrome.ctb" becomes "monochrome.ctb". The default "mono" matches such a name by
    ''' prefix.
    ''' </summary>
    Private Sub ListPlotStyle()
        Dim i As Integer
        Err.Clear()
        On Error Resume Next
        Cbb_PlotStyle.Items.Clear()
        Dim plotstylesList As Specialized.StringCollection = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.ColorDependentPlotStyles
        Dim strPlotStyle As String
        For i = 0 To plotstylesList.Count - 1
            strPlotStyle = plotstylesList.Item(i).ToString
            strPlotStyle = Strings.Right(strPlotStyle, Len(strPlotStyle) - InStrRev(strPlotStyle, "\"))
            Cbb_PlotStyle.Items.Add(strPlotStyle)
        Next
        Dim PlotStyle_last As String
        PlotStyle_last = readRegStr("plotstyle")
        If PlotStyle_last <> "" Then
            Cbb_PlotStyle.SelectedIndex = Cbb_PlotStyle.FindString(PlotStyle_last)
        Else
            Cbb_PlotStyle.SelectedIndex = Cbb_PlotStyle.FindString("mono")
        End If
    End Sub

    Private Sub Cbb_plottor_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cbb_plottor.SelectedIndexChanged
        ' Runs both on user changes and when ListPloters sets the index, so media always belong to
        ' the current plotter.
        ListPaperSize()
    End Sub

    Private Sub rb_PDF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_PDF.CheckedChanged
        ' CheckedChanged fires for the button being cleared as well as the one being checked, so
        ' the list is rebuilt twice per switch; the final result reflects the checked button.
        ListPloters()
    End Sub

    Private Sub rb_DWF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_DWF.CheckedChanged
        ListPloters()
    End Sub

    Private Sub rb_JPG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_JPG.CheckedChanged
        ListPloters()
    End Sub

    Private Sub vallatro_Form1_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        ' Restores the full opacity that Start_Click lowers to 0.5 while a run is in progress.
        Me.Opacity = 1
        eraseMarkSquar()
    End Sub

    Private Sub vallatro_Form1_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Width has a floor of 720 and height is fixed at 550. The grid leaves 285 pixels of the
        ' width for the options, and the logo sits at 585 when the width is 720, moving right as
        ' the form widens.
        If Me.Width < 720 Then Me.Width = 720
        If Me.Height <> 550 Then Me.Height = 550

        DataGridView1.Width = Width - 28 - 257
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridView1.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        DataGridView1.Refresh()
        WebBrowser1.Width = Me.Width
        Label_Logo.Left = Me.Width - 720 + 585
        path_save.Width = DataGridView1.Width
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    End Sub

    ''' <summary>
    ''' Checks output settings, saves them, then either runs DoJob once on the active drawing
    ''' (ThisDWG) or walks the grid. In the grid walk, each file is opened, processed in model space
    ''' and/or every layout, and closed without saving, with a status written into cell 2.
    ''' </summary>
    Private Sub Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Start.Click
        Err.Clear()
        On Error Resume Next
        If DLL_Expired() Then
            MsgBox("必须升级才能继续运行。")

            Exit Sub
        End If
        IsDoing = True
        StopClicked = False
        Dim nt As Integer
        ' Plotter, style and size matter only for plotted output, so DWG output skips their
        ' checks.
        If Not rb_DWG.Checked Then
            If Cbb_plottor.GetItemText(Cbb_plottor.SelectedItem) = "" Then
                Maindlg.topmost = False
                MsgBox("请先选择打印机！")
                Maindlg.topmost = True
                IsDoing = False
                Exit Sub
            End If
            If Cbb_PlotStyle.GetItemText(Cbb_PlotStyle.SelectedItem) = "" Then
                Maindlg.topmost = False
                MsgBox("请先选择打印样式！")
                Maindlg.topmost = True
                IsDoing = False
                Exit Sub
            End If
            If Cbb_Size.GetItemText(Cbb_Size.SelectedItem) = "" Then
                Maindlg.topmost = False
                MsgBox("请先选择输出图幅！")
                Maindlg.topmost = True
                IsDoing = False
                Exit Sub
            End If
        End If
        If path_save.Text = "" Then
            Maindlg.topmost = False
            MsgBox("请先指定存储的文件夹！")
            Maindlg.topmost = True
            IsDoing = False
            Exit Sub
        End If
        Me.Opacity = 0.5
        Start.Cursor = Cursors.WaitCursor
        ' The radio buttons are tested in order and the last checked one wins. PDF is the
        ' fallback.
        Dim plottertype As String = "PDF"
        If rb_PDF.Checked Then plottertype = "PDF"
        If rb_DWF.Checked Then plottertype = "DWF"
        If rb_JPG.Checked Then plottertype = "JPG"
        If rb_PNG.Checked Then plottertype = "PNG"
        If rb_Real.Checked Then plottertype = "REAL"
        If rb_DWG.Checked Then plottertype = "DWG"

        Dim plottor As String
        plottor = Cbb_plottor.GetItemText(Cbb_plottor.SelectedItem)
        Dim PlotStyle As String
        PlotStyle = Cbb_PlotStyle.GetItemText(Cbb_PlotStyle.SelectedItem)
        Dim Papersize_s As String
        Papersize_s = Cbb_Size.GetItemText(Cbb_Size.SelectedItem)
        Dim sizeindex As Integer
        sizeindex = Cbb_Size.SelectedIndex
        Dim PaperSize As String
        ' Uses the same index into CanonicalMedlist because ListPaperSize filled both in the same
        ' order.
        PaperSize = CanonicalMedlist.Item(sizeindex)
        writeRegStr("plottor", plottor)
        writeRegStr("plotstyle", PlotStyle)
        writeRegStr("plotsize", Papersize_s)
        Dim k As Integer
        k = Cbb_Seperate.SelectedIndex
        Dim ACADdoc As Document
        Dim succeeded As Boolean
        ' The active drawing is processed in its current space, and output goes straight into
        ' path_save with no sub-folder.
        If ThisDWG.Checked Then
            ACADdoc = AcadBase.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            Dim DWG_Name As String = AskDwgNameWithNoPath()
            Dim acLckDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = ACADdoc.LockDocument()
            Using acLckDoc
                ' When a layout rather than the model tab is current, its paper space is made
                ' active before zooming to extents.
                If Not ACADdoc.Database.TileMode Then
                    ACADdoc.Editor.SwitchToPaperSpace()
                End If
                AcadBase.ApplicationServices.Application.AcadApplication.ZoomExtents()
                If DWG_Expired() Then
                    IsDoing = False
                    MsgBox("软件必须升级方可运行。")
                    Exit Sub
                End If
                succeeded = DoJob(k, plottertype, path_save.Text, plottor, PaperSize, PlotStyle, RB_Z.Checked, DWG_Name)
            End Using
        Else
            ' BtStop takes Start's exact place and size for the length of the batch.
            Start.Visible = False
            BtStop.Top = Start.Top
            BtStop.Width = Start.Width
            BtStop.Left = Start.Left
            BtStop.Height = Start.Height
            BtStop.Visible = True
            Dim filename As String
            Dim DestDir_tt As String
            For nt = 0 To DataGridView1.RowCount - 1
                If StopClicked Then Exit For
                filename = Trim(DataGridView1.Rows(nt).Cells(1).Value)
                ' Each file's output goes to the save folder plus that file's relative sub-folder,
                ' which is created first.
                DestDir_tt = path_save.Text & DWGSubDir(nt)
                succeeded = CreateDir(DestDir_tt)
                If filename <> "" Then
                    ' Rows that already carry a status are skipped, so running again after a stop
                    ' goes on with rows not yet attempted.
                    If DataGridView1.Rows(nt).Cells(2).Value = "" Then
                        Err.Clear()
                        ' Open makes the drawing active. LayoutList reads MdiActiveDocument, so it
                        ' must run after this call.
                        ACADdoc = AcadBase.ApplicationServices.Application.DocumentManager.Open(filename, False)
                        ' A drawing that cannot be opened gets the failure status of each space asked
                        ' for; the job must not run on the drawing that stays active.
                        If Err.Number <> 0 Then
                            ' Examples: with both spaces chosen the status is "MError.PError";
                            ' with model space only it is "MError."; with paper space only it is
                            ' "PError".
                            DataGridView1.Rows(nt).Cells(2).Value = If(RB_PS.Checked, "", "MError.") & If(RB_ms.Checked, "", "PError")
                            Continue For
                        End If
                        Dim paperSpaceOK As Boolean = False
                        Dim DWG_Name As String = AskDwgNameWithNoPath()
                        Dim LayoutLists As Specialized.StringCollection
                        LayoutLists = LayoutList()
                        Dim acLckDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = ACADdoc.LockDocument()
                        Using acLckDoc
                            If DWG_Expired() Then
                                IsDoing = False
                                MsgBox("软件必须升级方可运行。")
                                Exit Sub
                            End If

                            If RB_ms.Checked Or rb_both.Checked Then
                                '如果模型空间
                                AcadBase.ApplicationServices.Application.SetSystemVariable("TILEMODE", 1)
                                AcadBase.ApplicationServices.Application.AcadApplication.ZoomExtents()
                                If DoJob(k, plottertype, DestDir_tt, plottor, PaperSize, PlotStyle, RB_Z.Checked, DWG_Name) Then
                                    DataGridView1.Rows(nt).Cells(2).Value = "MOK."
                                Else
                                    DataGridView1.Rows(nt).Cells(2).Value = "MError."
                                End If
                            End If

                            If RB_PS.Checked Or rb_both.Checked Then
                                Dim j As Integer
                                For j = 0 To LayoutLists.Count - 1
                                    ' Each non-model layout is made current and its paper space
                                    ' activated in turn. Each output name gets "_" and the layout
                                    ' name appended to the drawing name.
                                    AcadBase.DatabaseServices.LayoutManager.Current.CurrentLayout = LayoutLists(j)
                                    ACADdoc.Editor.SwitchToPaperSpace()
                                    AcadBase.ApplicationServices.Application.AcadApplication.ZoomExtents()
                                    ' Or does not short-circuit, so DoJob runs for every layout
                                    ' even after one has succeeded. The flag is true if any layout
                                    ' succeeded.
                                    paperSpaceOK = paperSpaceOK Or DoJob(k, plottertype, DestDir_tt, plottor, PaperSize, PlotStyle, RB_Z.Checked, DWG_Name & "_" & LayoutLists.Item(j))
                                Next
                                If paperSpaceOK Then
                                    ' Appended to any model-space result, giving for example
                                    ' "MOK.POK" when both spaces succeed.
                                    DataGridView1.Rows(nt).Cells(2).Value += "POK"
                                Else
                                    DataGridView1.Rows(nt).Cells(2).Value += "PError"
                                End If
                            End If
                            ' Closing without saving throws away the TILEMODE, layout and zoom
                            ' changes made above, leaving the source file as it was.
                            ACADdoc.CloseAndDiscard()
                        End Using
                    End If
                End If
            Next
            oIdC_MarkSquar = New ObjectIdCollection
            Start.Visible = True
            BtStop.Visible = False
        End If
        Start.Cursor = Cursors.Arrow
        Me.Opacity = 1
        Me.Activate()
        ' The completion message goes to whichever drawing is active once the loop ends.
        Dim ed As Editor = _
           AcadBase.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        ed.WriteMessage("完成")
        ed.WriteMessage(vbCrLf)
        IsDoing = False

    End Sub

    ''' <summary>
    ''' In current-drawing mode the list controls are disabled and only one space option remains,
    ''' relabelled as the current space. Start is enabled without a list, but Start_Click still
    ''' requires a save folder.
    ''' </summary>
    Private Sub ThisDWG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThisDWG.CheckedChanged
        If ThisDWG.Checked Then
            Add_DWG.Enabled = False
            Add_dir.Enabled = False
            ClearList.Enabled = False
            Start.Enabled = True
            RB_ms.Text = "当前空间"
            RB_PS.Visible = False
            rb_both.Visible = False

        Else
            Add_DWG.Enabled = True
            Add_dir.Enabled = True
            ClearList.Enabled = True
            ' Leaving this mode disables Start again only when the list is empty.
            If DataGridView1.RowCount < 2 Then Start.Enabled = False
            RB_ms.Text = "模型空间"
            RB_PS.Visible = True
            rb_both.Visible = True
        End If
    End Sub

    Private Sub rb_DWG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_DWG.CheckedChanged
        ' DWG output does not use plotter, media or style, so those fields and their labels are
        ' hidden.
        If rb_DWG.Checked Then
            Cbb_plottor.Visible = False
            Cbb_Size.Visible = False
            Cbb_PlotStyle.Visible = False
            Label2.Visible = False
            Label3.Visible = False
            Label4.Visible = False
        Else
            Cbb_plottor.Visible = True
            Cbb_Size.Visible = True
            Cbb_PlotStyle.Visible = True
            Label2.Visible = True
            Label3.Visible = True
            Label4.Visible = True
        End If
    End Sub

    Private Sub rb_Real_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_Real.CheckedChanged
        If rb_Real.Checked Then
            ' The label switches between real and virtual printer, and the device list is rebuilt
            ' under the new filter.
            Label2.Text = "真实打印机："
        Else
            Label2.Text = "虚拟打印机："
        End If
        ListPloters()
    End Sub
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Opacity = 1
        eraseMarkSquar()
    End Sub

    Private Sub PictureBox1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Half opacity is the same level Start_Click uses while running. A single click restores
        ' full opacity.
        Me.Opacity = 0.5
    End Sub

    Private Sub Cbb_Seperate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cbb_Seperate.SelectedIndexChanged
        ' Mode 0 needs no settings, so the button is hidden and the combo widened. Mode 1 focuses
        ' the button when no layer is stored. Mode 2 calls ReadBlockNames only when BlockNames is
        ' empty, and focuses the button if that call returns False.
        If Cbb_Seperate.SelectedIndex = 0 Then
            Cbb_Seperate.Width = 142
            LayerBlockSet.Visible = False
        ElseIf Cbb_Seperate.SelectedIndex = 1 Then
            Cbb_Seperate.Width = 70
            LayerBlockSet.Visible = True
            LayerBlockSet.Text = "设定图层"
            If LayerName = "" Then LayerBlockSet.Focus()
        Else
            Cbb_Seperate.Width = 70
            LayerBlockSet.Visible = True
            LayerBlockSet.Text = "设定图块"
            If BlockNames.Count = 0 Then
                If Not ReadBlockNames() Then LayerBlockSet.Focus()
            End If
        End If
    End Sub

    Private Sub LayerBlockSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LayerBlockSet.Click
        ' One button serves both modes; its action follows the current separation mode.
        If Cbb_Seperate.SelectedIndex = 1 Then
            layerSet()
        Else
            BlockSet()
        End If
    End Sub
    ''' <summary>
    ''' Hides the form so the user can pick a frame in the drawing. The picked entity's layer
    ''' becomes LayerName and is saved under "LayerName", which Load reads back. Cancelling keeps
    ''' the earlier layer.
    ''' </summary>
    Private Sub layerSet()
        Dim doc As Document, db As Database
        doc = AcadBase.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        If doc Is Nothing Then
            MsgBox("当前没有打开的图纸文件") : Exit Sub
        End If
        db = doc.Database
        Me.Hide()
        Dim entId As ObjectId = vallatro_seperate.SelectAnEntity(vbCrLf & "请选择一个图框，以记录其图层>")
        If entId = ObjectId.Null Then
            If LayerName = "" Then
                MsgBox("未能指定图层")
            Else
                MsgBox("已指定的图层[" & LayerName & "]未更改")
            End If
            Visible = True
            Exit Sub
        End If
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            ' Read only, so the transaction is never committed and simply ends on dispose.
            Dim ent As Entity = trans.GetObject(entId, AcadBase.DatabaseServices.OpenMode.ForRead)
            LayerName = ent.Layer
            writeRegStr("LayerName", LayerName)
            MsgBox("已指定的图层[" & LayerName & "]")
        End Using
        Me.Visible = True
    End Sub
    Private Sub BlockSet()
        Dim formb As New vallatro_Form2
        ' Shown through AutoCAD's modal dialog call, so the editor stays blocked until the block
        ' form closes.
        AcadBase.ApplicationServices.Application.ShowModalDialog(formb)

    End Sub


    Private Sub BtStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtStop.Click
        ' Only sets the flag; the current file still finishes before the batch stops.
        StopClicked = True
    End Sub

    ''' <summary>
    ''' Returns every layout name except Model, in the order the layout dictionary yields them. The
    ''' model layout is dropped by a case-insensitive name test.
    ''' </summary>
    Private Function LayoutList() As Specialized.StringCollection
        Dim curdoc As Document = AcadBase.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = curdoc.Database
        Dim oSortedLayouts = New SortedDictionary(Of Integer, String)
        Dim oLayouts As New Specialized.StringCollection
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' GetObject on the ObjectId opens the object through the transaction started above.
            Dim layoutDic As DBDictionary = db.LayoutDictionaryId.GetObject(AcadBase.DatabaseServices.OpenMode.ForRead)
            Dim oLayoutDicEntry As DBDictionaryEntry
            Dim oLayout As AcadBase.DatabaseServices.Layout
            For Each oLayoutDicEntry In layoutDic
                oLayout = oLayoutDicEntry.Value.GetObject(AcadBase.DatabaseServices.OpenMode.ForRead)
                oSortedLayouts.Add(oLayout.TabOrder, oLayout.LayoutName)

                If UCase(oLayout.LayoutName) <> "MODEL" Then oLayouts.Add(oLayout.LayoutName)
            Next
            tr.Commit()
        End Using
        Return oLayouts
    End Function
End Class
End Namespace
