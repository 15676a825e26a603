Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports DWG_seperate2014
Imports Xunit

''' <summary>The rules on frame boxes that number the frames and keep one box per frame.</summary>
Public Class FrameRulesTests
    Private Shared Function Box(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Extents3d
        Return New Extents3d(New Point3d(x0, y0, 0), New Point3d(x1, y1, 0))
    End Function

    ' Two columns of two A3 frames, the lower left one set off a little to the right.
    Private Shared ReadOnly TopLeft As Extents3d = Box(0, 400, 420, 697), BottomLeft As Extents3d = Box(5, 0, 425, 297)
    Private Shared ReadOnly TopRight As Extents3d = Box(500, 400, 920, 697), BottomRight As Extents3d = Box(500, 0, 920, 297)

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
        Assert.Equal({TopLeft, BottomLeft, TopRight, BottomRight}, Sorted(AddressOf vallatro_seperate.SortBoardsByW))
    End Sub

    <Fact>
    Public Sub SortByZNumbersRowsTopDownEachLeftToRight()
        Assert.Equal({TopLeft, TopRight, BottomLeft, BottomRight}, Sorted(AddressOf vallatro_seperate.SortBoardsByZ))
    End Sub

    <Fact>
    Public Sub RecBoard1KeepsOneBoxPerFrame()
        Dim inner = Box(10, 10, 400, 280), outer = Box(0, 0, 420, 297), apart = Box(500, 0, 920, 297)
        vallatro_seperate.Boards = 0
        vallatro_seperate.RecBoard1(Box(0, 0, 0, 0))
        Assert.Equal(0, vallatro_seperate.Boards)
        vallatro_seperate.RecBoard1(inner)
        vallatro_seperate.RecBoard1(outer)
        Assert.Equal(1, vallatro_seperate.Boards)
        Assert.Equal(outer, vallatro_seperate.BoardXY(0))
        vallatro_seperate.RecBoard1(inner)
        vallatro_seperate.RecBoard1(outer)
        vallatro_seperate.RecBoard1(apart)
        Assert.Equal({outer, apart}, vallatro_seperate.BoardXY.Take(vallatro_seperate.Boards).ToArray())
    End Sub
End Class
