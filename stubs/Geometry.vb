' Stands in for AutoCAD: the points of Autodesk.AutoCAD.Geometry and the colours of
' Autodesk.AutoCAD.Colors that the plug-in uses. A plain replacement, no part of AutoCAD.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public Function GetDistanceTo(point As Point2d) As Double
            Return Math.Sqrt((point.X - X) ^ 2 + (point.Y - Y) ^ 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Enum ColorMethod
        ByAci = 195
    End Enum

    Public NotInheritable Class Color
        Friend ReadOnly ColorIndex As Short

        Private Sub New(colorIndex As Short)
            Me.ColorIndex = colorIndex
        End Sub

        ''' <summary>
        ''' The colour method is ignored and only the index is kept, unlike AutoCAD, whose Color
        ''' also records the method it was made by.
        ''' </summary>
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Return New Color(colorIndex)
        End Function
    End Class
End Namespace
