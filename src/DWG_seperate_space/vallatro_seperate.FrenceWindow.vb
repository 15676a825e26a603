Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace DWG_seperate_space
Partial Module vallatro_seperate
    ''' <summary>
    ''' Selects the frame candidates (light or heavy polylines and block references, the filter of
    ''' CrossWindow) with a crossing window over the drawing's extents from AskExt and adds their
    ''' ids to ids. False when the selection fails.
    ''' </summary>
    Public Function FrenceWindow(ByVal ids As ObjectIdCollection) As Boolean
        Dim minP As Point3d
        Dim maxP As Point3d
        AskExt(minP, maxP)
        Dim acSelFtype As TypedValue() = New TypedValue() { _
            New TypedValue(DxfCode.Operator, "<OR"), New TypedValue(DxfCode.Start, "LWPOLYLINE"), New TypedValue(DxfCode.Start, "POLYLINE"), _
            New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.Operator, "OR>")}
        Dim acSSPrompt As PromptSelectionResult = Application.DocumentManager.MdiActiveDocument.Editor.SelectCrossingWindow(minP, maxP, New SelectionFilter(acSelFtype))
        If acSSPrompt.Status <> PromptStatus.OK Then Return False
        For Each id As ObjectId In acSSPrompt.Value.GetObjectIds()
            ids.Add(id)
        Next
        Return True
    End Function
End Module
End Namespace
