Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports DWG_seperate2014
Imports Xunit

''' <summary>The rules on frame boxes that number the frames and keep one box per frame.</summary>
Public Class FrameRulesTests
    ''' <summary>
    ''' Corners at z = 0, so every box lies in the plan.
    ''' </summary>
    Private Shared Function Box(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Extents3d
        Return New Extents3d(New Point3d(x0, y0, 0), New Point3d(x1, y1, 0))
    End Function

    ' Two columns of two A3 frames, the lower left one set off a little to the right.
    Private Shared ReadOnly TopLeft As Extents3d = Box(0, 400, 420, 697), BottomLeft As Extents3d = Box(5, 0, 425, 297)
    ''' <summary>
    ''' The right column shares x = 500 for both frames, while the lower left frame starts at x = 5,
    ''' not 0, so the sorts must still group it with the left column.
    ''' </summary>
    Private Shared ReadOnly TopRight As Extents3d = Box(500, 400, 920, 697), BottomRight As Extents3d = Box(500, 0, 920, 297)

    ''' <summary>
    ''' Boards and BoardXY are shared fields, so each call sets the count to 4 and loads the boxes
    ''' in the reverse of the expected order before running the given sort in place.
    ''' </summary>
    Private Shared Function Sorted(sort As Action) As Extents3d()
        vallatro_seperate.Boards = 4
        vallatro_seperate.BoardXY(0) = BottomRight
        vallatro_seperate.BoardXY(1) = TopRight
        vallatro_seperate.BoardXY(2) = BottomLeft
        vallatro_seperate.BoardXY(3) = TopLeft
        sort()
        Return vallatro_seperate.BoardXY.Take(4).ToArray()
    End Function

    <Fact>
    Public Sub SortByWNumbersColumnsLeftToRightEachTopDown()
        ' By W, the lower left box at x = 5 stays in the left column, so the order is TopLeft,
        ' BottomLeft, then TopRight, BottomRight.
        Assert.Equal({TopLeft, BottomLeft, TopRight, BottomRight}, Sorted(AddressOf vallatro_seperate.SortBoardsByW))
    End Sub

    <Fact>
    Public Sub SortByZNumbersRowsTopDownEachLeftToRight()
        Assert.Equal({TopLeft, TopRight, BottomLeft, BottomRight}, Sorted(AddressOf vallatro_seperate.SortBoardsByZ))
    End Sub

    <Fact>
    Public Sub RecBoard1KeepsOneBoxPerFrame()
        ' inner lies wholly inside outer, and apart lies beside outer without touching it.
        Dim inner = Box(10, 10, 400, 280), outer = Box(0, 0, 420, 297), apart = Box(500, 0, 920, 297)
        vallatro_seperate.Boards = 0
        ' A box with no size is not counted.
        vallatro_seperate.RecBoard1(Box(0, 0, 0, 0))
        Assert.Equal(0, vallatro_seperate.Boards)
        ' When outer comes after inner, it replaces inner, so the count stays 1 and slot 0 holds
        ' outer.
        vallatro_seperate.RecBoard1(inner)
        vallatro_seperate.RecBoard1(outer)
        Assert.Equal(1, vallatro_seperate.Boards)
        Assert.Equal(outer, vallatro_seperate.BoardXY(0))
        ' Adding boxes that are already covered adds nothing, so only apart is added, as the
        ' second box.
        vallatro_seperate.RecBoard1(inner)
        vallatro_seperate.RecBoard1(outer)
        vallatro_seperate.RecBoard1(apart)
        Assert.Equal({outer, apart}, vallatro_seperate.BoardXY.Take(vallatro_seperate.Boards).ToArray())
    End Sub

    <Fact>
    Public Sub AflBTakesOnlyBoxesThatDoNotOverlapAsApart()
        ' wide runs from x = 0 to 1000; overlapping starts at 200, inside it, and apart starts at
        ' 1100, past its right edge.
        Dim wide = Box(0, 0, 1000, 100), overlapping = Box(200, 0, 1200, 100), apart = Box(1100, 0, 2100, 100)
        Assert.False(vallatro_seperate.AflB(wide, overlapping))
        Assert.True(vallatro_seperate.AflB(wide, apart))
        ' The class of the same name in DWG_seperate_space must give the same answers.
        Assert.False(DWG_seperate_space.vallatro_seperate.AflB(wide, overlapping))
        Assert.True(DWG_seperate_space.vallatro_seperate.AflB(wide, apart))
    End Sub

    <Fact>
    Public Sub ReadBlockNamesSaysWhetherItLoadedTheSavedNames()
        Cad.Open(Cad.Drawing(Path.Combine(Cad.NewFolder(), "a.dwg"), "LAYOUT|Model|0"))
        DWG_seperate_space.vallatro_seperate.BlockNames.Clear()
        ' Before any names are saved, ReadBlockNames returns False.
        Assert.False(vallatro_seperate.ReadBlockNames())
        ' The leading bar separates the names and yields no empty entry, so two names, TK and A,
        ' are read back.
        vallatro_seperate.writeRegStr("BlockNames", "|TK|A")
        Assert.True(vallatro_seperate.ReadBlockNames())
        Assert.Equal({"TK", "A"}, vallatro_seperate.BlockNames.Cast(Of String)())
        ' The second class reads the same saved value, so the store written by writeRegStr is
        ' shared by both.
        Assert.True(DWG_seperate_space.vallatro_seperate.ReadBlockNames())
        Assert.Equal({"TK", "A"}, DWG_seperate_space.vallatro_seperate.BlockNames.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub FindBoardsFromSSKeepsOneBoxPerFramePastFiftyFrames()
        ' Sixty A3 frames spaced 500 apart, from x = 0 to 29920, so the count passes fifty.
        Dim frames = Enumerable.Range(0, 60).Select(Function(n) Box(n * 500, 0, n * 500 + 420, 297)).ToArray()
        Cad.Open(Cad.Drawing(Path.Combine(Cad.NewFolder(), "a.dwg"), frames.Select(Function(b) Cad.Frame(b.MinPoint.X, 0, b.MaxPoint.X, 297)).Prepend("LAYOUT|Model|0").ToArray()))
        Dim ids As New ObjectIdCollection
        ' A Function is passed because FrenceWindow returns a value; it fills ids.
        Cad.Ui(Function() DWG_seperate_space.vallatro_seperate.FrenceWindow(ids))
        Dim idArray = Enumerable.Range(0, ids.Count).Select(Function(i) ids(i)).ToArray()
        Dim found As Extents3d() = Nothing
        ' FindBoardsFromSS hands its boxes back through found, in the same left-to-right order as
        ' the frames.
        Cad.Ui(Sub() vallatro_seperate.FindBoardsFromSS(idArray, found))
        Assert.Equal(frames, found)
        ' findBoardsXXX stores its result in the shared Boards and BoardXY, not in an argument.
        Cad.Ui(Sub() vallatro_seperate.findBoardsXXX())
        Assert.Equal(frames, vallatro_seperate.BoardXY.Take(vallatro_seperate.Boards))
        ' found is cleared so that the second class has to fill it again on its own.
        found = Nothing
        Cad.Ui(Sub() DWG_seperate_space.vallatro_seperate.FindBoardsFromSS(idArray, found))
        Assert.Equal(frames, found)
        Cad.Ui(Sub() DWG_seperate_space.vallatro_seperate.findBoardsXXX())
        Assert.Equal(frames, DWG_seperate_space.vallatro_seperate.BoardXY.Take(DWG_seperate_space.vallatro_seperate.Boards))
    End Sub
End Class
