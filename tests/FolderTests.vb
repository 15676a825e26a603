Imports System.IO
Imports System.Windows.Forms
Imports DWG_seperate2014
Imports Xunit

''' <summary>Add folder and the list's output folders, which work through Scripting.FileSystemObject.</summary>
Public Class FolderTests
    Private ReadOnly folder As String = Cad.NewFolder()
    Private ReadOnly drawings As String = Path.Combine(folder, "dwg")

    ''' <summary>A tree of drawings, one frame each: a.dwg, A\b.dwg, A\B\c.DWG, and a file that is no drawing.</summary>
    Private Function Tree() As String()
        ' The upper-case extension on c.DWG checks that the listing matches the drawing extension
        ' regardless of case, and notes.txt checks that other files are left out, as the three-row
        ' assertion below requires.
        Dim files = {"a.dwg", Path.Combine("A", "b.dwg"), Path.Combine("A", "B", "c.DWG")}
        For Each file In files
            Cad.Drawing(Path.Combine(drawings, file), "LAYOUT|Model|0", Cad.Frame(0, 0, 420, 297))
        Next
        System.IO.File.WriteAllText(Path.Combine(drawings, "A", "notes.txt"), "")
        ' Path.Combine gave relative paths, so each one is joined under the drawings folder with
        ' backslashes to match the full paths that the list rows show.
        Return files.Select(Function(f) drawings & "\" & f.Replace("/"c, "\"c)).ToArray()
    End Function

    ''' <summary>
    ''' The folder is queued as an answer before the click, so the folder prompt raised by Add_dir
    ''' takes it; answers are used in the order they were queued.
    ''' </summary>
    Private Shared Function AddFolder(path As String) As vallatro_Form1
        Dim dialog = Cad.SmPlot()
        Cad.Answers.Enqueue(path)
        Cad.Click(dialog.Add_dir)
        Return dialog
    End Function

    <Fact>
    Public Sub AddFolderListsEveryDrawingBelowItOnceAndRefusesABareDrive()
        Dim files = Tree()
        Cad.Open(Path.Combine(drawings, "a.dwg"))
        Dim dialog = AddFolder(drawings)
        ' Adding the same folder a second time must add no rows and must report that the folder is
        ' already selected.
        Cad.Answers.Enqueue(drawings)
        Cad.Click(dialog.Add_dir)
        ' A bare drive is refused with a message instead of listing every drawing on the drive.
        Cad.Answers.Enqueue("C:")
        Cad.Click(dialog.Add_dir)
        ' Each row is the number, a space, the full path and a trailing space; the drawings in the
        ' top folder come before those in deeper folders.
        Assert.Equal({"1 " & files(0) & " ", "2 " & files(1) & " ", "3 " & files(2) & " "}, Cad.Rows(dialog))
        ' The first add shows no message, so only the duplicate and the bare drive produce one.
        Assert.Equal(2, Cad.Messages.Count)
        Assert.Equal("该文件夹已选中！", Cad.Messages(0))
        Assert.StartsWith("处理整个逻辑盘中所有文件", Cad.Messages(1))
    End Sub

    <Fact>
    Public Sub TheListWritesEachDrawingIntoItsFolderBelowTheSaveFolder()
        Tree()
        Cad.Open(Path.Combine(drawings, "a.dwg"))
        Dim dialog = AddFolder(drawings)
        Dim saveFolder = Path.Combine(folder, "out")
        Directory.CreateDirectory(saveFolder)
        ' This answer goes to the save-folder prompt that AssignDir raises.
        Cad.Answers.Enqueue(saveFolder)
        Cad.Ui(Sub()
                   dialog.AssignDir.PerformClick()
                   dialog.rb_DWG.Checked = True
                   dialog.Start.PerformClick()
               End Sub)
        ' Every row ends in MOK. once its drawing has been processed.
        Assert.All(Cad.Rows(dialog), Sub(r) Assert.EndsWith("MOK.", r))
        ' Each one-frame drawing is written as its name plus _1, keeping its subfolder below the
        ' save folder, and c.DWG comes out with a lower-case extension.
        Assert.True(File.Exists(Path.Combine(saveFolder, "a_1.dwg")))
        Assert.True(File.Exists(Path.Combine(saveFolder, "A", "b_1.dwg")))
        Assert.True(File.Exists(Path.Combine(saveFolder, "A", "B", "c_1.dwg")))
    End Sub
End Class
