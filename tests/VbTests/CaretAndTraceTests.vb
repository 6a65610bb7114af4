Imports RenvoVio
Imports SylaLor
Imports Xunit

''' <summary>
''' NewDial centres every dial at 200,200, so a caret's spot follows from its value: 900 sits at 90
''' degrees, 150 px right of the centre, so a value is ten times its angle clockwise from straight
''' up.
''' </summary>
Public Class CaretDisplayTests

    Private Shared ReadOnly Center As New Point(200, 200)

    ''' <summary>A shown dial with ring R (carets 150 px from the centre) and an Action caret A at 0 (straight up).</summary>
    Private Shared Function NewDial(ByRef HostForm As Form) As cCaretDisplay
        Dim Dial As New cCaretDisplay(Center, 300, 200)
        HostForm = Host(Dial)
        Assert.True(Dial.AddRing("R", 300, 20, Color.Gray, Pens.Black))
        ' A starts at value 0, so its caret sits straight up at (200, 50), where the tests press
        ' to pick it.
        Assert.NotNull(Dial.AddCaret("R", "A", cCaret.eCaretType.Action, cCaret.eCaretStyle.Shield, Color.Red))
        Return Dial
    End Function

    Private Shared Sub Mouse(Dial As cCaretDisplay, Method As String, Button As MouseButtons, X As Integer, Y As Integer)
        Raise(Dial, Method, New MouseEventArgs(Button, 1, X, Y, 0))
    End Sub

    <Fact>
    Public Sub NamesAreUniqueAndPlayNeedsShowDisplay()
        Dim HostForm As Form = Nothing
        Dim Dial = NewDial(HostForm)
        Using HostForm
            ' A second ring named R is refused even with other sizes and colours. So is a caret on
            ' a ring that does not exist, and a second caret named A.
            Assert.False(Dial.AddRing("R", 200, 10, Color.Blue, Pens.Black))
            Assert.Null(Dial.AddCaret("Missing", "B", cCaret.eCaretType.Action, cCaret.eCaretStyle.Chevron, Color.Blue))
            Assert.Null(Dial.AddCaret("R", "A", cCaret.eCaretType.Action, cCaret.eCaretStyle.Chevron, Color.Blue))
            ' Play fails until ShowDisplay has succeeded.
            Assert.False(Dial.Play())
            Assert.True(Dial.ShowDisplay())
            Assert.True(Dial.Play())

            ' Clear drops the rings, the carets and the shown state alike: Play fails again, and
            ' both names can be added anew.
            Assert.True(Dial.Clear())
            Assert.False(Dial.Play())
            Assert.True(Dial.AddRing("R", 300, 20, Color.Gray, Pens.Black))
            Assert.NotNull(Dial.AddCaret("R", "A", cCaret.eCaretType.Action, cCaret.eCaretStyle.Shield, Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub DraggingAnActionCaretSetsItsValue()
        Dim HostForm As Form = Nothing
        Dim Dial = NewDial(HostForm)
        Using HostForm
            Dial.ShowDisplay()
            Dial.Play()
            Dim Log As New List(Of String)
            AddHandler Dial.eCaretSelection_Start, Sub(c, e) Log.Add("start " & c.Name)
            AddHandler Dial.eCaretChange_Position, Sub(c, e) Log.Add("position " & c.Value)
            AddHandler Dial.eCaretSelection_End, Sub(c, e) Log.Add("end " & e.UserCancelled)

            ' Press on A at (200, 50), move through 45 degrees at (280, 120) and release at (300,
            ' 200), 90 degrees clockwise from up.
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 200, 50)
            Mouse(Dial, "OnMouseMove", MouseButtons.Left, 280, 120)
            Mouse(Dial, "OnMouseUp", MouseButtons.Left, 300, 200)
            ' Only one position event comes, and it carries the release point's value: 90 degrees
            ' times 10 gives 900. The move raised none.
            Assert.Equal({"start A", "position 900", "end False"}, Log)

            ' The caret now sits right of the centre; a right press cancels the drag.
            Log.Clear()
            ' A now sits at 90 degrees, 150 px right of the centre, at (350, 200).
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 350, 200)
            Mouse(Dial, "OnMouseMove", MouseButtons.Left, 200, 350)
            Mouse(Dial, "OnMouseDown", MouseButtons.Right, 200, 350)
            Mouse(Dial, "OnMouseUp", MouseButtons.Left, 200, 350)
            ' The right press ends the drag as cancelled, so no position event comes and the later
            ' left release adds nothing. A keeps 900, as checked after the next case.
            Assert.Equal({"start A", "end True"}, Log)
            ' Mono hands a right press during a left drag over as Left Or Right; it cancels too.
            Log.Clear()
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 350, 200)
            Mouse(Dial, "OnMouseDown", MouseButtons.Left Or MouseButtons.Right, 200, 350)
            Mouse(Dial, "OnMouseUp", MouseButtons.Left, 200, 350)
            Assert.Equal({"start A", "end True"}, Log)
            ' The last argument starts T at 1800, that is 180 degrees, straight below the centre
            ' at (200, 350), where the next press lands.
            Dim Telemetry = Dial.AddCaret("R", "T", cCaret.eCaretType.Telemetry, cCaret.eCaretStyle.Shield, Color.Blue, 1800)
            ' The new caret's Ring reaches A through GetCaret. Both cancelled drags left A at 900.
            Assert.Equal(900, Telemetry.Ring.GetCaret("A").Value)

            ' A Telemetry caret cannot be picked, nor anything while paused.
            Log.Clear()
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 200, 350)
            Dial.Pause()
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 350, 200)
            Assert.Empty(Log)
        End Using
    End Sub

    <Fact>
    Public Sub UpdatesFromCodeAndInactiveCarets()
        Dim HostForm As Form = Nothing
        Dim Dial = NewDial(HostForm)
        Using HostForm
            Dial.ShowDisplay()
            Dial.Play()
            ' C starts at 1800. By the time of the press at (200, 50) it has moved on to 450 (45
            ' degrees), so only A lies under that press.
            Dim Caret = Dial.AddCaret("R", "C", cCaret.eCaretType.Configuration, cCaret.eCaretStyle.Shield, Color.Green, 1800)
            Dim Positions As Integer = 0
            AddHandler Dial.eCaretChange_Position, Sub(c, e) Positions += 1
            ' Setting a value from code moves the caret but raises no eCaretChange_Position. That
            ' event came from the drag in the test above.
            Assert.True(Dial.UpdateCaret("C", 0))
            Assert.Equal(0, Caret.Value)
            Assert.Equal(0, Positions)

            Dim Updates As New List(Of cCaret.cEventArgsCaretUpdate)
            AddHandler Caret.eUpdated, Sub(c, e) Updates.Add(e)
            ' UpdateValue raises eUpdated exactly once, with the old and the new value.
            Assert.True(Caret.UpdateValue(450, True))
            Assert.Equal(0, Updates.Single().OldValue)
            Assert.Equal(450, Updates.Single().NewValue)

            Dim Started As Integer = 0
            AddHandler Dial.eCaretSelection_Start, Sub(c, e) Started += 1
            Dim A = Caret.Ring.GetCaret("A")
            ' UpdateActive returns True only when the state actually changes, so a second False
            ' call returns False.
            Assert.True(A.UpdateActive(False))
            Assert.False(A.UpdateActive(False))
            ' The press lands on the inactive A, and no selection starts.
            Mouse(Dial, "OnMouseDown", MouseButtons.Left, 200, 50)
            Assert.Equal(0, Started)
        End Using
    End Sub

    <Fact>
    Public Sub AnglesAreMeasuredFromStraightUp()
        ' Angles run clockwise from straight up in screen coordinates, where y grows downward:
        ' right of the centre is 90, and below-right is 135.
        Assert.Equal(90.0, cCaretDisplay.GetAngleFromClicks(New Point(300, 200), Center), 6)
        Assert.Equal(135.0, cCaretDisplay.GetAngleFromClicks(New Point(300, 300), Center), 6)
        ' Straight down comes out as -180, not 180. Points left of the centre are negative:
        ' up-left is -45 and left is -90.
        Assert.Equal(-180.0, cCaretDisplay.GetAngleFromClicks(New Point(200, 300), Center), 6)
        Assert.Equal(-45.0, cCaretDisplay.GetAngleFromClicks(New Point(100, 100), Center), 6)
        Assert.Equal(-90.0, cCaretDisplay.GetAngleFromClicks(New Point(100, 200), Center), 6)
    End Sub

End Class

Public Class DebugTraceTests

    <Fact>
    Public Sub WritesToConsoleThenToAFile()
        Dim Captured As New IO.StringWriter
        Dim Previous = Console.Out
        Dim Path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".log")
        Try
            Console.SetOut(Captured)
            ' With no path, InitLog sends output to the console, which is captured here in a
            ' StringWriter.
            Assert.True(cDebugTrace.InitLog())
            cDebugTrace.WriteLine("plain", False)
            cDebugTrace.WriteLine("stamped", True, True, True)
            Dim Lines = Captured.ToString().Split({Environment.NewLine}, StringSplitOptions.None)
            ' After splitting on NewLine, the empty entry at index 1 is a blank line between the
            ' two messages.
            Assert.Equal("plain", Lines(0))
            Assert.Equal("", Lines(1))
            ' The stamp reads year-month-day @ hours:minutes:seconds, then " :: " and the text.
            Assert.Matches("^\d{4}-\d\d-\d\d @ \d\d:\d\d:\d\d :: stamped$", Lines(2))
            Assert.Equal("", Lines(3))

            ' Path names a file that does not exist, so the folders under it are missing. InitLog
            ' fails and logging stays on the console.
            Assert.False(cDebugTrace.InitLog(IO.Path.Combine(Path, "no-such-folder", "x.log")))
            Assert.Equal(cDebugTrace.eLogType.Console, cDebugTrace.LogType)

            ' The console text is kept so that the last check can show file logging sends nothing
            ' more to the console.
            Dim ConsoleText = Captured.ToString()
            Assert.True(cDebugTrace.InitLog(Path))
            Assert.Equal(cDebugTrace.eLogType.File, cDebugTrace.LogType)
            cDebugTrace.WriteLine("one", False)
            cDebugTrace.WriteLine("two", True, False, True)
            Dim FileLines = IO.File.ReadAllLines(Path)
            Assert.Equal(3, FileLines.Length)
            Assert.Equal("one", FileLines(0))
            Assert.EndsWith(" :: two", FileLines(1))
            ' ReadAllLines drops only the final line break, so this empty third line is a blank
            ' line written after "two". Unlike the console case, no blank line comes before the
            ' stamped line.
            Assert.Equal("", FileLines(2))
            Assert.Equal(ConsoleText, Captured.ToString())
        Finally
            ' Logging returns to the console so that later writes do not go to the file deleted
            ' next.
            cDebugTrace.InitLog()
            Console.SetOut(Previous)
            IO.File.Delete(Path)
        End Try
    End Sub

End Class
