' Edits the list of block names held in BlockNames, which ListBox1 shows in the same order. Select
' hides this form and Maindlg, lets the user pick a block reference in the drawing and adds its
' block name if it is not already listed. Delete removes the selected entry from both lists, and
' OK joins the names into one string for writeRegStr. Closing or disposing the form shows Maindlg
' again. Every handler uses On Error Resume Next, so a statement that fails is skipped and the
' handler carries on.
Imports System

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices



Namespace DWG_seperate2014
Partial Public Class vallatro_Form2

    ''' <summary>
    ''' Both Disposed and FormClosed restore Maindlg, so it comes back however the form goes away,
    ''' including after ButtonOK closes it.
    ''' </summary>
    Private Sub vallatro_Form2_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Err.Clear()
        On Error Resume Next
        Maindlg.visible = True
    End Sub

    Private Sub vallatro_Form2_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Err.Clear()
        On Error Resume Next
        Maindlg.visible = True
    End Sub

    Private Sub vallatro_Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Err.Clear()
        On Error Resume Next
        ' Filling the box in BlockNames order keeps list index and BlockNames index equal, which
        ' the delete handler depends on.
        For i = 0 To BlockNames.Count - 1
            ListBox1.Items.Add(BlockNames(i))
        Next
    End Sub

    Private Sub ButtonDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDel.Click
        Err.Clear()
        On Error Resume Next

        Dim SelectIndex As Integer = ListBox1.SelectedIndex
        ' One index serves both removals because ListBox1 lists BlockNames in the same order; -1
        ' means no selection.
        If SelectIndex >= 0 And SelectIndex < BlockNames.Count Then BlockNames.RemoveAt(SelectIndex)
        If SelectIndex >= 0 And SelectIndex < ListBox1.Items.Count Then ListBox1.Items.RemoveAt(SelectIndex)
        ListBox1.Refresh()
    End Sub

    Private Sub ButtonSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSel.Click
        Err.Clear()
        On Error Resume Next

        Dim AcDm As Document = Core.Application.DocumentManager.MdiActiveDocument
        If AcDm Is Nothing Then
            MsgBox("当前没有打开的图纸文件")
            Exit Sub
        End If
        Dim AcDb As Database = AcDm.Database
        ' Both dialogs are hidden so the user can pick in the drawing window; if nothing is
        ' picked, only this form is shown again.
        Me.Visible = False
        Maindlg.visible = False
        Dim BlkRefId As ObjectId = SelectAnEntity(vbCrLf & "请选择一个图框图块>")
        If BlkRefId = ObjectId.Null Then
            MsgBox("未能选中一个图块")
            Me.Visible = True
            Exit Sub
        End If

        Using AcTr As Transaction = AcDb.TransactionManager.StartTransaction
            Dim TmpEnt As Entity = AcTr.GetObject(BlkRefId, OpenMode.ForRead)
            ' The type is compared by its full name, so only a BlockReference passes; any other
            ' picked entity only shows a message.
            If TmpEnt.GetType.FullName <> "Autodesk.AutoCAD.DatabaseServices.BlockReference" Then
                MsgBox("选中不是一个图块")
            Else
                Dim CurrBlkRef As BlockReference = TmpEnt
                ' A changed dynamic block is inserted as an anonymous block; the name kept is that of
                ' the dynamic block.
                Dim CurrBtr As BlockTableRecord = AcTr.GetObject(CurrBlkRef.DynamicBlockTableRecord, OpenMode.ForRead)
                Dim CurrBlkName As String = CurrBtr.Name
                ' Refusing duplicates keeps BlockNames and ListBox1 the same length and in the
                ' same order.
                If Not BlockNames.Contains(CurrBlkName) Then
                    BlockNames.Add(CurrBlkName)
                    ListBox1.Items.Add(CurrBlkName)
                Else
                    MsgBox("该图块已在列表中")
                End If
            End If
        End Using
        Me.Visible = True
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Err.Clear()
        On Error Resume Next

        Dim UserBlockNames As String = ""
        For i = 0 To BlockNames.Count - 1
            ' Each name gets a "|" in front of it, so the names A and B give "|A|B", with a
            ' leading separator.
            UserBlockNames = UserBlockNames & "|" & BlockNames(i)
        Next
        ' With an empty list the string stays "" and writeRegStr is not called, so a value it
        ' stored earlier is left as it was.
        If UserBlockNames <> "" Then writeRegStr("BlockNames", UserBlockNames)
        Maindlg.visible = True
        Me.Close()
    End Sub

End Class

End Namespace
