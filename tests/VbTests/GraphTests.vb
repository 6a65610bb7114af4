Imports System.Windows.Forms.DataVisualization.Charting
Imports BrasaTor
Imports Xunit
Imports Series = BrasaTor.cExtendedGraph.eSeries

Public Class GraphTests

    ''' <summary>
    ''' The graph's first child control is the Chart, so the tests read the plotted points straight
    ''' from its series.
    ''' </summary>
    Private Shared Function Chart(Graph As cExtendedGraph) As Chart
        Return DirectCast(Graph.Controls(0), Chart)
    End Function
    Private Shared Function LastY(Graph As cExtendedGraph, Index As Integer) As Double
        Return Chart(Graph).Series(Index).Points.Last().YValues(0)
    End Function
    Private Shared Function Group(ParamArray Values() As Tuple(Of Series, Integer)) As LinkedList(Of Tuple(Of Series, Integer))
        Return New LinkedList(Of Tuple(Of Series, Integer))(Values)
    End Function

    <Fact>
    Public Sub GroupsAreScaledAndTemperatureSwitchesUnit()
        Dim Graph As New cExtendedGraph()
        Using Host(Graph)
            ' Values are scaled before plotting: Position is kept as given, Voltage 12000 is
            ' divided by 1000 to give 12.0, and Temperature 235 is divided by 10 to give 23.5.
            Assert.True(Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Position, 900), Tuple.Create(Series.Voltage, 12000), Tuple.Create(Series.Temperature, 235))))
            Assert.Equal(900.0, LastY(Graph, Series.Position))
            Assert.Equal(12.0, LastY(Graph, Series.Voltage))
            ' The chart series at Voltage + 5 gets the same value as Voltage.
            Assert.Equal(12.0, LastY(Graph, Series.Voltage + 5))
            Assert.Equal(23.5, LastY(Graph, Series.Temperature))

            Assert.True(Graph.Graph_ToggleDisplayTemperatureCF())
            Assert.Equal(cExtendedGraph.sOptionsGraph.eTempCF.Fahrenheit, Graph.GraphOptions.TempCF)
            ' Switching to Fahrenheit converts the points already plotted: 23.5 × 9 / 5 + 32 =
            ' 74.3.
            Assert.Equal(74.3, LastY(Graph, Series.Temperature), 6)
            Assert.True(Graph.Data_AddTelemetryPoint(Series.Temperature, 100))
            ' A new raw 100 is 10.0 °C and is plotted as 10 × 9 / 5 + 32 = 50.
            Assert.Equal(50.0, LastY(Graph, Series.Temperature), 6)

            Assert.True(Graph.Graph_ToggleDisplayTemperatureCF())
            Assert.Equal(cExtendedGraph.sOptionsGraph.eTempCF.Celsius, Graph.GraphOptions.TempCF)
            ' Back in Celsius both points return to 23.5 and 10.0. Rounding hides the small float
            ' error left by the two conversions.
            Assert.Equal({23.5, 10.0}, Chart(Graph).Series(Series.Temperature).Points.Select(Function(p) Math.Round(p.YValues(0), 6)))
        End Using
    End Sub

    <Fact>
    Public Sub SeriesOutsideTheListAreRejectedAndStatusIsNotPlotted()
        Dim Graph As New cExtendedGraph()
        Using Host(Graph)
            Dim Counts = Function() Chart(Graph).Series.Select(Function(s) s.Points.Count).ToArray()
            Dim Before = Counts()
            ' Indexes 6 and -1 lie outside the series list and are refused.
            Assert.False(Graph.Data_AddTelemetryPoint(CType(6, Series), 1))
            Assert.False(Graph.Data_AddTelemetryPoint(CType(-1, Series), 1))
            ' One bad entry refuses the whole group, so its valid Position value is not plotted
            ' either.
            Assert.False(Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Position, 1), Tuple.Create(CType(6, Series), 1))))
            ' Status is accepted but goes to no chart series, so the point counts stay as they
            ' were before.
            Assert.True(Graph.Data_AddTelemetryPoint(Series.Status, 3))
            Assert.True(Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Status, 4))))
            Assert.Equal(Before, Counts())
        End Using
    End Sub

    <Fact>
    Public Sub XAxisWindowFollowsTheRange()
        Dim Graph As New cExtendedGraph()
        Using Host(Graph)
            Graph.Data_AddTelemetryPoint(Series.Speed, 5)
            For i = 0 To 4
                Dim Axis = Chart(Graph).ChartAreas(i).AxisX
                ' The default window is 0 to 30 with an interval of 6 on each of the first five
                ' areas. Throughout this test the interval stays a fifth of the window: 30 / 5 and
                ' 10 / 5.
                Assert.Equal({0.0, 30.0, 6.0}, {Axis.Minimum, Axis.Maximum, Axis.Interval})
            Next

            ' After a smaller range the window is 0..10 below 10 s, and later points lie in a 10 s window.
            Assert.True(Graph.Graph_ChangeRange(cExtendedGraph.sOptionsGraph.eGraphRange.Seconds10))
            Graph.Data_AddTelemetryPoint(Series.Speed, 5)
            ' Window holds the axis object itself, so the later reads see its current limits.
            Dim Window = Chart(Graph).ChartAreas(1).AxisX
            Assert.Equal({0.0, 10.0, 2.0}, {Window.Minimum, Window.Maximum, Window.Interval})
            ' With play on and time passing, the window moves but stays 10 wide, and the newest
            ' point lies inside it.
            Graph.GraphState_SetPlay(True)
            Threading.Thread.Sleep(50)
            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Speed, 6)))
            Assert.Equal(10.0, Window.Maximum - Window.Minimum)
            Assert.InRange(Chart(Graph).Series(Series.Speed).Points.Last().XValue, Window.Minimum, Window.Maximum)

            Assert.True(Graph.Graph_ChangeRange(cExtendedGraph.sOptionsGraph.eGraphRange.InfiniteZoom))
            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Speed, 6)))
            Dim Zoom = Chart(Graph).ChartAreas(3).AxisX
            Assert.Equal(0.0, Zoom.Minimum)
            Assert.True(Zoom.Maximum > 0)
            ' InfiniteZoom starts the window at 0 and ends it above 0, still split into five
            ' intervals.
            Assert.Equal(Zoom.Maximum / 5, Zoom.Interval)
        End Using
    End Sub

    <Fact>
    Public Sub VisibilityMarkersAndClearing()
        Dim Graph As New cExtendedGraph()
        Using Host(Graph)
            ' Position and Status cannot be hidden. Hiding Current hides only chart area 2 of the
            ' 10.
            Assert.False(Graph.Series_SetVisibility(Series.Position, False))
            Assert.False(Graph.Series_SetVisibility(Series.Status, False))
            Assert.True(Graph.Series_SetVisibility(Series.Current, False))
            Assert.Equal({True, True, False, True, True, True, True, True, True, True}, Chart(Graph).ChartAreas.Select(Function(a) a.Visible))

            ' Diamond applies to all five main series and also sets their marker size to 8.
            Assert.True(Graph.Graph_ChangeMarkerStyle(cExtendedGraph.sOptionsGraph.eMarkerStyle.Diamond))
            For i = 0 To 4
                Assert.Equal(MarkerStyle.Diamond, Chart(Graph).Series(i).MarkerStyle)
                Assert.Equal(8, Chart(Graph).Series(i).MarkerSize)
            Next

            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Position, 1), Tuple.Create(Series.Speed, 2)))
            ' Status has no chart series: clearing it leaves Position's axis mirror (series 5) alone.
            Assert.True(Graph.Data_Clear(Series.Status))
            Assert.Equal(3, Chart(Graph).Series(Series.Position + 5).Points.Count)
            ' Clearing Position empties both its series and its copy at index + 5, and leaves
            ' Speed's point alone.
            Assert.True(Graph.Data_Clear(Series.Position))
            Assert.Equal(0, Chart(Graph).Series(Series.Position).Points.Count)
            Assert.Equal(0, Chart(Graph).Series(Series.Position + 5).Points.Count)
            Assert.Equal(1, Chart(Graph).Series(Series.Speed).Points.Count)
            ' Clearing everything empties the points but keeps all 10 chart areas.
            Assert.True(Graph.Data_Clear())
            Assert.Equal(0, Chart(Graph).Series(Series.Speed).Points.Count)
            Assert.Equal(10, Chart(Graph).ChartAreas.Count)
        End Using
    End Sub

    ''' <summary>Answers the export question with Answer and the save dialog with Path; returns the file's lines.</summary>
    Private Shared Function Export(Graph As cExtendedGraph, Answer As String, Path As String) As String()
        ' SaveAs fills the dialog's empty combo box with Path and presses Save.
        Dim SaveAs = Sub(f As Form)
                         f.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "").Text = Path
                         f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                     End Sub
        ' Both answers are set up before Data_Export opens the question and then the save dialog.
        Using Question = AnswerWhenShown("DALDAREL Config - Data Export", ClickOn(Answer)), Dialog = AnswerWhenShown("Save As", SaveAs)
            Dim Written = Graph.Data_Export()
            ' The return value of Data_Export matches whether the file was written.
            Assert.Equal(Written, IO.File.Exists(Path))
        End Using
        If Not IO.File.Exists(Path) Then Return Nothing
        Return IO.File.ReadAllLines(Path)
    End Function

    <Fact>
    Public Sub ExportWritesOneRowPerGroup()
        Dim Graph As New cExtendedGraph()
        Dim Folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(Folder)
        Using Host(Graph)
            ' Fahrenheit is on, so the exported temperature is in °F as well, as the header shows.
            Graph.Graph_ToggleDisplayTemperatureCF()
            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Position, 100), Tuple.Create(Series.Voltage, 12000)))
            Threading.Thread.Sleep(30)
            ' A single point makes a row of its own, between the two groups.
            Graph.Data_AddTelemetryPoint(Series.Speed, 7)
            Threading.Thread.Sleep(30)
            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Position, 200), Tuple.Create(Series.Temperature, 200), Tuple.Create(Series.Status, 1)))
            Threading.Thread.Sleep(30)
            ' Groups added after recording stops are left out of the recorded export.
            Graph.GraphState_SetRecord(False)
            Graph.Data_AddTelemetryDataGroup(Group(Tuple.Create(Series.Current, 300)))

            Dim Recorded = Export(Graph, "Yes", IO.Path.Combine(Folder, "recorded.csv"))
            Assert.Equal("Time - App start (ms), Time - Graph start (ms), Position (1/10 °), Speed (RPM), Current (mA), Voltage (mv), Temperature (°F), Status", Recorded(0))
            Dim Rows = Recorded.Skip(1).Select(Function(l) l.Split({", "}, StringSplitOptions.None)).ToArray()
            Assert.Equal(3, Rows.Length)
            ' After the two time columns come Position 100 as given and Voltage 12000 written as
            ' 12. Series not in the group get empty fields.
            Assert.Equal({"100", "", "", "12", "", ""}, Rows(0).Skip(2))
            Assert.Equal({"", "7", "", "", "", ""}, Rows(1).Skip(2))
            ' Temperature 200 is 20.0 °C, written as 20 × 9 / 5 + 32 = 68. Status 1 is exported
            ' even though it is never plotted.
            Assert.Equal({"200", "", "", "", "68", "1"}, Rows(2).Skip(2))
            ' Each row carries its own group's real time: the groups were 30 ms apart.
            Dim Times = Rows.Select(Function(r) CLng(r(0))).ToArray()
            Assert.True(Times(1) - Times(0) >= 25 AndAlso Times(2) - Times(1) >= 25)

            Dim All = Export(Graph, "No", IO.Path.Combine(Folder, "all.csv"))
            ' Answering No exports every group, including the one added with recording off: a
            ' header plus four rows.
            Assert.Equal(5, All.Length)
            Assert.Equal({"", "", "300", "", "", ""}, All(4).Split({", "}, StringSplitOptions.None).Skip(2))

            ' Cancel writes no file, so Export returns Nothing.
            Assert.Null(Export(Graph, "Cancel", IO.Path.Combine(Folder, "none.csv")))
        End Using
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
