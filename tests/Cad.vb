Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Acad = Autodesk.AutoCAD.ApplicationServices
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the stand-in's command line with the plug-in loaded, on a WinForms thread of its own, and
''' answers the dialogs the plug-in shows there: message boxes with OK (their texts kept in
''' Messages), file and folder dialogs with the paths queued in Answers (Cancel when none is).
''' </summary>
Friend Module Cad
    Friend ReadOnly Messages As New List(Of String)
    Friend ReadOnly Answers As New ConcurrentQueue(Of String)
    Friend Output As StringWriter
    Private control As Control

    ''' <summary>A control of the UI thread, which starts with the first call.</summary>
    Private ReadOnly Property UiThread As Control
        Get
            If control IsNot Nothing Then Return control
            Dim ready As New ManualResetEvent(False)
            Dim thread As New Thread(Sub()
                                         control = New Control()
                                         Dim handle = control.Handle
                                         Dim timer As New System.Windows.Forms.Timer() With {.Interval = 30}
                                         AddHandler timer.Tick, AddressOf AnswerDialogs
                                         timer.Start()
                                         ready.Set()
                                         Application.Run()
                                     End Sub) With {.IsBackground = True}
            thread.SetApartmentState(ApartmentState.STA)
            thread.Start()
            ready.WaitOne()
            control.Invoke(Sub() CommandLine.Load(GetType(DWG_seperate2014.C_test).Assembly))
            Return control
        End Get
    End Property

    Sub Ui(action As Action)
        Ui(Function()
               action()
               Return True
           End Function)
    End Sub

    ''' <summary>Runs f on the UI thread; a minute without an answer fails the test rather than hanging the run.</summary>
    Function Ui(Of T)(f As Func(Of T)) As T
        Dim result = UiThread.BeginInvoke(f)
        If Not result.AsyncWaitHandle.WaitOne(60000) Then Throw New TimeoutException("The UI thread did not answer.")
        Return DirectCast(UiThread.EndInvoke(result), T)
    End Function

    ''' <summary>Starts an action that shows a modal dialog, without waiting for it.</summary>
    Sub Later(action As Action)
        UiThread.BeginInvoke(action)
    End Sub

    ''' <summary>Waits until the condition, checked on the UI thread, holds.</summary>
    Sub WaitFor(condition As Func(Of Boolean))
        For i = 1 To 200
            If Ui(condition) Then Return
            Thread.Sleep(25)
        Next
        Throw New TimeoutException()
    End Sub

    Private ReadOnly answered As New HashSet(Of Form)

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        answered.RemoveWhere(Function(f) Not f.Visible)
        For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso answered.Add(f)).ToList()
            Dim owner = form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(form)
            Dim answer As String = Nothing
            If form.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
                form.DialogResult = DialogResult.OK
            ElseIf owner Is Nothing Then
                answered.Remove(form)
            ElseIf Not Answers.TryDequeue(answer) Then
                form.DialogResult = DialogResult.Cancel
            ElseIf TypeOf owner Is FolderBrowserDialog Then
                DirectCast(owner, FolderBrowserDialog).SelectedPath = answer
                form.DialogResult = DialogResult.OK
            Else
                Dim name = GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance)
                DirectCast(name.GetValue(owner), ComboBox).Text = answer
                Dim open = form.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open")
                form.BeginInvoke(Sub()
                                     open.PerformClick()
                                     answered.Remove(form)
                                 End Sub)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A fresh start on one drawing: every drawing and the dialog closed, the plug-in's state and its
    ''' registry key cleared, the command line's output new and its input holding the given lines.
    ''' </summary>
    Function Open(drawing As String, ParamArray typed As String()) As Acad.Document
        Return Ui(Function()
                      Dim dialog = TryCast(DWG_seperate2014.vallatro_seperate.Maindlg, Form)
                      If dialog IsNot Nothing Then dialog.Dispose()
                      Do While Application.OpenForms.Count > 0
                          Application.OpenForms(0).Dispose()
                      Loop
                      Do While DocumentManager.MdiActiveDocument IsNot Nothing
                          DocumentManager.MdiActiveDocument.CloseAndDiscard()
                      Loop
                      DWG_seperate2014.vallatro_seperate.Boards = 0
                      marksBefore = DWG_seperate2014.vallatro_seperate.oIdC_MarkSquar.Count
                      DWG_seperate2014.vallatro_seperate.BlockNames.Clear()
                      DWG_seperate2014.vallatro_seperate.LayerName = ""
                      Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\VALLATRO_SP", False)
                      Messages.Clear()
                      Dim answer As String = Nothing
                      Do While Answers.TryDequeue(answer)
                      Loop
                      Output = New StringWriter()
                      CommandLine.Out = Output
                      CommandLine.In = New StringReader(String.Join(vbLf, typed))
                      Return DocumentManager.Open(drawing, False)
                  End Function)
    End Function

    Private marksBefore As Integer

    ''' <summary>The coloured marks that the plug-in keeps to erase (oIdC_MarkSquar), added since Open.</summary>
    Function Marks() As Autodesk.AutoCAD.DatabaseServices.Polyline()
        Return Ui(Function() Enumerable.Range(marksBefore, DWG_seperate2014.vallatro_seperate.oIdC_MarkSquar.Count - marksBefore).Select(
                      Function(i) DirectCast(DWG_seperate2014.vallatro_seperate.oIdC_MarkSquar(i).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Polyline)).ToArray())
    End Function

    ''' <summary>Types a command at the command line.</summary>
    Sub Command(name As String)
        Ui(Sub() CommandLine.Execute(name))
    End Sub

    ''' <summary>Types SMPLOT and hands back the dialog it shows.</summary>
    Function SmPlot() As DWG_seperate2014.vallatro_Form1
        Command("SMPLOT")
        Return Ui(Function() DirectCast(DWG_seperate2014.vallatro_seperate.Maindlg, DWG_seperate2014.vallatro_Form1))
    End Function

    Sub Click(button As Button)
        Ui(Sub() button.PerformClick())
    End Sub

    Function DocumentManager() As Acad.DocumentCollection
        Return Acad.Application.DocumentManager
    End Function

    ''' <summary>The drawing list of the dialog (of either version), a row each: number, file and status.</summary>
    Function Rows(dialog As Form) As String()
        Return Ui(Function() dialog.Controls.OfType(Of DataGridView)().Single().Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(
                      Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)))).ToArray())
    End Function

    ''' <summary>A new folder for one test.</summary>
    Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "vallatro-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a drawing of the stand-in's format: layers 0, FRAME and DETAIL, then the records.</summary>
    Function Drawing(file As String, ParamArray records As String()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllLines(file, {"LAYER|0|7|1", "LAYER|FRAME|1|1", "LAYER|DETAIL|3|1"}.Concat(records))
        Return file
    End Function

    ''' <summary>A closed rectangle on layer FRAME.</summary>
    Function Frame(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "LWPOLYLINE|FRAME|256|1|{0},{1}|{2},{1}|{2},{3}|{0},{3}", x0, y0, x1, y1)
    End Function
End Module
