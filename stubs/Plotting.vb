' Stands in for AutoCAD: plot settings (Autodesk.AutoCAD.DatabaseServices) and plotting
' (Autodesk.AutoCAD.PlottingServices) as the plug-in uses them. A plain replacement, no part of
' AutoCAD: it renders nothing and drives no device. A plot writes a text record of the sheet (device,
' media, style sheet, plot type, rotation, window and the entities plotted, in the records of
' DrawingFile.vb) to the plot file, or to the command line when there is no file name.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum PlotType
        Extents = 1
        Window = 4
    End Enum

    Public Enum StdScaleType
        ScaleToFit = 0
        StdScale1To1 = 16
    End Enum

    ''' <summary>
    ''' Only two of AutoCAD's four rotations are defined here; Degrees180 and Degrees270 are absent.
    ''' </summary>
    Public Enum PlotRotation
        Degrees000
        Degrees090
    End Enum

    Public Class PlotSettings
        Inherits DBObject
        Friend Device As String = "None", Media As String = "", StyleSheet As String = ""
        Friend Type As PlotType = PlotType.Extents, Window As Extents2d, Rotation As PlotRotation
        Public ReadOnly Property ModelType As Boolean

        Public Sub New(modelType As Boolean)
            Me.ModelType = modelType
        End Sub

        Public Sub CopyFrom(other As DBObject)
            Dim source = DirectCast(other, PlotSettings)
            Device = source.Device : Media = source.Media : StyleSheet = source.StyleSheet
            Type = source.Type : Window = source.Window : Rotation = source.Rotation
        End Sub
    End Class

    ''' <summary>A device or media that the plot configuration lacks is refused, as AutoCAD refuses it.</summary>
    Public NotInheritable Class PlotSettingsValidator
        Public Shared ReadOnly Property Current As New PlotSettingsValidator()

        Public Sub SetPlotWindowArea(plotSettings As PlotSettings, window As Extents2d)
            plotSettings.Window = window
        End Sub

        Public Sub SetPlotType(plotSettings As PlotSettings, plotType As PlotType)
            plotSettings.Type = plotType
        End Sub

        ''' <summary>The stand-in's devices, media and styles do not change, so there is nothing to refresh.</summary>
        Public Sub RefreshLists(plotSettings As PlotSettings)
        End Sub

        Public Sub SetCurrentStyleSheet(plotSettings As PlotSettings, styleSheetName As String)
            plotSettings.StyleSheet = styleSheetName
        End Sub

        ''' <summary>The stand-in plots at no scale, so the scale settings change nothing.</summary>
        Public Sub SetUseStandardScale(plotSettings As PlotSettings, useStandard As Boolean)
        End Sub

        Public Sub SetStdScaleType(plotSettings As PlotSettings, scaleType As StdScaleType)
        End Sub

        ''' <summary>
        ''' The centring flag is not kept, unlike AutoCAD, where this sets the plot settings'
        ''' PlotCentered.
        ''' </summary>
        Public Sub SetPlotCentered(plotSettings As PlotSettings, isCentered As Boolean)
        End Sub

        Public Sub SetPlotRotation(plotSettings As PlotSettings, rotationType As PlotRotation)
            plotSettings.Rotation = rotationType
        End Sub

        Public Sub SetPlotConfigurationName(plotSettings As PlotSettings, plotDeviceName As String, mediaName As String)
            PlottingServices.PlotConfigManager.Find(plotDeviceName).CheckMedia(mediaName)
            plotSettings.Device = plotDeviceName
            plotSettings.Media = mediaName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.PlottingServices
    Public Class PlotConfigInfo
        Public ReadOnly Property DeviceName As String

        Friend Sub New(deviceName As String)
            Me.DeviceName = deviceName
        End Sub
    End Class

    Public Class PlotConfigInfoCollection
        Friend ReadOnly Items As New List(Of PlotConfigInfo)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PlotConfigInfo
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class MediaBounds
        Public ReadOnly Property LowerLeftPrintableArea As Point2d
        Public ReadOnly Property UpperRightPrintableArea As Point2d

        Friend Sub New(lowerLeft As Point2d, upperRight As Point2d)
            LowerLeftPrintableArea = lowerLeft
            UpperRightPrintableArea = upperRight
        End Sub
    End Class

    ''' <summary>Every device takes the same sheets: the ISO A sizes landscape and ANSI A portrait.</summary>
    Public Class PlotConfig
        Friend ReadOnly DeviceName As String
        Public ReadOnly Property CanonicalMediaNames As New StringCollection()

        Friend Sub New(deviceName As String)
            Me.DeviceName = deviceName
            CanonicalMediaNames.AddRange({"ISO_A0_(1189.00_x_841.00_MM)", "ISO_A1_(841.00_x_594.00_MM)", "ISO_A2_(594.00_x_420.00_MM)",
                                          "ISO_A3_(420.00_x_297.00_MM)", "ISO_A4_(297.00_x_210.00_MM)", "ANSI_A_(8.50_x_11.00_Inches)"})
        End Sub

        ''' <summary>Refuses a media name that the device lacks.</summary>
        Friend Sub CheckMedia(canonicalName As String)
            If Not CanonicalMediaNames.Contains(canonicalName) Then Throw New ArgumentException("eInvalidInput: no media " & canonicalName)
        End Sub

        ''' <summary>For example "A1 (841.00 x 594.00 MM)".</summary>
        Public Function GetLocalMediaName(canonicalName As String) As String
            Return canonicalName.Replace("ISO_", "").Replace("_"c, " "c)
        End Function

        ''' <summary>The whole sheet is printable; its size, in millimetres, is read from the media name.</summary>
        Public Function GetMediaBounds(canonicalName As String) As MediaBounds
            CheckMedia(canonicalName)
            Dim size = Regex.Match(canonicalName, "\(([\d.]+)_x_([\d.]+)_(\w+)\)")
            Dim unit = If(size.Groups(3).Value = "Inches", 25.4, 1)
            Return New MediaBounds(New Point2d(0, 0), New Point2d(Double.Parse(size.Groups(1).Value, CultureInfo.InvariantCulture) * unit,
                                                                  Double.Parse(size.Groups(2).Value, CultureInfo.InvariantCulture) * unit))
        End Function
    End Class

    Public NotInheritable Class PlotConfigManager
        Private Shared ReadOnly configs As New List(Of PlotConfig) From {
            New PlotConfig("DWG To PDF.pc3"), New PlotConfig("Adobe PDF"), New PlotConfig("DWF6 ePlot.pc3"),
            New PlotConfig("PublishToWeb JPG.pc3"), New PlotConfig("PublishToWeb PNG.pc3"), New PlotConfig("Office Laser Printer")}

        Public Shared ReadOnly Property CurrentConfig As PlotConfig = configs(0)

        ''' <summary>
        ''' The list is fixed to the six configurations above, unlike AutoCAD, which lists the plot
        ''' devices installed on the machine.
        ''' </summary>
        Public Shared ReadOnly Property Devices As PlotConfigInfoCollection
            Get
                Dim all As New PlotConfigInfoCollection()
                all.Items.AddRange(configs.Select(Function(c) New PlotConfigInfo(c.DeviceName)))
                Return all
            End Get
        End Property

        Friend Shared Function Find(deviceName As String) As PlotConfig
            Dim config = configs.FirstOrDefault(Function(c) c.DeviceName.Equals(deviceName, StringComparison.OrdinalIgnoreCase))
            If config Is Nothing Then Throw New ArgumentException("eInvalidInput: no plot device " & deviceName)
            Return config
        End Function

        Public Shared Sub SetCurrentConfig(deviceName As String)
            _CurrentConfig = Find(deviceName)
        End Sub

        ''' <summary>Full paths of the .ctb files, in Windows form.</summary>
        Public Shared ReadOnly Property ColorDependentPlotStyles As StringCollection
            Get
                ' These are the same three file names under the application's folder every time,
                ' whether or not the files exist, unlike AutoCAD, which lists the .ctb files found
                ' in its plot styles folders.
                Dim styles As New StringCollection()
                Dim folder = AppDomain.CurrentDomain.BaseDirectory.Replace("/"c, "\"c).TrimEnd("\"c) & "\Plot Styles\"
                styles.AddRange({folder & "acad.ctb", folder & "Grayscale.ctb", folder & "monochrome.ctb"})
                Return styles
            End Get
        End Property
    End Class

    Public Class PlotInfo
        Public Property Layout As ObjectId
        Public Property OverrideSettings As PlotSettings
        Friend Validated As Boolean

        ''' <summary>The override, or else the layout's own settings.</summary>
        Friend Function Settings() As PlotSettings
            Return If(OverrideSettings, DirectCast(Layout.GetObject(OpenMode.ForRead), PlotSettings))
        End Function
    End Class

    Public Enum MatchingPolicy
        MatchEnabled = 1
    End Enum

    Public Class PlotInfoValidator
        Public Property MediaMatchingPolicy As MatchingPolicy

        ''' <summary>A plot needs a device of the configuration ("None" is not one).</summary>
        Public Sub Validate(info As PlotInfo)
            ' Only the device name is checked; MediaMatchingPolicy is never read and the media is
            ' not matched, unlike AutoCAD's validator, which matches media according to that
            ' policy.
            PlotConfigManager.Find(info.Settings().Device)
            info.Validated = True
        End Sub
    End Class

    Public Enum ProcessPlotState
        NotPlotting
        BackgroundPlotInProgress
        ForegroundPlotInProgress
    End Enum

    Public NotInheritable Class PlotFactory
        Friend Shared State As ProcessPlotState

        Public Shared ReadOnly Property ProcessPlotState As ProcessPlotState
            Get
                Return State
            End Get
        End Property

        Public Shared Function CreatePublishEngine() As PlotEngine
            Return New PlotEngine()
        End Function
    End Class

    Public Class PlotPageInfo
    End Class

    Public Class PlotEngine
        Implements IDisposable
        Private info As PlotInfo, fileName As String, toFile As Boolean

        Public Sub BeginPlot(plotProgress As PlotProgressDialog, parameters As Object)
            PlotFactory.State = ProcessPlotState.ForegroundPlotInProgress
        End Sub

        Public Sub BeginDocument(plotInfo As PlotInfo, documentName As String, parameters As Object, copies As Integer, plotToFile As Boolean, fileName As String)
            ' The copies argument is ignored, so one sheet record is written however many copies
            ' are asked for, where AutoCAD plots that many.
            If Not plotInfo.Validated Then Throw New InvalidOperationException("eInvalidPlotInfo")
            info = plotInfo
            Me.fileName = fileName
            toFile = plotToFile
        End Sub

        ''' <summary>
        ''' The PlotInfo given here is ignored and EndDocument uses the one from BeginDocument,
        ''' while AutoCAD plots each page with the PlotInfo passed to its BeginPage.
        ''' </summary>
        Public Sub BeginPage(pageInfo As PlotPageInfo, plotInfo As PlotInfo, lastPage As Boolean, parameters As Object)
        End Sub

        Public Sub BeginGenerateGraphics(parameters As Object)
        End Sub

        Public Sub EndGenerateGraphics(parameters As Object)
        End Sub

        Public Sub EndPage(parameters As Object)
        End Sub

        ''' <summary>The sheet: its settings, then the plotted layout's entities on plottable layers that lie in the window.</summary>
        Public Sub EndDocument(parameters As Object)
            Dim s = info.Settings()
            Dim layout = DirectCast(info.Layout.GetObject(OpenMode.ForRead), Layout)
            Dim db = layout.ObjectId.Db
            Dim sheet As New List(Of String) From {
                "Device: " & s.Device, "Media: " & s.Media, "Style sheet: " & s.StyleSheet, "Plot type: " & s.Type.ToString(),
                "Rotation: " & s.Rotation.ToString(), "Layout: " & layout.LayoutName, "Window: " & s.Window.MinPoint.ToString() & "-" & s.Window.MaxPoint.ToString()}
            For Each e In layout.Block.Entities()
                If db.Layers.Has(e.Layer) AndAlso Not DirectCast(db.Open(db.Layers(e.Layer), False), LayerTableRecord).IsPlottable Then Continue For
                Dim ext = e.GeometricExtents
                If s.Type <> PlotType.Window OrElse ext.MinPoint.X >= s.Window.MinPoint.X - 0.000001 AndAlso ext.MinPoint.Y >= s.Window.MinPoint.Y - 0.000001 AndAlso
                        ext.MaxPoint.X <= s.Window.MaxPoint.X + 0.000001 AndAlso ext.MaxPoint.Y <= s.Window.MaxPoint.Y + 0.000001 Then
                    sheet.Add(DrawingFile.Format(e))
                End If
            Next
            If toFile AndAlso Not String.IsNullOrEmpty(fileName) Then
                IO.File.WriteAllLines(fileName, sheet)
            Else
                CommandLine.Out.WriteLine(String.Join(Environment.NewLine, sheet))
            End If
        End Sub

        Public Sub EndPlot(parameters As Object)
            PlotFactory.State = ProcessPlotState.NotPlotting
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            PlotFactory.State = ProcessPlotState.NotPlotting
        End Sub
    End Class

    Public Enum PlotMessageIndex
        DialogTitle
        CancelJobButtonMessage
        CancelSheetButtonMessage
        SheetSetProgressCaption
        SheetProgressCaption
        Status
        SheetName
    End Enum

    ''' <summary>The texts of a progress dialog, by their index.</summary>
    Public Class PlotMessages
        Private ReadOnly texts As New Dictionary(Of PlotMessageIndex, String)

        Default Public Property Item(index As PlotMessageIndex) As String
            Get
                Dim text As String = Nothing
                texts.TryGetValue(index, text)
                Return text
            End Get
            Set(value As String)
                texts(index) = value
            End Set
        End Property
    End Class

    ''' <summary>Keeps what it is told; the stand-in shows no progress.</summary>
    Public Class PlotProgressDialog
        Implements IDisposable
        Public ReadOnly Property PlotMsgString As New PlotMessages()
        Public Property LowerPlotProgressRange As Integer
        Public Property UpperPlotProgressRange As Integer
        Public Property PlotProgressPos As Integer
        Public Property LowerSheetProgressRange As Integer
        Public Property UpperSheetProgressRange As Integer
        Public Property SheetProgressPos As Integer
        Public Property IsVisible As Boolean

        Public Sub New(isPreview As Boolean, numberOfSheets As Integer, showCancelSheetButton As Boolean)
        End Sub

        Public Sub set_PlotMsgString(index As PlotMessageIndex, value As String)
            PlotMsgString(index) = value
        End Sub

        Public Sub OnBeginPlot()
        End Sub

        Public Sub OnEndPlot()
        End Sub

        Public Sub OnBeginSheet()
        End Sub

        Public Sub OnEndSheet()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
