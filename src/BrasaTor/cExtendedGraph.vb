' Hosts a chart that plots five telemetry series against elapsed time inside a docked panel, and
' keeps each accepted sample in per-series lists so the samples can be converted, cleared and
' exported to CSV. Each series gets two overlapping chart areas. One area draws the line. The
' other holds a transparent mirror series at index plus CST_NumSeries and draws only that series'
' coloured Y axis labels, at pixel offsets that are turned into percentages whenever the chart is
' laid out. Callers on any thread feed samples through Data_AddTelemetryPoint or
' Data_AddTelemetryDataGroup, which marshal to the UI thread, scale Voltage and Temperature, stamp
' each sample from two stopwatches and slide the shared X window. Play, pause, record, range,
' marker and unit changes each rebuild the immutable GraphOptions value, and SyncLock_Telemetry
' guards the lists and chart points while they are filled, converted, cleared or exported.
Option Explicit On

''' <summary>
''' A Graph control.
''' </summary>
Public Class cExtendedGraph
    Inherits Panel

    Public Enum eGraphStopwatchStatus
        swStart
        swStop
        swReset
        swRestart
    End Enum

    ''' <summary>
    ''' The different possible Series.
    ''' </summary>
    Public Enum eSeries
        ''' <summary>
        ''' Values 0-4 index the chart series, chart areas, colours and names, while Status (5)
        ''' exists only as a sixth telemetry list and a CSV column and is never plotted.
        ''' </summary>
        Position
        Speed
        Current
        Voltage
        Temperature
        Status
    End Enum

    ''' <summary>
    ''' One stored sample; the lists in Telemetry hold these in arrival order and are the source for
    ''' unit conversion and export.
    ''' </summary>
    Private Structure sSeriesTelemetryPoint

        Public Value As Double
        ''' <summary>
        ''' Milliseconds from swRealWorld, which InitTimeKeeping restarts; export sorts and groups
        ''' rows by this value.
        ''' </summary>
        Public TimeStampReal As Long
        ''' <summary>
        ''' Milliseconds from swGraph; divided by 1000 it becomes the point's X value in seconds.
        ''' </summary>
        Public TimeStampGraph As Long
        ''' <summary>
        ''' Copy of GraphOptions.Record at arrival; Data_Export keeps only points with True unless
        ''' everything is exported.
        ''' </summary>
        Public Record As Boolean

        Public Sub New(ByVal mValue As Double, ByVal mTimeStampReal As Long, ByVal mTimeStampGraph As Long, Optional ByVal mRecord As Boolean = True)
            Value = mValue
            TimeStampReal = mTimeStampReal
            TimeStampGraph = mTimeStampGraph
            Record = mRecord
        End Sub
    End Structure

    ''' <summary>
    ''' Immutable per-series settings; a field is changed by building a new value from the old one,
    ''' as Series_SetVisibility and Series_SetQuery do.
    ''' </summary>
    Public Structure sOptionsSeries
        Public Const CST_DEFAULT_Query As Boolean = True
        Public Const CST_DEFAULT_Visibility As Boolean = True

        Public ReadOnly Property Query As Boolean
        Public ReadOnly Property Visibility As Boolean
        Public ReadOnly Property Color As Color

        Public Sub New(ByVal mQuery As Boolean, ByVal mVisibility As Boolean, ByVal mColor As Color)
            Me.Query = mQuery
            Me.Visibility = mVisibility
            Me.Color = mColor
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("Query={0}; Visibility={1}; Color={2}", Query, Visibility, Color)
        End Function
    End Structure

    ''' <summary>
    ''' Immutable snapshot of all graph settings; because every property is read-only, each setter
    ''' below replaces GraphOptions with a copy that differs in a single field.
    ''' </summary>
    Public Structure sOptionsGraph
        Public Const CST_DEFAULT_Query As Boolean = True
        Public Const CST_DEFAULT_Visibility As Boolean = True

        Public Enum eTempCF
            Celsius
            Fahrenheit
        End Enum

        ''' <summary>
        ''' InitSeries and Graph_ChangeMarkerStyle cast these values straight to the charting
        ''' MarkerStyle, so the numbers must stay equal to that library's None, Square, Circle and
        ''' Diamond values; they are also the keys of MarkerStyleToSize.
        ''' </summary>
        Public Enum eMarkerStyle
            Circle = 2
            Diamond = 3
            Square = 1
            None = 0
        End Enum

        ''' <summary>
        ''' Values are the width of the X window in seconds, and one fifth of that is the gridline
        ''' interval; InfiniteZoom (-1) makes the add methods keep the window starting at 0 and
        ''' growing with the data.
        ''' </summary>
        Public Enum eGraphRange
            InfiniteZoom = -1
            Seconds10 = 10
            Seconds30 = 30
            Seconds60 = 60
            Seconds300 = 300
        End Enum

        Public ReadOnly Property SeriesOptions As sOptionsSeries()
        Public ReadOnly Property Range As eGraphRange
        Public ReadOnly Property MarkerStyle As eMarkerStyle
        Public ReadOnly Property TempCF As eTempCF
        Public ReadOnly Property Play As Boolean
        Public ReadOnly Property Pause As Boolean
        Public ReadOnly Property Record As Boolean

        ''' <summary>
        ''' The optional defaults give Celsius, playing, not paused and recording.
        ''' </summary>
        Public Sub New(ByVal mSeriesOptions As sOptionsSeries(), ByVal mRange As eGraphRange, ByVal mMarkerStyle As eMarkerStyle, Optional ByVal mTempCF As eTempCF = eTempCF.Celsius, Optional ByVal mPlay As Boolean = True, Optional ByVal mPause As Boolean = False, Optional ByVal mRecord As Boolean = True)
            SeriesOptions = mSeriesOptions
            Range = mRange
            MarkerStyle = mMarkerStyle
            TempCF = mTempCF
            Play = mPlay
            Pause = mPause
            Record = mRecord
        End Sub
    End Structure

    ''' <summary>
    ''' Signatures used with Control.Invoke so that the public data methods can run themselves again
    ''' on the UI thread when called from another thread.
    ''' </summary>
    Private Delegate Function DELEGATE_Data_Clear_Series(ByVal Series As eSeries) As Boolean
    Private Delegate Function DELEGATE_Data_Clear() As Boolean
    Private Delegate Function DELEGATE_Data_AddTelemetryDataGroup(ByVal DataGroup As LinkedList(Of Tuple(Of eSeries, Integer))) As Boolean
    Private Delegate Function DELEGATE_Data_AddTelemetryPoint(ByVal Series As eSeries, ByVal Data As Double) As Boolean

    ''' <summary>
    ''' Flattens a telemetry point together with its series for export; both comparison interfaces
    ''' order by real timestamp and then by series number, so List.Sort puts simultaneous samples
    ''' next to each other in column order.
    ''' </summary>
    Private Class cSortableDataPoint
        Implements IComparer(Of cSortableDataPoint)
        Implements IComparable(Of cSortableDataPoint)

        Public TimestampReal As Long
        Public TimestampGraph As Long
        Public Series As eSeries
        Public Value As Double

        Sub New()
        End Sub

        Sub New(ByVal DataPoint As sSeriesTelemetryPoint, ByVal nSeries As eSeries)
            TimestampReal = DataPoint.TimeStampReal
            TimestampGraph = DataPoint.TimeStampGraph
            Series = nSeries
            Value = DataPoint.Value
        End Sub

        ''' <summary>
        ''' Example: (1000 ms, Current) sorts after (1000 ms, Speed) because Speed is 1 and Current
        ''' is 2, and both sort before (1001 ms, Position).
        ''' </summary>
        Function Compare(ByVal x As cSortableDataPoint, ByVal y As cSortableDataPoint) As Integer Implements System.Collections.Generic.IComparer(Of cSortableDataPoint).Compare
            If (x.TimestampReal = y.TimestampReal) Then
                Return x.Series.CompareTo(y.Series)
            End If

            Return x.TimestampReal.CompareTo(y.TimestampReal)
        End Function

        ''' <summary>
        ''' List.Sort() without a comparer uses this, so it must keep the same ordering as Compare.
        ''' </summary>
        Function CompareTo(ByVal other As cSortableDataPoint) As Integer Implements System.IComparable(Of cSortableDataPoint).CompareTo
            If (Me.TimestampReal = other.TimestampReal) Then
                Return Me.Series.CompareTo(other.Series)
            End If

            Return Me.TimestampReal.CompareTo(other.TimestampReal)
        End Function

        ''' <summary>
        ''' Debug text such as "1200 ms; Speed; 1500;".
        ''' </summary>
        Function ToString() As String
            Return String.Format("{0} ms; {1}; {2};", TimestampReal, Series, Value)
        End Function
    End Class

    '
    ' CONSTANTES
    '
    ''' <summary>
    ''' The default value of <see cref="sOptionsGraph"/>.Range.
    ''' </summary>
    Public Const CST_DEFAULT_GraphRange As Double = 30.0

    ''' <summary>
    ''' Maps eMarkerStyle to a marker size in pixels; it is shared by all instances and filled by
    ''' InitConstants, which has to run before InitSeries reads it.
    ''' </summary>
    Private Shared ReadOnly Property MarkerStyleToSize As Hashtable = New Hashtable
    Private Const CST_DEFAULT_GraphLineType As DataVisualization.Charting.SeriesChartType = DataVisualization.Charting.SeriesChartType.Line
    Private Const CST_DEFAULT_GraphLineWidth As Integer = 2
    Private Const CST_DEFAULT_GraphMarkerStyle As DataVisualization.Charting.MarkerStyle = DataVisualization.Charting.MarkerStyle.Circle
    Private Const CST_DEFAULT_GraphMarkerSize_Circle As Integer = 6
    Private Const CST_DEFAULT_GraphMarkerSize_Diamond As Integer = 8
    Private Const CST_DEFAULT_GraphMarkerSize_Square As Integer = 6
    Private Const CST_DEFAULT_GraphMarkerSize_None As Integer = 0
    Private Const CST_DEFAULT_GraphMarkerWidth As Integer = 1
    ''' <summary>
    ''' Pixel offsets that UpdateDisplayRatios converts into percentages of the chart width; entry 0
    ''' is the left edge of every graph plot, and entries 0-4 are the left edges of the five Y axis
    ''' plots.
    ''' </summary>
    Private ReadOnly CST_DEFAULT_ChartArea_PosX As Double() = {247.2, 173.04, 127.72, 78.28, 41.2, 0}
    ''' <summary>
    ''' Pixel heights converted against the chart height; entry 0 is the top margin and entry 1 the
    ''' bottom margin of every inner plot.
    ''' </summary>
    Private ReadOnly CST_DEFAULT_ChartArea_PosY As Double() = {17.42, 52.26, 17, 17}
    ''' <summary>
    ''' Pixel gap kept to the right of each graph plot.
    ''' </summary>
    Private ReadOnly CST_DEFAULT_ChartArea_RHS_Border As Double = 16.48
    ''' <summary>
    ''' Pixel width of each Y axis plot.
    ''' </summary>
    Private ReadOnly CST_DEFAULT_ChartArea_Axis_Width As Double = 82.4

    ''' <summary>
    ''' The number of Series displayed in the current graph.
    ''' </summary>
    Public Const CST_NumSeries As Integer = 5

    ''' <summary>
    '''  The names of the series displayed in the graph.
    ''' </summary>
    Public Shared ReadOnly Property CST_SeriesName As String() = {"Position", "Speed", "Current", "Voltage", "Temperature"}

    ''' <summary>
    ''' The colors associated with each of the displayed series.
    ''' </summary>
    Public Shared ReadOnly Property CST_SeriesColor As Color() = {Color.CornflowerBlue, Color.Green, Color.FromArgb(255, 0, 00), Color.Yellow, Color.LightGray}

    ''' <summary>
    ''' Data_Clear replaces this whole object; because the field is WithEvents, assigning a new
    ''' chart moves the Paint handler onto it.
    ''' </summary>
    Private WithEvents TGraph As DataVisualization.Charting.Chart


    ''' <summary>
    ''' Helps make sure only values reported for the past XX seconds are displayed. <see cref="sOptionsGraph"/>.Range.
    ''' </summary>
    Private swRealWorld As New Stopwatch

    ''' <summary>
    ''' Monitors graph activate/pause cycles in order to set the display in the correct position. <see cref="sOptionsGraph"/>.Play / <see cref="sOptionsGraph"/>.Pause.
    ''' </summary>
    Private swGraph As New Stopwatch

    ''' <summary>
    ''' Holds the X positions of the chart areas, as a "percent" of the total width,
    ''' which will result in the required number of pixels needed for screen display.
    ''' </summary>
    Private ChartArea_PosX(5) As Double

    ''' <summary>
    ''' Percent form of CST_DEFAULT_ChartArea_PosY, refreshed together with the X ratios.
    ''' </summary>
    Private ChartArea_PosY(3) As Double

    ''' <summary>
    ''' Percent form of the right border; it stays 0 until UpdateDisplayRatios first runs.
    ''' </summary>
    Private ChartArea_RHS_Border As Double = 0

    Private ChartArea_Axis_Width As Double = 0

    ''' <summary>
    ''' The setters replace this value rather than edit it, but its SeriesOptions array is passed
    ''' along and shared between the old and new values.
    ''' </summary>
    Public GraphOptions As sOptionsGraph

    ''' <summary>
    ''' Held by every add, clear, convert and export path around Telemetry and the chart points.
    ''' </summary>
    Private SyncLock_Telemetry As Object = New Object
    ''' <summary>
    ''' Six lists indexed by eSeries, Status included; Graph_ToggleDisplayTemperatureCF replaces
    ''' element 4 with a converted list instead of editing it.
    ''' </summary>
    Private Telemetry As LinkedList(Of sSeriesTelemetryPoint)() = {New LinkedList(Of sSeriesTelemetryPoint), New LinkedList(Of sSeriesTelemetryPoint), New LinkedList(Of sSeriesTelemetryPoint), New LinkedList(Of sSeriesTelemetryPoint), New LinkedList(Of sSeriesTelemetryPoint), New LinkedList(Of sSeriesTelemetryPoint)}

    ''' <summary>
    ''' Fills the parent first, then builds the chart; InitConstants runs first because InitSeries
    ''' looks up marker sizes.
    ''' </summary>
    Public Sub New()
        Dock = DockStyle.Fill

        InitConstants()
        InitTGraph()
    End Sub

    Private Sub InitConstants()
        MarkerStyleToSize(sOptionsGraph.eMarkerStyle.Circle) = CST_DEFAULT_GraphMarkerSize_Circle
        MarkerStyleToSize(sOptionsGraph.eMarkerStyle.Diamond) = CST_DEFAULT_GraphMarkerSize_Diamond
        MarkerStyleToSize(sOptionsGraph.eMarkerStyle.Square) = CST_DEFAULT_GraphMarkerSize_Square
        MarkerStyleToSize(sOptionsGraph.eMarkerStyle.None) = CST_DEFAULT_GraphMarkerSize_None
    End Sub

    ''' <summary>
    ''' Creates and configures a new chart; Data_Clear passes False so the current GraphOptions
    ''' survive. The order matters: options supply series colours, markers and the axis range; areas
    ''' must exist before their shapes are set; and series refer to areas by name.
    ''' </summary>
    Private Sub InitTGraph(Optional ByVal nvInitGraphOptions As Boolean = True)
        '
        'TGraph
        '
        TGraph = New DataVisualization.Charting.Chart()
        ' Added before configuration so the chart docks inside this panel and takes its size,
        ' which UpdateDisplayRatios divides by.
        Controls.Add(TGraph)

        '
        'Common UI Settings for TGraph
        '
        With TGraph
            ' Emptying every collection lets the index-based access below (areas and series 0-9)
            ' line up with eSeries.
            .Annotations.Clear()
            .ChartAreas.Clear()
            .Legends.Clear()
            .Series.Clear()

            .BackColor = Color.Transparent
            .Dock = DockStyle.Fill
            .Location = New Point(0, 0)
            .Name = "TGraph"
        End With

        '
        ' Init
        '
        If nvInitGraphOptions Then InitGraphOptions()
        ' Restarts real-time stamps, so after Data_Clear new samples count from zero again.
        InitTimeKeeping()
        InitChartAreas()
        InitChartAreasShape()
        InitSeries()
        InitAxis()
    End Sub

    Private Sub InitGraphOptions()
        ' One entry for each plotted series (0-4); Status has none, which is one reason the series
        ' setters reject index 5.
        Dim AllSeriesOptions(CST_NumSeries - 1) As sOptionsSeries

        AllSeriesOptions(0) = New sOptionsSeries(True, True, CST_SeriesColor(eSeries.Position))
        AllSeriesOptions(1) = New sOptionsSeries(True, True, CST_SeriesColor(eSeries.Speed))
        AllSeriesOptions(2) = New sOptionsSeries(True, True, CST_SeriesColor(eSeries.Current))
        AllSeriesOptions(3) = New sOptionsSeries(True, True, CST_SeriesColor(eSeries.Voltage))
        AllSeriesOptions(4) = New sOptionsSeries(True, True, CST_SeriesColor(eSeries.Temperature))

        ' Starts with a 30 second window, circle markers and the constructor defaults for units,
        ' play, pause and record.
        GraphOptions = New sOptionsGraph(AllSeriesOptions, sOptionsGraph.eGraphRange.Seconds30, sOptionsGraph.eMarkerStyle.Circle)
    End Sub

    Private Sub InitTimeKeeping()
        swRealWorld.Restart()
    End Sub

    ''' <summary>
    ''' Creates areas 0-4 for the lines and 5-9 for the Y axes; all of them cover the whole chart
    ''' and overlap, and only their inner plot positions separate where each one draws.
    ''' </summary>
    Private Sub InitChartAreas()
        '
        ' Graph Chart Areas
        '
        For i As Integer = 0 To CST_NumSeries - 1 Step 1
            TGraph.ChartAreas.Add(New DataVisualization.Charting.ChartArea(String.Format("ChartArea_Graph{0}", i)))
            With TGraph.ChartAreas(i)
                .BackColor = Color.Transparent
                ' 100 by 100 percent places every area over the full control.
                .Position.FromRectangleF(New RectangleF(0, 0, 100, 100))
            End With
        Next

        '
        ' Y Axis Chart Areas
        '
        For i As Integer = 0 To CST_NumSeries - 1 Step 1
            TGraph.ChartAreas.Add(New DataVisualization.Charting.ChartArea(String.Format("ChartArea_YAxis{0}", i)))
            With TGraph.ChartAreas(i + CST_NumSeries)
                .BackColor = Color.Transparent
                .Position.FromRectangleF(New RectangleF(0, 0, 100, 100))
            End With
        Next
    End Sub

    Private Sub InitChartAreasShape()
        '
        ' Shapes
        ' Sets the position of the chart area relative to the control
        ' AKA IS REQUIRED FOR PROPER DISPLAY OF THE CHART AREAS ON THE CONTROL
        '
        UpdateDisplayRatios()

        '
        ' Shapes
        ' Sets the position of the inner plot area relative to the chart area.
        ' AKA IS REQUIRED FOR PROPER DISPLAY OF EVERYTHING NOT TO THE EDGES OF CONTROL
        '
        UpdateChartAreaInnerPlots()
    End Sub

    ''' <summary>
    ''' Series j is drawn in area j and named like "Speed_Graph1"; the add methods rely on the
    ''' series index being equal to the eSeries value.
    ''' </summary>
    Private Sub InitSeries()

        For j As Integer = 0 To CST_NumSeries - 1 Step 1
            TGraph.Series.Add(New DataVisualization.Charting.Series)
            With TGraph.Series(j)
                .ChartArea = TGraph.ChartAreas(j).Name
                .Name = String.Format("{1}_Graph{0}", j, CST_SeriesName(j))

                .Color = GraphOptions.SeriesOptions(j).Color
                .ChartType = CST_DEFAULT_GraphLineType
                .BorderWidth = CST_DEFAULT_GraphLineWidth

                ' This cast relies on eMarkerStyle using the library's numbering.
                .MarkerStyle = CType(GraphOptions.MarkerStyle, DataVisualization.Charting.MarkerStyle)
                ' The Hashtable returns Object, hence the CInt; for example, Diamond gives 8.
                .MarkerSize = CInt(MarkerStyleToSize.Item(GraphOptions.MarkerStyle))
                .MarkerBorderWidth = CST_DEFAULT_GraphMarkerWidth
            End With
        Next

        ' Series 5-9 mirror series 0-4 in the axis areas (index + CST_NumSeries). Each carries the same
        ' points, so its Y labels scale to the same data range as the visible line.
        For j As Integer = 0 To CST_NumSeries - 1 Step 1
            TGraph.Series.Add(New DataVisualization.Charting.Series)
            With TGraph.Series(j + CST_NumSeries)
                .ChartArea = TGraph.ChartAreas(j + CST_NumSeries).Name
                .Name = String.Format("{1}_YAxis{0}", j, CST_SeriesName(j))

                ' A transparent, zero-width FastLine: the mirror's points only drive the Y axis
                ' scale and draw nothing visible.
                .Color = Color.Transparent
                .ChartType = DataVisualization.Charting.SeriesChartType.FastLine
                .BorderWidth = 0
            End With
        Next

        ' Initial graph points
        ' Magic. No touching!
        TGraph.Series(5).Points.AddXY(0, 0)
        TGraph.Series(6).Points.AddXY(0, 0)
        TGraph.Series(7).Points.AddXY(0, 0)
        TGraph.Series(8).Points.AddXY(0, 0)
        TGraph.Series(9).Points.AddXY(0, 0)

        ' These second points give each axis a starting range up to 4, 10, 10, 6 and 20 for series
        ' 5 to 9, so labels show before any data arrives; new samples are appended after them.
        TGraph.Series(5).Points.AddXY(0, 4)
        TGraph.Series(6).Points.AddXY(0, 10)
        TGraph.Series(7).Points.AddXY(0, 10)
        TGraph.Series(8).Points.AddXY(0, 6)
        TGraph.Series(9).Points.AddXY(0, 20)

    End Sub

    ''' <summary>
    ''' Hides every axis except the coloured Y labels of areas 5-9 and the X labels and grid of area
    ''' 0; the graph areas' X axes start at 0 to Range, for example 0-30.
    ''' </summary>
    Private Sub InitAxis()
        ' Remember, everything is referenced not to the control, but to the chart areas!

        '
        ' Graphs - Clearing all the unfortunate defaults AND setting some other common attributes
        '
        For i As Integer = 0 To CST_NumSeries - 1 Step 1
            With TGraph.ChartAreas(i)
                With .AxisX
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MinorGrid.Enabled = False
                    .MajorGrid.Enabled = False
                    .Minimum = 0
                    .Maximum = CInt(GraphOptions.Range)
                    ' Five gridline intervals across the window, so 30 gives a step of 6.
                    .Interval = CInt(GraphOptions.Range) / 5
                End With

                With .AxisX2
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With

                With .AxisY
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With

                With .AxisY2
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With
            End With

            '
            ' Y Axis - Clearing all the unfortunate defaults AND setting some other common attributes
            '
            With TGraph.ChartAreas(i + CST_NumSeries)
                With .AxisX
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MinorGrid.Enabled = False
                    .MajorGrid.Enabled = False
                End With

                With .AxisX2
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With

                With .AxisY
                    .Enabled = DataVisualization.Charting.AxisEnabled.Auto
                    .LabelStyle.Enabled = True
                    ' The label colour matches the line, which ties each axis to its series.
                    .LabelStyle.ForeColor = CST_SeriesColor(i)
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With

                With .AxisY2
                    .Enabled = DataVisualization.Charting.AxisEnabled.False
                    .LabelStyle.Enabled = False
                    .MajorGrid.Enabled = False
                    .MinorGrid.Enabled = False
                End With
            End With
        Next
        '
        ' Graphs - X Axis - Some needed settings for the Position series
        '
        With TGraph.ChartAreas(0).AxisX
            ' Only area 0 shows time labels and grid; since the add methods keep all five X axes
            ' identical, this one set serves every line.
            .Enabled = DataVisualization.Charting.AxisEnabled.Auto
            .LabelStyle.Enabled = True
            .LabelStyle.ForeColor = Color.White
            .MajorGrid.Enabled = True
            .MinorGrid.Enabled = False
        End With

    End Sub

    ''' <summary>
    ''' Converts the pixel constants into percentages of the current chart size, because chart
    ''' positions are percentage based. Example: 247.2 px on an 824 px wide chart gives 30 percent.
    ''' On an exception the message is written to the console, and any entries not yet updated keep
    ''' their earlier values.
    ''' </summary>
    Private Sub UpdateDisplayRatios()
        Try
            '
            ' Update X ratios
            '
            For i As Integer = 0 To 5
                ChartArea_PosX(i) = (CST_DEFAULT_ChartArea_PosX(i) / TGraph.Width) * 100
            Next
            For i As Integer = 0 To CST_DEFAULT_ChartArea_PosY.GetUpperBound(0)
                ChartArea_PosY(i) = (CST_DEFAULT_ChartArea_PosY(i) / TGraph.Height) * 100
            Next

            ChartArea_RHS_Border = (CST_DEFAULT_ChartArea_RHS_Border / TGraph.Width) * 100
            ChartArea_Axis_Width = (CST_DEFAULT_ChartArea_Axis_Width / TGraph.Width) * 100

        Catch ex As Exception
            Console.WriteLine("ERR :: " & ex.Message)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' All graph plots share one rectangle that runs from PosX(0) to the right border and from
    ''' PosY(0) down to PosY(1) above the bottom. Axis plot i starts at PosX(i) with the fixed axis
    ''' width, so the five axes sit side by side to the left of the lines. Example at 824 px wide:
    ''' PosX(0) is 30, the border is 2, and the graph width is 68 percent.
    ''' </summary>
    Private Sub UpdateChartAreaInnerPlots()
        '
        ' Shapes
        ' Sets the position of the inner plot area relative to the chart area.
        ' AKA IS REQUIRED FOR PROPER DISPLAY OF EVERYTHING NOT TO THE EDGES OF CONTROL
        '
        Try
            For i As Integer = 0 To CST_NumSeries - 1
                TGraph.ChartAreas(i).InnerPlotPosition.FromRectangleF(New RectangleF(CSng(ChartArea_PosX(0)), CSng(ChartArea_PosY(0)), CSng(100 - ChartArea_PosX(0) - ChartArea_RHS_Border), (100 - ChartArea_PosY(0)) - ChartArea_PosY(1)))

                TGraph.ChartAreas(i + CST_NumSeries).InnerPlotPosition.FromRectangleF(New RectangleF(CSng(ChartArea_PosX(i)), CSng(ChartArea_PosY(0)), CSng(ChartArea_Axis_Width), (100 - ChartArea_PosY(0)) - ChartArea_PosY(1)))
            Next

        Catch ex As Exception
            Console.WriteLine("ERR :: " & ex.Message)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the chart area layout whenever the chart is painted.
    ''' </summary>
    Private Sub TGraph_Paint(sender As Object, e As PaintEventArgs) Handles TGraph.Paint
        ' These checks skip the layout until all ten areas and series exist, because
        ' UpdateChartAreaInnerPlots indexes areas 0 to 9; after that the layout follows every
        ' resize.
        If TGraph.ChartAreas.Count >= CST_NumSeries * 2 Then
            If TGraph.Series.Count >= CST_NumSeries * 2 Then
                UpdateDisplayRatios()
                UpdateChartAreaInnerPlots()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the layout before repainting; the graph setters call this so the layout matches
    ''' the current size.
    ''' </summary>
    Public Overrides Sub Refresh()
        UpdateDisplayRatios()
        UpdateChartAreaInnerPlots()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Starting resumes swGraph from its elapsed value, so X values continue from where they were
    ''' paused, while False only stores the flag. Until this runs with True, or Data_Clear restarts
    ''' the stopwatch, swGraph stays at zero and new points land at X 0.
    ''' </summary>
    Public Function GraphState_SetPlay(ByVal nvValue As Boolean) As Boolean
        Try
            GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             nvValue, GraphOptions.Pause, GraphOptions.Record)
            If nvValue Then swGraph.Start()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Stopping freezes swGraph, so points arriving while paused share one X value; False leaves
    ''' restarting the stopwatch to GraphState_SetPlay.
    ''' </summary>
    Public Function GraphState_SetPause(ByVal nvValue As Boolean) As Boolean
        Try
            GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, nvValue, GraphOptions.Record)
            If nvValue Then swGraph.Stop()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Affects only points added afterwards, which copy the flag into their Record field; existing
    ''' points keep their own flag.
    ''' </summary>
    Public Function GraphState_SetRecord(ByVal nvValue As Boolean) As Boolean
        Try
            GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, GraphOptions.Pause, nvValue)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Converts the stored Temperature list (index 4) to the other unit and redraws its line and
    ''' axis mirror from it, under the lock so no sample lands in the middle of the conversion.
    ''' Example: 25 °C becomes 25 × 1.8 + 32 = 77 °F, and going back, (77 − 32) × 5/9 = 25. The flag
    ''' is flipped afterwards, so later samples are scaled in the new unit.
    ''' </summary>
    Public Function Graph_ToggleDisplayTemperatureCF() As Boolean
        Dim NewTemperatureCF As sOptionsGraph.eTempCF

        Try
            SyncLock SyncLock_Telemetry
                If GraphOptions.TempCF = sOptionsGraph.eTempCF.Celsius Then
                    NewTemperatureCF = sOptionsGraph.eTempCF.Fahrenheit

                    Dim FahrenheitTelemetry = New LinkedList(Of sSeriesTelemetryPoint)
                    ' Series 4 and 9 are the Temperature line and its mirror; both are rebuilt
                    ' from the converted list with X in seconds.
                    TGraph.Series(CST_NumSeries - 1).Points.Clear()
                    TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.Clear()

                    For Each ptPoint In Telemetry(CST_NumSeries - 1)
                        Dim fahrenheit = ptPoint.Value * 1.8 + 32

                        FahrenheitTelemetry.AddLast(New sSeriesTelemetryPoint(fahrenheit, ptPoint.TimeStampReal, ptPoint.TimeStampGraph, ptPoint.Record))
                        Dim xVal As Double = ptPoint.TimeStampGraph / 1000
                        TGraph.Series(CST_NumSeries - 1).Points.AddXY(xVal, fahrenheit)
                        TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.AddXY(xVal, fahrenheit)
                    Next
                    ' Swapping in the whole new list keeps each point's timestamps and Record
                    ' flag.
                    Telemetry(CST_NumSeries - 1) = FahrenheitTelemetry
                ElseIf GraphOptions.TempCF = sOptionsGraph.eTempCF.Fahrenheit Then
                    NewTemperatureCF = sOptionsGraph.eTempCF.Celsius

                    TGraph.Series(CST_NumSeries - 1).Points.Clear()
                    TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.Clear()
                    Dim CelsiusTelemetry = New LinkedList(Of sSeriesTelemetryPoint)
                    For Each ptPoint In Telemetry(CST_NumSeries - 1)
                        Dim celsius = (ptPoint.Value - 32) * (5 / 9)

                        CelsiusTelemetry.AddLast(New sSeriesTelemetryPoint(celsius, ptPoint.TimeStampReal, ptPoint.TimeStampGraph, ptPoint.Record))
                        Dim xVal As Double = ptPoint.TimeStampGraph / 1000
                        TGraph.Series(CST_NumSeries - 1).Points.AddXY(xVal, celsius)
                        TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.AddXY(xVal, celsius)
                    Next
                    Telemetry(CST_NumSeries - 1) = CelsiusTelemetry
                End If

                '
                ' Nice to have actually show something where we've just removed all the points
                '
                If (TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.Count = 0) Then
                    TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.AddXY(0, 0)
                    TGraph.Series(eSeries.Temperature + CST_NumSeries).Points.AddXY(0, 20)
                End If

                GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, NewTemperatureCF,
                                                 GraphOptions.Play, GraphOptions.Pause, GraphOptions.Record)
                Refresh()
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only series 0-4 take the new marker, and the mirrors keep none; the size comes from
    ''' MarkerStyleToSize, for example None gives 0.
    ''' </summary>
    Public Function Graph_ChangeMarkerStyle(ByVal nvMarkerStyle As sOptionsGraph.eMarkerStyle) As Boolean
        Try
            GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, GraphOptions.Range, nvMarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, GraphOptions.Pause, GraphOptions.Record)

            For i As Integer = 0 To CST_NumSeries - 1
                With TGraph.Series(i)
                    .MarkerStyle = CType(nvMarkerStyle, DataVisualization.Charting.MarkerStyle)
                    .MarkerSize = CInt(MarkerStyleToSize.Item(nvMarkerStyle))
                End With
            Next
            Refresh()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only stores the range; the X window takes the new width when the next point is added,
    ''' because the axis code there reads GraphOptions.Range.
    ''' </summary>
    Public Function Graph_ChangeRange(ByVal nvRange As sOptionsGraph.eGraphRange) As Boolean
        Try
            GraphOptions = New sOptionsGraph(GraphOptions.SeriesOptions, nvRange, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, GraphOptions.Pause, GraphOptions.Record)
            Refresh()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' SeriesOptions is an array, so nvSeriesOptions is the same array that GraphOptions holds, and
    ''' changing an element is seen through both.
    ''' </summary>
    Public Function Series_SetVisibility(ByVal nvSeries As eSeries, ByVal nvState As Boolean) As Boolean
        Dim nvSeriesOptions As sOptionsSeries() = GraphOptions.SeriesOptions

        ' Only Speed to Temperature (1-4) are accepted. Position's area is the one showing the X
        ' labels and grid, and SeriesOptions has no Status entry. Only the graph area is hidden;
        ' its Y axis area at index + CST_NumSeries stays visible.
        If nvSeries < 1 Or nvSeries > 4 Then Return False

        Try
            nvSeriesOptions(nvSeries) = New sOptionsSeries(nvSeriesOptions(nvSeries).Query, nvState, nvSeriesOptions(nvSeries).Color)
            GraphOptions = New sOptionsGraph(nvSeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, GraphOptions.Pause, GraphOptions.Record)

            ' Shows or hides only the line's chart area.
            TGraph.ChartAreas(nvSeries).Visible = GraphOptions.SeriesOptions(nvSeries).Visibility


        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Records the Query flag for series 1-4; this method changes nothing on the chart.
    ''' </summary>
    Public Function Series_SetQuery(ByVal nvSeries As eSeries, ByVal nvState As Boolean) As Boolean
        Dim nvSeriesOptions As sOptionsSeries() = GraphOptions.SeriesOptions

        If nvSeries < 1 Or nvSeries > 4 Then Return False

        Try
            nvSeriesOptions(nvSeries) = New sOptionsSeries(nvState, nvSeriesOptions(nvSeries).Visibility, nvSeriesOptions(nvSeries).Color)
            GraphOptions = New sOptionsGraph(nvSeriesOptions, GraphOptions.Range, GraphOptions.MarkerStyle, GraphOptions.TempCF,
                                             GraphOptions.Play, GraphOptions.Pause, GraphOptions.Record)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Adds several samples that share one timestamp pair, so they fall on the same export row. A
    ''' call from another thread runs again through Invoke and returns that call's result.
    ''' </summary>
    Public Function Data_AddTelemetryDataGroup(ByVal DataGroup As LinkedList(Of Tuple(Of eSeries, Integer))) As Boolean
        If Me.InvokeRequired Then
            Return CBool(Me.Invoke(New DELEGATE_Data_AddTelemetryDataGroup(AddressOf Data_AddTelemetryDataGroup), {DataGroup}))
        End If

        Try
            ' Fewer than ten areas or series means the chart is not fully built yet.
            If TGraph.ChartAreas.Count < CST_NumSeries * 2 Then Return False
            If TGraph.Series.Count < CST_NumSeries * 2 Then Return False

            ' Every entry is checked first, so a single invalid series rejects the whole group
            ' with nothing added.
            For Each dataGroupPoint In DataGroup
                If dataGroupPoint.Item1 < 0 Or dataGroupPoint.Item1 > 5 Then
                    Return False
                End If
            Next
        Catch ex As Exception
            Return False
        End Try

        Try
            '
            ' All measurements in milliseconds.
            '
            Dim RealWorldElapsedTime As Long = swRealWorld.ElapsedMilliseconds
            Dim GraphElapsedTime As Long = swGraph.ElapsedMilliseconds

            '
            ' Updating data. Form thread exclusive.
            '
            SyncLock SyncLock_Telemetry
                '
                ' Adding to telemetry.
                '
                Dim GraphElapsedTime_Sec As Double = GraphElapsedTime / 1000
                For Each DataGroupPoint In DataGroup
                    Dim Series As eSeries = DataGroupPoint.Item1
                    Dim Value As Double = DataGroupPoint.Item2

                    ' Item2 is an Integer widened to Double, and the Record flag is captured at
                    ' this moment.
                    Dim ptPoint As New sSeriesTelemetryPoint(Value, RealWorldElapsedTime, GraphElapsedTime, GraphOptions.Record)
                    Select Case Series
                        Case eSeries.Voltage
                            ' Example: a raw 12000 becomes 12.
                            ptPoint.Value /= 1000
                        Case eSeries.Temperature
                            ' Raw temperature comes in tenths: 253 becomes 25.3 °C, or 25.3 × 1.8
                            ' + 32 = 77.54 °F when Fahrenheit is displayed.
                            If GraphOptions.TempCF = sOptionsGraph.eTempCF.Fahrenheit Then
                                ptPoint.Value /= 10
                                ptPoint.Value *= 1.8
                                ptPoint.Value += 32
                            Else
                                ptPoint.Value /= 10
                            End If
                        Case Else
                    End Select

                    Telemetry(Series).AddLast(ptPoint)
                    ' Status is stored but has no chart series.
                    If (Series <> eSeries.Status) Then
                        With ptPoint
                            TGraph.Series(Series).Points.AddXY(GraphElapsedTime_Sec, .Value)
                            TGraph.Series(Series + CST_NumSeries).Points.AddXY(GraphElapsedTime_Sec, .Value)
                        End With
                    End If
                Next

                ' The window is read from area 0 and written to all five areas, which keeps their
                ' X axes equal.
                Dim AxisMin As Double = TGraph.ChartAreas(0).AxisX.Minimum
                Dim AxisMax As Double = TGraph.ChartAreas(0).AxisX.Maximum
                Dim AxisUnits As Double = 0

                With TGraph.ChartAreas(0).AxisX
                    ' Zeroing the window forces the slide below for any positive time, and
                    ' AxisUnits 0 selects the growing branch.
                    If (GraphOptions.Range = sOptionsGraph.eGraphRange.InfiniteZoom) Then
                        AxisMin = 0
                        AxisMax = 0
                        AxisUnits = 0
                    Else
                        AxisUnits = CInt(GraphOptions.Range) / 5.0
                        ' Example: with Range 30 and the newest point at 12 s the window stays
                        ' 0-30; once both the time and the current maximum reach 30, the window
                        ' keeps its width and ends at the current maximum.
                        If (AxisMax - CInt(GraphOptions.Range) < 0) OrElse (GraphElapsedTime_Sec < CInt(GraphOptions.Range)) Then
                            AxisMin = 0
                            AxisMax = CInt(GraphOptions.Range)
                        Else
                            AxisMin = AxisMax - CInt(GraphOptions.Range)
                        End If
                    End If

                    ' Slide the window once the newest point lies outside it, past the right edge or,
                    ' after a smaller range, before the left one. The maximum is rounded up to a
                    ' whole gridline. Example: Range 30 gives units 6; at 31.2 s
                    ' the maximum goes to ceil(31.2) = 32, then to ceil(32/6)*6 = 36, and the
                    ' minimum to 6.
                    If (GraphElapsedTime_Sec > AxisMax) OrElse (GraphElapsedTime_Sec < AxisMin) Then
                        AxisMax = Math.Ceiling(GraphElapsedTime_Sec)

                        ' InfiniteZoom: the minimum stays 0 and the maximum is stretched so that
                        ' five whole-second intervals fit. Example: at 12.3 s the maximum is 13
                        ' and the units 2.6; the extra is round(0.4 × 5) = 2, giving a maximum of
                        ' 15 with units of 3, and the final maximum stays 15.
                        If (AxisUnits = 0) Then
                            AxisUnits = (AxisMax - AxisMin) / 5
                            ' IF WE HAVE AN UNEVEN SPLIT!
                            If (Math.Floor(AxisUnits) <> AxisUnits) Then
                                Dim AdditionalSecs As Double = Math.Round((1 - (AxisUnits - Math.Floor(AxisUnits))) * 5, 0)
                                AxisMax += AdditionalSecs
                                AxisUnits = (AxisMax - AxisMin) / 5
                            End If

                            AxisMax = Math.Ceiling(AxisMax / AxisUnits) * AxisUnits
                        Else
                            ' Fixed range: the maximum is rounded up to a multiple of the
                            ' interval, and the minimum stays one range below it.
                            AxisMax = Math.Ceiling(AxisMax / AxisUnits) * AxisUnits
                            AxisMin = AxisMax - CInt(GraphOptions.Range)
                        End If
                    End If

                    ' Update the Axis
                    For i As Integer = 0 To CST_NumSeries - 1
                        With TGraph.ChartAreas(i).AxisX
                            .Minimum = AxisMin
                            .Maximum = AxisMax
                            .Interval = AxisUnits
                        End With
                    Next
                End With
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-sample form of Data_AddTelemetryDataGroup, with its own timestamps read under the
    ''' lock; it uses the same scaling and window rule but reads the window from the point's own
    ''' area.
    ''' </summary>
    Public Function Data_AddTelemetryPoint(ByVal Series As eSeries, ByVal Data As Double) As Boolean
        If Me.InvokeRequired Then
            Return CBool(Me.Invoke(New DELEGATE_Data_AddTelemetryPoint(AddressOf Data_AddTelemetryPoint), {Series, Data}))
        End If

        Try
            If TGraph.ChartAreas.Count < CST_NumSeries * 2 Then Return False
            If TGraph.Series.Count < CST_NumSeries * 2 Then Return False
            ' Accepts 0-5, Status included.
            If Series < 0 Or Series > 5 Then Return False
        Catch ex As Exception
            Return False
        End Try

        Try
            '
            ' Updating data. Form thread exclusive.
            '
            SyncLock SyncLock_Telemetry
                '
                ' Adding to telemetry.
                '
                Dim ptPoint As New sSeriesTelemetryPoint(Data, swRealWorld.ElapsedMilliseconds, swGraph.ElapsedMilliseconds, GraphOptions.Record)
                Select Case Series
                    Case eSeries.Voltage
                        ptPoint.Value /= 1000
                    Case eSeries.Temperature
                        If GraphOptions.TempCF = sOptionsGraph.eTempCF.Fahrenheit Then
                            ptPoint.Value /= 10
                            ptPoint.Value *= 1.8
                            ptPoint.Value += 32
                        Else
                            ptPoint.Value /= 10
                        End If
                    ' Status is stored with no plotting and no axis change; returning inside
                    ' SyncLock still releases the lock.
                    Case eSeries.Status
                        Telemetry(Series).AddLast(ptPoint)
                        Return True
                    Case Else
                End Select


                Telemetry(Series).AddLast(ptPoint)
                With ptPoint
                    Dim ptPointGraphElapsedTimeSec As Double = .TimeStampGraph / 1000
                    TGraph.Series(Series).Points.AddXY(ptPointGraphElapsedTimeSec, .Value)
                    TGraph.Series(Series + CST_NumSeries).Points.AddXY(ptPointGraphElapsedTimeSec, .Value)

                    ' Both add methods write the same window to all five areas, so this matches
                    ' area 0.
                    Dim AxisMin As Double = TGraph.ChartAreas(Series).AxisX.Minimum
                    Dim AxisMax As Double = TGraph.ChartAreas(Series).AxisX.Maximum
                    Dim AxisUnits As Double = 0

                    With TGraph.ChartAreas(Series).AxisX
                        If (GraphOptions.Range = sOptionsGraph.eGraphRange.InfiniteZoom) Then
                            AxisMin = 0
                            AxisMax = 0
                            AxisUnits = 0
                        Else
                            AxisUnits = CInt(GraphOptions.Range) / 5.0
                            If (AxisMax - CInt(GraphOptions.Range) < 0) OrElse (ptPointGraphElapsedTimeSec < CInt(GraphOptions.Range)) Then
                                AxisMin = 0
                                AxisMax = CInt(GraphOptions.Range)
                            Else
                                AxisMin = AxisMax - CInt(GraphOptions.Range)
                            End If
                        End If

                        If (ptPointGraphElapsedTimeSec > AxisMax) OrElse (ptPointGraphElapsedTimeSec < AxisMin) Then
                            AxisMax = Math.Ceiling(ptPointGraphElapsedTimeSec)

                            If (AxisUnits = 0) Then
                                AxisUnits = (AxisMax - AxisMin) / 5
                                ' IF WE HAVE AN UNEVEN SPLIT!
                                If (Math.Floor(AxisUnits) <> AxisUnits) Then
                                    Dim AdditionalSecs As Double = Math.Round((1 - (AxisUnits - Math.Floor(AxisUnits))) * 5, 0)
                                    AxisMax += AdditionalSecs
                                    AxisUnits = (AxisMax - AxisMin) / 5
                                End If

                                AxisMax = Math.Ceiling(AxisMax / AxisUnits) * AxisUnits
                            Else
                                AxisMax = Math.Ceiling(AxisMax / AxisUnits) * AxisUnits
                                AxisMin = AxisMax - CInt(GraphOptions.Range)
                            End If
                        End If

                        ' Update the Axis
                        For i As Integer = 0 To CST_NumSeries - 1
                            With TGraph.ChartAreas(i).AxisX
                                .Minimum = AxisMin
                                .Maximum = AxisMax
                                .Interval = AxisUnits
                            End With
                        Next
                    End With
                End With
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disposes the chart and builds a new one with the current GraphOptions, which also restarts
    ''' swRealWorld through InitTimeKeeping, and then empties all six lists. swGraph goes back to
    ''' zero; it stays stopped while paused and otherwise runs again, so the next points start at X
    ''' 0.
    ''' </summary>
    Public Function Data_Clear() As Boolean
        If Me.InvokeRequired Then
            Return CBool(Me.Invoke(New DELEGATE_Data_Clear(AddressOf Data_Clear)))
        End If

        Try
            SyncLock SyncLock_Telemetry
                ' Disposing the old chart drops its areas, series and points, and InitTGraph adds
                ' the new chart to Controls.
                TGraph.Dispose()
                TGraph = Nothing

                ' False keeps play, pause, record, range, marker, units and series options as they
                ' are.
                InitTGraph(False)

                For i As Integer = 0 To Telemetry.GetUpperBound(0)
                    Telemetry(i).Clear()
                Next

                If GraphOptions.Pause Then
                    swGraph.Reset()
                Else
                    swGraph.Restart()
                End If

                TGraph.Refresh()
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaves timestamps, GraphOptions and the X window untouched; for Temperature, the mirror's
    ''' starting points are cleared along with the data.
    ''' </summary>
    Public Function Data_Clear(ByVal Series As eSeries)
        If Me.InvokeRequired Then
            Return CBool(Me.Invoke(New DELEGATE_Data_Clear_Series(AddressOf Data_Clear), {Series}))
        End If

        ' Accepts 0-5. This clears the stored list and, for the plotted 0-4, the graph series with
        ' the same index and its axis mirror. Status has no graph series.
        If Series < 0 Or Series > 5 Then Return False

        Try
            SyncLock SyncLock_Telemetry
                Telemetry(Series).Clear()
                If Series <> eSeries.Status Then
                    TGraph.Series(Series).Points.Clear()
                    TGraph.Series(Series + CST_NumSeries).Points.Clear()
                End If

                TGraph.Refresh()
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks whether to export recorded or all points and asks for a file, then merges every list
    ''' into one list sorted by real time and series and writes one CSV row per distinct real
    ''' timestamp. Returns False on Cancel, on an empty selection, when the save dialog is not
    ''' confirmed with OK, or on any exception.
    ''' </summary>
    Public Function Data_Export(Optional ByVal ExportEverything As Boolean = False) As Boolean
        Try
            ' SAVE DATA TO FILE

            Dim response = QuataNex.frmMessageBox.MessageBoxShow("DALDAREL Config - Data Export",
                "Do you want to export only recorded data (Yes), all data (No) or cancel this operation (Cancel)?",
                QuataNex.frmMessageBox.eButtons.CancelNoYes, 600, 128)
            ' Any answer other than Yes or No, Cancel included, stops before the file dialog
            ' opens.
            If (response <> QuataNex.frmMessageBox.eResult.Yes AndAlso
                response <> QuataNex.frmMessageBox.eResult.No) Then
                Return False
            End If
            ' No, like ExportEverything, exports every point; Yes only the recorded ones.
            If response = QuataNex.frmMessageBox.eResult.No Then ExportEverything = True
            Dim sdfSaveForm As New SaveFileDialog
            sdfSaveForm.Filter = "(*. csv)|*.csv"
            ' The dialog's result replaces the message box answer and is compared with OK further
            ' down, after the points are gathered.
            response = sdfSaveForm.ShowDialog()

            ' GATHER ALL TELEMETRY DATA
            Dim sortable_telemetry As List(Of cSortableDataPoint) = New List(Of cSortableDataPoint)

            ' Points stamped with Record = True are exported, or every point when exporting
            ' everything, across all six lists including Status.
            For series As eSeries = eSeries.Position To eSeries.Status
                For Each point In Telemetry(series)
                    If (point.Record OrElse ExportEverything) Then
                        sortable_telemetry.Add(New cSortableDataPoint(point, series))
                    End If
                Next
            Next

            ' Uses cSortableDataPoint.CompareTo: real timestamp first, then series.
            sortable_telemetry.Sort()

            ' BAIL IF INDEED THERE IS NO DATA
            If (sortable_telemetry.Count <= 0) Then
                Return False
            End If

            ' PROCEED TO EXPORT DATA
            Dim csvData As New Text.StringBuilder

            If response = QuataNex.frmMessageBox.eResult.OK Then
                ' Slots 0-5 take the Position to Status columns by series number, so a series
                ' without a point at that timestamp leaves its column empty.
                Dim csvLine(6) As String
                ' The first point's timestamps seed the row, so the loop does not write an empty
                ' first row.
                Dim start_of_line_milliseconds_timestamp As Long = sortable_telemetry.First.TimestampReal
                Dim start_of_line_graph_timestamp As Long = sortable_telemetry.First.TimestampGraph
                ' One row per group: the values of all points that share the row's real timestamp.
                Dim AppendLine = Sub() csvData.Append(String.Format("{1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}{0}", vbCrLf,
                                                 start_of_line_milliseconds_timestamp, start_of_line_graph_timestamp,
                                                 csvLine(0), csvLine(1), csvLine(2), csvLine(3), csvLine(4), csvLine(5)))

                ' CREATING CSV HEADER
                If (GraphOptions.TempCF = sOptionsGraph.eTempCF.Celsius) Then
                    ' The header unit follows the current display setting, which matches the
                    ' stored Temperature values because the toggle converts them in place.
                    csvData.Append(String.Format("{1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}{0}", vbCrLf,
                                     "Time - App start (ms)", "Time - Graph start (ms)",
                                     "Position (1/10 °)", "Speed (RPM)", "Current (mA)",
                                     "Voltage (mv)", "Temperature (°C)", "Status"))
                ElseIf (GraphOptions.TempCF = sOptionsGraph.eTempCF.Fahrenheit) Then
                    csvData.Append(String.Format("{1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}{0}", vbCrLf,
                                     "Time - App start (ms)", "Time - Graph start (ms)",
                                     "Position (1/10 °)", "Speed (RPM)", "Current (mA)",
                                     "Voltage (mv)", "Temperature (°F)", "Status"))
                End If

                ' PUTTING DATA IN THE CSV
                SyncLock SyncLock_Telemetry
                    For Each point In sortable_telemetry

                        ' START NEW LINE: a new real timestamp closes the previous group's row
                        If (point.TimestampReal <> start_of_line_milliseconds_timestamp) Then
                            AppendLine()
                            ' A fresh array for the next row, so values do not carry over from the
                            ' previous timestamp.
                            csvLine = {"", "", "", "", "", "", ""}
                            start_of_line_milliseconds_timestamp = point.TimestampReal
                            start_of_line_graph_timestamp = point.TimestampGraph
                        End If

                        ' ADD NEW DATA TO CURRENT LINE
                        csvLine(point.Series) = point.Value.ToString()
                    Next
                    ' The last group's row
                    AppendLine()
                End SyncLock

                ' Skips the Else branch and goes on to write the file.
                GoTo SubmitCsvData ' WRITE OUTPUT
            Else
                Return False
            End If

SubmitCsvData:
            ' False overwrites an existing file instead of appending to it.
            Dim objWriter As New System.IO.StreamWriter(sdfSaveForm.FileName, False)

            objWriter.Write(csvData)
            objWriter.Flush()
            objWriter.Close()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
