' Provides the modeless AutoCAD dialog behind the SmPlot command, which batch-processes drawings
' through vallatro_seperate.DoJob. Drawings are added one by one or by a recursive folder scan
' into DataGridView1. The form keeps DWGfilenames (1-based) and DWGSubDir (0-based, aligned with
' grid rows) in step with the grid. The output type, plotter, paper size, plot style, split mode
' and destination come from the controls, and the last choices are stored with writeRegStr and
' read back with readRegStr. ListPloters must run before ListPaperSize, because the size list and
' vallatro_plot.CanonicalMedlist come from the selected plotter, and Start_Click reads that list
' by index.
Imports System.Collections.Specialized
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput


Namespace DWG_seperate2014
Public Class vallatro_Form1
    ''' <summary>
    ''' Number of files in the list. It is the last used slot of DWGfilenames, and grid row
    ''' FILE_total - 1 holds that file.
    ''' </summary>
    Dim FILE_total As Integer
    ''' <summary>
    ''' 1-based list of added file paths; slot 0 is never written. Only isInfilesArray reads it
    ''' back.
    ''' </summary>
    Dim DWGfilenames(1024) As String
    ''' <summary>
    ''' 0-based, indexed like the grid rows so Start_Click can read DWGSubDir(j) for row j. Only the
    ''' folder scan fills it, so a file added on its own leaves "" and its output goes straight into
    ''' path_save.
    ''' </summary>
    Dim DWGSubDir(1024) As String
    ''' <summary>
    ''' Root folders already scanned, 1-based. Add_dir_Click compares them to refuse a repeated
    ''' root.
    ''' </summary>
    Dim DWGMainDir(256) As String
    ''' <summary>
    ''' Chooses the language of the search-progress title that ListAFolder writes into Me.Text.
    ''' </summary>
    Dim Chinese_version As Boolean
    ''' <summary>
    ''' Set by BtStop_Click and checked only at the top of each row in Start_Click, so the drawing
    ''' in progress always finishes first.
    ''' </summary>
    Dim StopClicked As Boolean
    Dim DestDir As String

    ''' <summary>
    ''' CommandFlags.Session runs the command in application context, so the form can later open,
    ''' switch and close documents. One instance is kept in vallatro_seperate.Maindlg and shown
    ''' modelessly.
    ''' </summary>
    <CommandMethod("SmPlot", CommandFlags.Session)> _
    Public Sub doitCommand()
        If vallatro_seperate.Maindlg Is Nothing Then
            vallatro_seperate.Maindlg = New vallatro_Form1()
        End If
        vallatro_seperate.Maindlg.Show()
    End Sub


    ''' <summary>
    ''' Clears the shared reference so the next SmPlot builds a new form instead of showing a
    ''' disposed one.
    ''' </summary>
    Private Sub vallatro_Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        vallatro_seperate.Maindlg = Nothing
    End Sub

    Private Sub vallatro_Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The three entries are the split modes whose index Start_Click passes to DoJob as its
        ' first argument.
        Cbb_Seperate.Items.Add("智能判断图框")
        Cbb_Seperate.Items.Add("特定图层多段线")
        Cbb_Seperate.Items.Add("根据图框图块")
        ' The layer picked earlier in layerSet is restored from the registry, so the layer mode
        ' works without picking again.
        vallatro_seperate.LayerName = vallatro_seperate.readRegStr("LayerName")

        ' Setting the index fires Cbb_Seperate_SelectedIndexChanged, which sizes the combo and
        ' hides the setup button for mode 0.
        Cbb_Seperate.SelectedIndex = 0
        ' Start stays disabled until there is a list and a destination. Add_DWG_Click,
        ' Add_dir_Click, AssignDir_Click and ThisDWG_CheckedChanged turn it on.
        Start.Enabled = False

        ' The order matters: ListPaperSize reads the plotter that ListPloters has just selected.
        ListPloters()
        ListPaperSize()
        ListPlotStyle()
    End Sub

    ''' <summary>
    ''' Scans slots 1 to FILE_total with an exact string comparison. Only add_a_file uses it, so the
    ''' folder scan adds paths without this duplicate check.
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
    ''' Scans fd and then recurses into each subfolder through the late-bound
    ''' Scripting.FileSystemObject. SelectedFd stays the root on every level so add_a_fileByDir can
    ''' work out each file's path relative to it. n is shared ByRef across the recursion and counts
    ''' the DWG files found in this scan; the scan stops once n reaches 1024.
    ''' </summary>
    Sub ListAFolder(ByVal SelectedFd As String, ByVal fd As String, ByRef n As Integer)
        Err.Clear()
        On Error Resume Next

        ' A bare drive such as "C:" or "C:\" is treated as a whole drive and refused.
        If Len(fd.TrimEnd("\"c)) = 2 Then
            ' TopMost is dropped around each message box and set back afterwards so the box can
            ' come up above the form. The same pattern is used throughout the form.
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("处理整个逻辑盘中所有文件，将可能耗费极长时间，暂不建议！" & vbCrLf & vbCrLf & "请重新选择下一层文件夹.")
            vallatro_seperate.Maindlg.topmost = True
            Exit Sub
        End If

        Dim objFSO As Object
        Dim objFolder As Object, objSubFolder As Object, objFile As Object
        Dim FileExt As String

        objFSO = CreateObject("Scripting.FileSystemObject")
        objFolder = objFSO.GetFolder(fd)

        For Each objFile In objFolder.Files
            ' The extension is the text after the last dot, lowercased. "Plan.V2.DWG" gives "dwg",
            ' and a name with no dot gives the whole name, which never equals "dwg".
            FileExt = LCase(Strings.Right(objFile.name, Len(objFile.name) - InStrRev(objFile.name, ".")))
            If FileExt = "dwg" Then
                add_a_fileByDir(objFile.path, SelectedFd)
                n = n + 1
                ' n counts only this scan, while add_a_fileByDir separately refuses new files once
                ' FILE_total passes 1024.
                If n >= 1024 Then
                    Exit Sub
                End If
            End If
        Next

        For Each objSubFolder In objFolder.SubFolders
            ' From here on, an error in this level jumps to L0 and ends it quietly. Any remaining
            ' sibling subfolders and the refresh below are then skipped for this level.
            On Error GoTo L0
            If Chinese_version Then
                Me.Text = "正在搜索 >>> " & objSubFolder.path
            Else
                Me.Text = "Searching >>> " & objSubFolder.path
            End If

            ' Checked before going down a level, so a full list also stops the recursion.
            If n >= 1024 Then
                Exit Sub           ' 目前最多支持1024个文件
            End If

            ListAFolder(SelectedFd, objSubFolder.path, n)
        Next

        ' The grid is repainted once per folder level, so rows show up while a deep scan is still
        ' running.
        Me.DataGridView1.Refresh()
        Me.Refresh()

        objFSO = Nothing
        objFolder = Nothing
        objSubFolder = Nothing
        objFile = Nothing

        Exit Sub

L0:
    End Sub

    ''' <summary>
    ''' Builds the path one level at a time. It splits on "\" and creates each missing prefix, so
    ''' "D:\out\A" tries "D:\", then "D:\out\", then "D:\out\A\". An existing folder returns True at
    ''' once. A string with neither "\" nor ":" returns False.
    ''' </summary>
    Public Function CreateDir(ByVal strPath As String) As Boolean

        On Error Resume Next
        Dim varParentFdrs As Object

        Dim fso As Object

        Dim dirStr As Object

        If InStr(strPath, "\") <= 0 And InStr(strPath, ":") <= 0 Then
            CreateDir = False
            Exit Function
        End If

        Dim i As Object

        fso = CreateObject("Scripting.FileSystemObject")

        If fso Is Nothing Then
            CreateDir = True
            Exit Function
        End If

        If fso.FolderExists(strPath) Then
            CreateDir = True
            Exit Function
        End If

        varParentFdrs = Split(strPath, "\")

        dirStr = ""
        For i = 0 To UBound(varParentFdrs)

            dirStr = dirStr & varParentFdrs(i) & "\"

            If Not fso.FolderExists(dirStr) Then

                fso.CreateFolder(dirStr)

            End If

        Next

        fso = Nothing

        ' Resume Next lets every level be attempted. Any failure along the way still leaves
        ' Err.Number set, and the result becomes False.
        If Err.Number = 0 Then

            CreateDir = True

        Else

            CreateDir = False

        End If

    End Function


    ''' <summary>
    ''' Lets the user pick several DWG files at once. A cancelled dialog leaves FileNames empty, and
    ''' the handler leaves early.
    ''' </summary>
    Private Sub Add_DWG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_DWG.Click
        On Error Resume Next
        Dim ListS() As String
        Dim i As Integer

        Err.Clear()


        OpenFileDialog1.Filter = "AutoCAD DWG (*.dwg)|*.dwg"
        OpenFileDialog1.FilterIndex = 0
        OpenFileDialog1.DefaultExt = ".dwg"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "Please select AutoCAD dwg files(one or more)"
        OpenFileDialog1.Multiselect = True    ' 强制为允许多选项
        OpenFileDialog1.ShowDialog()
        ListS = Me.OpenFileDialog1.FileNames


        If ListS.Length = 0 Then
            DataGridView1.Refresh()
            Exit Sub
        End If

        For i = 0 To ListS.Length Step 1
            add_a_file(ListS(i))
        Next

        DataGridView1.Refresh()

        ' RowCount > 1 together with a destination is the same enabling test used by
        ' Add_dir_Click.
        If DataGridView1.RowCount > 1 And path_save.Text <> "" Then
            Start.Enabled = True
        End If


    End Sub

    ''' <summary>
    ''' Appends one path to DWGfilenames and the grid, skipping any path already listed.
    ''' </summary>
    Private Sub add_a_file(ByVal fn As String)
        ' Static, so once the limit message has been shown, every later add_a_file call returns at
        ' once for the life of the form. ClearList_Click does not reset it.
        Static overlimit_Shown As Boolean
        Err.Clear()
        On Error Resume Next

        If overlimit_Shown Then
            Exit Sub
        End If

        If FILE_total > 1024 Then
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("Too more files selected.")
            vallatro_seperate.Maindlg.topmost = True
            overlimit_Shown = True
            Exit Sub
        End If

        If isInfilesArray(fn) = True Then
            Exit Sub
        End If

        If fn <> "" Then
            ' Slot FILE_total is 1-based, and grid row FILE_total - 1 is 0-based. Cell 0 shows the
            ' running number and cell 1 the full path.
            FILE_total = FILE_total + 1                 ' 确认
            DWGfilenames(FILE_total) = fn
            DataGridView1.Rows.Add()
            DataGridView1.Rows(FILE_total - 1).Cells(0).Value = FILE_total
            DataGridView1.Rows(FILE_total - 1).Cells(1).Value = fn
        End If

    End Sub

    ''' <summary>
    ''' Adds a file found by the folder scan without a duplicate check. It also records the file's
    ''' folder relative to the scanned root so Start_Click can rebuild that tree under the
    ''' destination.
    ''' </summary>
    Private Sub add_a_fileByDir(ByVal fn As String, ByVal fd As String)
        Err.Clear()
        On Error Resume Next
        Dim FileDir As String, MainDir As String, SubDir As String

        If FILE_total > 1024 Then
            Exit Sub
        End If

        If fn <> "" Then
            FILE_total += 1                 ' 确认
            DWGfilenames(FILE_total) = fn
            DataGridView1.Rows.Add()
            DataGridView1.Rows(FILE_total - 1).Cells(0).Value = FILE_total
            DataGridView1.Rows(FILE_total - 1).Cells(1).Value = fn

            ' For fd "D:\dwg" and fn "D:\dwg\A\B\x.dwg", this gives FileDir "D:\dwg\A\B\", MainDir
            ' "D:\dwg\" and SubDir "A\B\". A file directly in fd gets "".
            FileDir = Strings.Left(fn, InStrRev(fn, "\"))
            MainDir = fd + "\"
            SubDir = Strings.Right(FileDir, Len(FileDir) - Len(MainDir))
            ' Stored at the grid-row index, not the DWGfilenames slot, so it lines up with row j
            ' in Start_Click.
            DWGSubDir(FILE_total - 1) = SubDir
        End If
    End Sub


    ''' <summary>
    ''' Picks a root folder, refuses one already chosen and scans it. DWGMainDir_Num is static, so
    ''' the count of remembered roots survives between clicks and is not reset by ClearList_Click.
    ''' </summary>
    Private Sub Add_dir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_dir.Click
        Static DWGMainDir_Num As Integer
        Dim path As String
        Dim old_title As String
        Dim n As Integer = 0
        Dim i As Integer

        On Error GoTo L0

        Dim oFolder As New FolderBrowserDialog

        oFolder.ShowNewFolderButton = False

        oFolder.Description = "Select a path:"

        If oFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            path = oFolder.SelectedPath
            If path = "" Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("Path not selected... ")
                vallatro_seperate.Maindlg.topmost = True
                Exit Sub
            End If
        Else
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("Path not selected...")
            vallatro_seperate.Maindlg.topmost = True
            Exit Sub
        End If

        ' Only an identical path string is refused, so a subfolder of a root already scanned is
        ' scanned again.
        For i = 1 To DWGMainDir_Num + 1
            If path = DWGMainDir(i) Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("该文件夹已选中！")
                vallatro_seperate.Maindlg.topmost = True
                Exit Sub
            End If
        Next

        DWGMainDir(DWGMainDir_Num + 1) = path
        DWGMainDir_Num += 1

        ' After 255 roots the counter wraps to 0, and the next root overwrites slot 1.
        If DWGMainDir_Num > 255 Then
            DWGMainDir_Num = 0
        End If

        ' ListAFolder writes progress into the title, so the title is saved here and put back
        ' after the scan.
        old_title = Me.Text

        ListAFolder(path, path, n)

        Me.Text = old_title

        If DataGridView1.RowCount > 1 And path_save.Text <> "" Then
            Start.Enabled = True
        End If

        Exit Sub

' Any error in the dialog or the scan ends up here, and only the grid is repainted.
L0:
        DataGridView1.Refresh()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Empties the grid and the path arrays and resets FILE_total, which sends the next add back to
    ''' slot 1 and row 0.
    ''' </summary>
    Private Sub ClearList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearList.Click
        Dim i As Integer
        On Error Resume Next
        Err.Clear()

        DataGridView1.Rows.Clear()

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
    ''' Picks the output folder, starting from the "LastPath" value in the registry, and saves the
    ''' choice back there.
    ''' </summary>
    Private Sub AssignDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignDir.Click
        Dim path As Object

        On Error Resume Next

        Err.Clear()

        Dim oFolder As New FolderBrowserDialog
        oFolder.Description = "选择用于保存的文件夹:"
        oFolder.SelectedPath = vallatro_seperate.readRegStr("LastPath")
        oFolder.ShowNewFolderButton = True

        If oFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            path = oFolder.SelectedPath
            If path = "" Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("Path not selected...")
                vallatro_seperate.Maindlg.topmost = True
                Exit Sub
            End If
        Else
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("Path not selected... Exiting!!")
            vallatro_seperate.Maindlg.topmost = True
            Exit Sub
        End If

        If path <> "" Then

        Else
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("Sorry! No folder to restore files is assigned!")
            vallatro_seperate.Maindlg.topmost = True
        End If

        ' The trailing backslash is needed because Start_Click joins path_save.Text and
        ' DWGSubDir(j) directly. For example, "D:\out" becomes "D:\out\", and with "A\B\" the
        ' result is "D:\out\A\B\".
        If Strings.Right(path, 1) <> "\" Then
            path = path & "\"
        End If

        If path <> "" Then
            path_save.Text = path
        End If

        DestDir = path

        vallatro_seperate.writeRegStr("LastPath", path)

        ' Unlike the add handlers, this only needs a non-empty list, because the destination has
        ' just been set.
        If DataGridView1.RowCount > 1 Then
            Start.Enabled = True
        End If


    End Sub


    ''' <summary>
    ''' Fills Cbb_plottor with the devices that match the checked output type. Names containing PDF
    ''' but not ADOBE (checked in upper case) go with rb_PDF, and names with DWF, JPG or PNG go with
    ''' their buttons. With rb_Real, only names with none of PDF, DWF, JPG, PNG, TIFF, TGA or BMP
    ''' are listed. And binds tighter than Or, so each line is its own clause. With rb_DWG checked,
    ''' no clause matches and the list stays empty.
    ''' </summary>
    Private Sub ListPloters()
        Err.Clear()
        On Error Resume Next
        Dim i As Integer, num As Integer

        Cbb_plottor.Items.Clear()

        Dim oPlotters As Autodesk.AutoCAD.PlottingServices.PlotConfigInfoCollection = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.Devices
        num = oPlotters.Count

        For i = 0 To num Step 1
            If InStr(oPlotters.Item(i).DeviceName, "PDF") > 0 And InStr(oPlotters.Item(i).DeviceName.ToUpper(), "ADOBE") <= 0 And rb_PDF.Checked _
            Or InStr(oPlotters.Item(i).DeviceName, "DWF") > 0 And rb_DWF.Checked _
            Or InStr(oPlotters.Item(i).DeviceName, "JPG") > 0 And rb_JPG.Checked _
            Or InStr(oPlotters.Item(i).DeviceName, "PNG") > 0 And rb_PNG.Checked _
            Or InStr(oPlotters.Item(i).DeviceName, "PDF") = 0 _
            And InStr(oPlotters.Item(i).DeviceName, "DWF") = 0 _
            And InStr(oPlotters.Item(i).DeviceName, "JPG") = 0 And InStr(oPlotters.Item(i).DeviceName, "PNG") = 0 _
            And InStr(oPlotters.Item(i).DeviceName, "TIFF") = 0 _
            And InStr(oPlotters.Item(i).DeviceName, "TGA") = 0 _
            And InStr(oPlotters.Item(i).DeviceName, "BMP") = 0 And rb_Real.Checked Then
                Cbb_plottor.Items.Add(oPlotters.Item(i).DeviceName)
            End If
        Next

        ' FindString selects the first item that starts with the saved name, ignoring case. If
        ' nothing matches, it gives -1 and no plotter is selected.
        Dim plottor_last As String = vallatro_seperate.readRegStr("plottor")

        If plottor_last <> "" Then
            ' Setting SelectedIndex fires Cbb_plottor_SelectedIndexChanged, which reloads the
            ' paper sizes for this plotter.
            Cbb_plottor.SelectedIndex = Cbb_plottor.FindString(plottor_last)
        Else
            Cbb_plottor.SelectedIndex = 0
        End If

        Cbb_plottor.Refresh()
        Exit Sub

    End Sub


    ''' <summary>
    ''' Makes the selected plotter current and lists its paper sizes by their local names. The
    ''' canonical names are kept index for index in vallatro_plot.CanonicalMedlist.
    ''' </summary>
    Private Sub ListPaperSize()
        Err.Clear()
        On Error Resume Next

        Cbb_Size.Items.Clear()
        ' With no plotter listed, the size list stays empty and CanonicalMedlist keeps its
        ' previous contents.
        If Cbb_plottor.Items.Count = 0 Then
            Exit Sub
        End If

        Dim pcfg As Autodesk.AutoCAD.PlottingServices.PlotConfig
        Dim plotsize_last As String

        Autodesk.AutoCAD.PlottingServices.PlotConfigManager.SetCurrentConfig(Cbb_plottor.SelectedItem.ToString)

        pcfg = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.CurrentConfig
        ' Kept in vallatro_plot so Start_Click can turn the chosen Cbb_Size index back into a
        ' canonical media name. Items are added below in the same order.
        vallatro_plot.CanonicalMedlist = pcfg.CanonicalMediaNames
        Dim i As Integer

        For i = 0 To vallatro_plot.CanonicalMedlist.Count - 1 Step 1
            Cbb_Size.Items.Add(pcfg.GetLocalMediaName(vallatro_plot.CanonicalMedlist.Item(i)))
        Next i

        plotsize_last = vallatro_seperate.readRegStr("plotsize")

        If plotsize_last <> "" Then
            Cbb_Size.SelectedIndex = Cbb_Size.FindString(plotsize_last)
        Else
            ' Without a saved size, the first local name that starts with "A1" is chosen, ignoring
            ' case.
            Cbb_Size.SelectedIndex = Cbb_Size.FindString("A1")
        End If


        Cbb_Size.Refresh()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Lists the color-dependent plot styles by file name only. A full path such as
    ''' "C:\styles\monochrome.ctb" becomes "monochrome.ctb". With no saved style, the first name
    ''' that starts with "mono" is chosen.
    ''' </summary>
    Private Sub ListPlotStyle()

        Err.Clear()
        On Error Resume Next

        Cbb_PlotStyle.Items.Clear()

        Dim psNs As StringCollection = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.ColorDependentPlotStyles
        Dim tmp, PlotStyle_last As String
        Dim i As Integer
        For i = 0 To psNs.Count - 1 Step 1
            tmp = psNs.Item(i).ToString
            tmp = Strings.Right(tmp, Len(tmp) - InStrRev(tmp, "\"))
            Cbb_PlotStyle.Items.Add(tmp)
        Next

        PlotStyle_last = vallatro_seperate.readRegStr("plotstyle")

        If PlotStyle_last <> "" Then
            Cbb_PlotStyle.SelectedIndex = Cbb_PlotStyle.FindString(PlotStyle_last)
        Else
            Cbb_PlotStyle.SelectedIndex = Cbb_PlotStyle.FindString("mono")
        End If


    End Sub

    ''' <summary>
    ''' The sizes depend on the plotter, so each change of plotter rebuilds Cbb_Size and
    ''' CanonicalMedlist.
    ''' </summary>
    Private Sub Cbb_plottor_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cbb_plottor.SelectedIndexChanged
        ListPaperSize()
    End Sub

    ''' <summary>
    ''' Each output-type button rebuilds the plotter list, because the filter in ListPloters depends
    ''' on which button is checked.
    ''' </summary>
    Private Sub rb_PDF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_PDF.CheckedChanged
        ListPloters()
    End Sub

    Private Sub rb_DWF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_DWF.CheckedChanged
        ListPloters()
    End Sub

    Private Sub rb_JPG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_JPG.CheckedChanged
        ListPloters()
    End Sub

    ''' <summary>
    ''' Clicking the form brings back full opacity after a run and calls
    ''' vallatro_seperate.eraseMarkSquar.
    ''' </summary>
    Private Sub vallatro_Form1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        Me.Opacity = 1
        vallatro_seperate.eraseMarkSquar()
    End Sub

    ''' <summary>
    ''' Width has a minimum of 720, and height is fixed at 550. The grid takes the width minus 285.
    ''' At 900 wide, the grid and path_save are 615 wide, and Label_Logo.Left = 900 - 135 = 765.
    ''' </summary>
    Private Sub vallatro_Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If Me.Width < 720 Then
            Me.Width = 720
        End If

        If Me.Height <> 550 Then
            Me.Height = 550
        End If

        Me.DataGridView1.Width = Me.Width - 28 - 257
        Me.DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView1.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridView1.Refresh()

        Me.WebBrowser1.Width = Me.Width

        Me.Label_Logo.Left = Me.Width - 720 + 585
        Me.path_save.Width = Me.DataGridView1.Width

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    End Sub

    ''' <summary>
    ''' Checks the inputs, saves the plot settings and then runs DoJob, either on the active drawing
    ''' or on each listed file. For listed files, grid cell 2 gets "MOK."/"MError." for model space,
    ''' followed by "POK"/"PError" for the paper layouts. IsDoing stays True for the whole run.
    ''' </summary>
    Private Sub Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Start.Click
        On Error Resume Next
        Err.Clear()

        ' If DLL_Expired returns True, the run stops before IsDoing is set.
        If vallatro_expiredCheck.DLL_Expired() Then
            MsgBox("必须升级才能继续运行。")
            Exit Sub
        End If

        vallatro_seperate.IsDoing = True
        StopClicked = False

        Dim type_name As String

        ' Plotter, style and size are required only for output that is not DWG.
        If rb_DWG.Checked = False Then
            If Cbb_plottor.GetItemText(Cbb_plottor.SelectedItem) = "" Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("请先选择打印机！")
                vallatro_seperate.Maindlg.topmost = True
                vallatro_seperate.IsDoing = False
                Exit Sub
            End If

            If Cbb_PlotStyle.GetItemText(Cbb_PlotStyle.SelectedItem) = "" Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("请先选择打印样式！")
                vallatro_seperate.Maindlg.topmost = True
                vallatro_seperate.IsDoing = False
                Exit Sub
            End If

            If Cbb_Size.GetItemText(Cbb_Size.SelectedItem) = "" Then
                vallatro_seperate.Maindlg.topmost = False
                MsgBox("请先选择输出图幅！")
                vallatro_seperate.Maindlg.topmost = True
                vallatro_seperate.IsDoing = False
                Exit Sub
            End If
        End If

        ' A destination folder is required for every output type except the real printer.
        If path_save.Text = "" And rb_Real.Checked = False Then
            vallatro_seperate.Maindlg.topmost = False
            MsgBox("请先指定存储的文件夹！")
            vallatro_seperate.Maindlg.topmost = True
            vallatro_seperate.IsDoing = False
            Exit Sub
        End If

        ' The form is dimmed, with a wait cursor on Start, only once the job really starts.
        Me.Opacity = 0.5
        Start.Cursor = Cursors.WaitCursor
        ' Starts from PDF, and each checked button overrides it. DWG is tested last.
        type_name = "PDF"
        If Me.rb_PDF.Checked Then
            type_name = "PDF"
        End If
        If Me.rb_DWF.Checked Then
            type_name = "DWF"
        End If
        If Me.rb_JPG.Checked Then
            type_name = "JPG"
        End If
        If Me.rb_PNG.Checked Then
            type_name = "PNG"
        End If
        If Me.rb_Real.Checked Then
            type_name = "REAL"
        End If

        If Me.rb_DWG.Checked Then
            type_name = "DWG"
        End If

        Dim plottor As String
        Dim plotstyle As String
        Dim plotsize As String
        Dim plotsize_ind As Integer
        Dim plotsize_ind_cnlz As String
        Dim i As Integer

        plottor = Cbb_plottor.GetItemText(Cbb_plottor.SelectedItem)
        plotstyle = Cbb_PlotStyle.GetItemText(Cbb_PlotStyle.SelectedItem)
        plotsize = Cbb_Size.GetItemText(Cbb_Size.SelectedItem)
        plotsize_ind = Cbb_Size.SelectedIndex
        ' This turns the shown size index back into a canonical media name through the list that
        ' ListPaperSize built in the same order. If no size is selected, the index is -1, and
        ' Resume Next skips this line, leaving the name empty.
        plotsize_ind_cnlz = vallatro_plot.CanonicalMedlist.Item(plotsize_ind)

        ' Saved under the same keys that ListPloters, ListPlotStyle and ListPaperSize read when
        ' the form next loads.
        vallatro_seperate.writeRegStr("plottor", plottor)
        vallatro_seperate.writeRegStr("plotstyle", plotstyle)
        vallatro_seperate.writeRegStr("plotsize", plotsize)


        i = Cbb_Seperate.SelectedIndex

        ' Works only on the drawing in front. If a layout tab is current (TileMode False), paper
        ' space is made active before zooming, so DoJob sees the space the user is in.
        If ThisDWG.Checked Then                 ' 只处理本图
            Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim acLckDoc As DocumentLock


            Dim DWG_Name As String
            Dim retVal As Boolean

            DWG_Name = vallatro_seperate.AskDwgNameWithNoPath()

            ' The command runs in session context, so the document has to be locked before it can
            ' be changed.
            acLckDoc = acDoc.LockDocument()
            Using acLckDoc
                If acDoc.Database.TileMode = False Then
                    acDoc.Editor.SwitchToPaperSpace()
                End If
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ZoomExtents()                       ' 先缩放至全图
                If vallatro_expiredCheck.DWG_Expired() Then
                    vallatro_seperate.IsDoing = False
                    MsgBox("软件必须升级方可运行。")
                    Exit Sub
                End If
                retVal = vallatro_seperate.DoJob(i, type_name, path_save.Text, plottor, plotsize_ind_cnlz, plotstyle, Me.RB_Z.Checked, DWG_Name)
            End Using
        Else

            ' During a batch, BtStop takes Start's exact place, so the same spot stops the run.
            Me.Start.Visible = False
            Me.BtStop.Top = Me.Start.Top
            Me.BtStop.Width = Me.Start.Width
            Me.BtStop.Left = Me.Start.Left
            Me.BtStop.Height = Me.Start.Height
            Me.BtStop.Visible = True


            Dim j As Integer
            Dim SubDir As String

            For j = 0 To DataGridView1.RowCount - 1 Step 1


                If StopClicked Then                 ' 看是否要停止本循环
                    Exit For
                End If


                Dim acLckDoc As DocumentLock
                Dim DwgFileName As String
                Dim retVal As Boolean


                DwgFileName = Trim(DataGridView1.Rows(j).Cells(1).Value)

                ' The output folder mirrors the scanned tree. Root "D:\dwg", file "D:\dwg\A\x.dwg"
                ' and destination "E:\out\" give "E:\out\A\".
                SubDir = path_save.Text + DWGSubDir(j)
                retVal = CreateDir(SubDir)

                If DwgFileName <> "" Then
                    ' Rows that already have a status are skipped. Running Start again only
                    ' handles rows never attempted, including rows not reached after a stop.
                    If DataGridView1.Rows(j).Cells(2).Value = "" Then
                        Dim docMgr As Autodesk.AutoCAD.ApplicationServices.DocumentCollection = _
                        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                        Err.Clear()
                        ' Opened with read-only set to False. The drawing is then taken as the
                        ' active document, which LayoutList reads next.
                        Dim acDoc As Document = docMgr.Open(DwgFileName, False)
                        ' A drawing that cannot be opened gets the failure status of each space asked
                        ' for; the job must not run on the drawing that stays active.
                        If Err.Number <> 0 Then
                            ' With RB_ms this writes "MError.", with RB_PS "PError", and with
                            ' rb_both "MError.PError".
                            DataGridView1.Rows(j).Cells(2).Value = If(RB_PS.Checked, "", "MError.") & If(RB_ms.Checked, "", "PError")
                            Continue For
                        End If

                        Dim retVal_t As Boolean = False
                        Dim DWG_Name As String
                        DWG_Name = vallatro_seperate.AskDwgNameWithNoPath()

                        Dim imgLayoutList As StringCollection = LayoutList()

                        acLckDoc = acDoc.LockDocument()
                        Using acLckDoc
                            If vallatro_expiredCheck.DWG_Expired() Then
                                vallatro_seperate.IsDoing = False
                                MsgBox("软件必须升级方可运行。")
                                Exit Sub
                            End If

                            ' Setting TILEMODE to 1 makes model space current before zooming to
                            ' extents and running DoJob.
                            If RB_ms.Checked Or rb_both.Checked Then
                                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("TILEMODE", 1)
                                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ZoomExtents()                       ' 先缩放至全图
                                If vallatro_seperate.DoJob(i, type_name, SubDir, plottor, plotsize_ind_cnlz, plotstyle, Me.RB_Z.Checked, DWG_Name) Then            ' 模型空间
                                    DataGridView1.Rows(j).Cells(2).Value = "MOK."
                                Else
                                    DataGridView1.Rows(j).Cells(2).Value = "MError."
                                End If

                            End If
                            Dim k As Integer
                            ' Each paper layout is made current by name and zoomed to extents.
                            ' DoJob then runs with the output name suffixed "_" and the layout
                            ' name. The results are Or'ed, so "POK" means at least one layout
                            ' succeeded, and a drawing with no layouts gets "PError". The status
                            ' is appended, for example "MOK.POK".
                            If RB_PS.Checked Or Me.rb_both.Checked Then
                                For k = 0 To imgLayoutList.Count - 1 Step 1
                                    Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout = imgLayoutList(k)
                                    acDoc.Editor.SwitchToPaperSpace()
                                    Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ZoomExtents()                       ' 先缩放至全图
                                    retVal_t = retVal_t Or vallatro_seperate.DoJob(i, type_name, SubDir, plottor, plotsize_ind_cnlz, plotstyle, Me.RB_Z.Checked, DWG_Name + "_" + imgLayoutList(k))
                                Next k
                                If retVal_t Then
                                    DataGridView1.Rows(j).Cells(2).Value += "POK"
                                Else
                                    DataGridView1.Rows(j).Cells(2).Value += "PError"
                                End If

                            End If
                            ' The drawing is closed without saving, so any changes DoJob made to
                            ' it are thrown away.
                            acDoc.CloseAndDiscard()
                        End Using
                    End If

                End If
            Next j

            ' Gives vallatro_seperate.oIdC_MarkSquar a new, empty collection once the batch is
            ' over.
            vallatro_seperate.oIdC_MarkSquar = New ObjectIdCollection

            Me.Start.Visible = True
            Me.BtStop.Visible = False
        End If

        Start.Cursor = Cursors.Arrow
        Me.Opacity = 1
        Me.Activate()

        '命令行提示
        Dim ed As Editor = _
             Autodesk.AutoCAD.ApplicationServices.Core.Application. _
                DocumentManager.MdiActiveDocument.Editor

        ed.WriteMessage("完成")
        ed.WriteMessage(vbCrLf)

        ' Cleared last, after the form and cursor are back to normal.
        vallatro_seperate.IsDoing = False
    End Sub

    ''' <summary>
    ''' Single-drawing mode turns off list editing and lets Start run without a list. RB_ms is
    ''' relabelled for the current space, and the paper and both options are hidden, since that
    ''' branch of Start_Click ignores them.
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
            ' On leaving single-drawing mode, Start is turned off only when the list is empty. The
            ' destination is not checked here.
            If DataGridView1.RowCount < 2 Then
                Start.Enabled = False
            End If
            RB_ms.Text = "模型空间"
            RB_PS.Visible = True
            rb_both.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' DWG output needs no plotter, size or style, so their controls and labels are hidden. This
    ''' matches the checks Start_Click skips.
    ''' </summary>
    Private Sub rb_DWG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_DWG.CheckedChanged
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

    ''' <summary>
    ''' The label changes between real and virtual printer, and the list is rebuilt, because rb_Real
    ''' selects a different set of devices.
    ''' </summary>
    Private Sub rb_Real_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_Real.CheckedChanged
        If rb_Real.Checked Then
            Label2.Text = "真实打印机："
        Else
            Label2.Text = "虚拟打印机："
        End If

        ListPloters()
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Opacity = 1
        vallatro_seperate.eraseMarkSquar()

    End Sub

    Private Sub PictureBox1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Opacity = 0.5


    End Sub

    ''' <summary>
    ''' Index 1 needs vallatro_seperate.LayerName and index 2 needs block names. The setup button gets
    ''' focus when these are not yet set.
    ''' </summary>
    Private Sub Cbb_Seperate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cbb_Seperate.SelectedIndexChanged
        If Cbb_Seperate.SelectedIndex = 0 Then
            Cbb_Seperate.Width = 142
            Me.LayerBlockSet.Visible = False
        ElseIf Cbb_Seperate.SelectedIndex = 1 Then
            Cbb_Seperate.Width = 70
            Me.LayerBlockSet.Visible = True
            Me.LayerBlockSet.Text = "设定图层"
            If vallatro_seperate.LayerName = "" Then
                Me.LayerBlockSet.Focus()
            End If
        Else
            Cbb_Seperate.Width = 70
            Me.LayerBlockSet.Visible = True
            Me.LayerBlockSet.Text = "设定图块"

            If vallatro_seperate.BlockNames.Count = 0 Then
                If Not vallatro_seperate.ReadBlockNames Then
                    Me.LayerBlockSet.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mode 1 picks the frame layer. Any other index opens the block selection.
    ''' </summary>
    Private Sub LayerBlockSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LayerBlockSet.Click
        If Cbb_Seperate.SelectedIndex = 1 Then
            layerSet()
        Else
            BlockSet()
        End If

    End Sub

    ''' <summary>
    ''' Hides the form so the user can pick an entity in the drawing. If nothing is picked
    ''' (ObjectId.Null), the earlier layer is kept. Otherwise, the entity's layer is read in a
    ''' transaction, becomes vallatro_seperate.LayerName and is saved under "LayerName", which the
    ''' form's Load handler reads back.
    ''' </summary>
    Private Sub layerSet()

        Dim doc As Document
        Dim db As Database

        doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If doc Is Nothing Then
            MsgBox("当前没有打开的图纸文件")
            Exit Sub
        End If
        db = doc.Database

        Me.Hide()

        Dim resObjId As ObjectId = vallatro_seperate.SelectAnEntity(vbCrLf & "请选择一个图框，以记录其图层>")

        If resObjId = ObjectId.Null Then
            If vallatro_seperate.LayerName = "" Then
                MsgBox("未能指定图层")
            Else
                MsgBox("已指定的图层[" + vallatro_seperate.LayerName + "]未更改")
            End If
            Me.Visible = True
            Exit Sub
        Else

            Using trans As Transaction = db.TransactionManager.StartTransaction()
                Dim pentity As Entity = trans.GetObject(resObjId, OpenMode.ForRead)
                vallatro_seperate.LayerName = pentity.Layer
                vallatro_seperate.writeRegStr("LayerName", vallatro_seperate.LayerName)
                MsgBox("已指定的图层[" + vallatro_seperate.LayerName + "]")
            End Using

            Me.Visible = True

        End If


    End Sub

    ''' <summary>
    ''' vallatro_Form2 is shown through AutoCAD's ShowModalDialog, and the Using block disposes it
    ''' once it closes.
    ''' </summary>
    Private Sub BlockSet()
        Using BlockSelect As New vallatro_Form2()
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(BlockSelect)
        End Using
    End Sub

    ''' <summary>
    ''' Only sets the flag. Start_Click checks it before each row.
    ''' </summary>
    Private Sub BtStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtStop.Click
        StopClicked = True
    End Sub

    ''' <summary>
    ''' Returns the names of the active drawing's paper layouts, in the order the layout dictionary
    ''' enumerates them. "Model" is left out whatever its case. Start_Click makes each of these
    ''' current by name.
    ''' </summary>
    Private Function LayoutList() As StringCollection
        Dim doc As Document
        Dim db As Database
        Dim assoc As System.Collections.Generic.SortedDictionary(Of Integer, String) = _
            New System.Collections.Generic.SortedDictionary(Of Integer, String)
        Dim result As StringCollection = New StringCollection()

        doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        db = doc.Database

        Using trans As Transaction = db.TransactionManager.StartTransaction

            Dim dbDic As DBDictionary = _
                CType(db.LayoutDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)

            For Each dbDicEntry As DBDictionaryEntry In dbDic
                Dim paperLayout As Layout = _
                    CType(dbDicEntry.Value.GetObject(OpenMode.ForRead), Layout)

                assoc.Add(paperLayout.TabOrder, paperLayout.LayoutName)

                If UCase(paperLayout.LayoutName) <> "MODEL" Then
                    result.Add(paperLayout.LayoutName)
                End If
            Next

            trans.Commit()
        End Using

        Return result

    End Function


End Class
End Namespace
