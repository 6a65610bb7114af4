Imports MelveLia
Imports QualeLor
Imports Xunit

Public Class ServoListTests

    ''' <summary>A host form's servo list with the controls its constructor needs, on a port to Sim.</summary>
    Private Class Setup
        Implements IDisposable
        Public ReadOnly Sim As Simulator
        Public ReadOnly Port As cPort
        Public ReadOnly Servos As cServoList
        Public ReadOnly List As New ListView
        Public ReadOnly Combo As New ComboBox
        Public ReadOnly Count As New Label
        Public ReadOnly Menu As New ContextMenuStrip
        Public ReadOnly AutoAdd As New Button, Poll As New Button, Ident As New Button
        Private ReadOnly PortCombo As New ComboBox, Connect As New Button, Status As New Label
        Private ReadOnly HostForm As Form

        ''' <summary>
        ''' Each Setup starts its own simulator serving the given IDs. cPort and cServoList are
        ''' built on controls that are then shown together in one host form.
        ''' </summary>
        Public Sub New(ParamArray ServoIDs() As Integer)
            Sim = New Simulator(ServoIDs)
            ' Order matters: the test clicks Items(3) as "Remove all".
            Menu.Items.AddRange({New ToolStripMenuItem("Auto add"), New ToolStripMenuItem("Add"), New ToolStripMenuItem("Remove"), New ToolStripMenuItem("Remove all")})
            List.Columns.Add("ID")
            ' Tests read SubItems(1), so the list needs this second column.
            List.Columns.Add("Servo")
            Port = New cPort(Simulator.Settings(Sim.Path), PortCombo, Connect, Status)
            Servos = New cServoList(Port, List, Combo, Count, Menu, AutoAdd, Poll, Ident)
            HostForm = Host(List, Combo, Count, AutoAdd, Poll, Ident, PortCombo, Connect, Status)
        End Sub

        Public Sub ConnectPort()
            ' Connecting goes through the button handed to cPort, as a user would; the assert
            ' stops the test at once if the link did not open.
            Connect.PerformClick()
            Assert.True(Port.IsConnected)
        End Sub

        Public Function ListedIDs() As String()
            ' The ID texts come back in list order, which the tests compare against sorted arrays.
            Return List.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The port is closed and passed to cPort.Port_Remove before the form and the simulator
            ' go away, so the device path still exists while it closes.
            Port.Disconnect()
            cPort.Port_Remove(Port)
            HostForm.Dispose()
            Sim.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub AddRemoveAndRekeyWithoutTraffic()
        ' The simulator serves only ID 1 and no port is connected, so everything up to the end of
        ' this block runs on list state alone.
        Using S As New Setup(1)
            ' Servo_Add returns a pair: Item1 reports whether the add succeeded and Item2 is the
            ' listed servo.
            Dim Added = S.Servos.Servo_Add(7)
            Assert.True(Added.Item1)
            ' Adding an ID that is already listed hands back the same cServo object, so no
            ' duplicate entry appears.
            Assert.Same(Added.Item2, S.Servos.Servo_Add(7).Item2)
            ' The test expects ID 251 to be refused.
            Assert.False(S.Servos.Servo_Add(251).Item1)
            S.Servos.Servo_Add(3)
            ' The ID column holds three-digit, zero-padded text sorted by ID, so 3 comes before 7
            ' even though it was added later.
            Assert.Equal({"003", "007"}, S.ListedIDs())
            Assert.Equal("2 servos", S.Count.Text)
            ' Two servos give six combo entries, so the combo holds more than the listed servos.
            Assert.Equal(6, S.Combo.Items.Count)

            Dim Selected As New List(Of cServo)
            AddHandler S.Servos.eServoSelectionChanged, Sub(ByRef Servo As cServo) Selected.Add(Servo)
            ' Setting SelectedItem in code is enough to raise eServoSelectionChanged and to change
            ' GetCurrentServo.
            S.Combo.SelectedItem = Added.Item2
            Assert.Same(Added.Item2, Selected.Last())
            Assert.Same(Added.Item2, S.Servos.GetCurrentServo)

            ' Changing the current servo's ID rekeys it: the same object now sits under 9, and
            ' adding 9 returns it instead of a new servo.
            Assert.True(S.Servos.Servo_CurrentServoChangeID(9))
            Assert.Equal(9, Added.Item2.ID)
            Assert.Equal({"003", "009"}, S.ListedIDs())
            Assert.Same(Added.Item2, S.Servos.Servo_Add(9).Item2)

            Assert.True(S.Servos.Servo_Remove(3))
            ' A second removal of the same ID returns False.
            Assert.False(S.Servos.Servo_Remove(3))
            Assert.Equal({"009"}, S.ListedIDs())
            S.Servos.Servo_Add(4)
            ' Items(3) is the "Remove all" entry, given the order in which Setup fills the menu.
            S.Menu.Items(3).PerformClick()
            Assert.Empty(S.ListedIDs())
            Assert.Equal("No servos", S.Count.Text)
            ' Once the list is empty, the current servo falls back to the shared EmptyServo.
            Assert.Same(cServoList.EmptyServo, S.Servos.GetCurrentServo)
        End Using
    End Sub

    <Fact>
    Public Sub AutoAddPollIdentAndActivity()
        Using S As New Setup(1, 2)
            ' Before ConnectPort, auto add fails.
            Assert.False(S.Servos.Servo_AddAuto().Item1)
            S.ConnectPort()
            ' The simulator serves IDs 1 and 2, and the test expects auto add to find 1.
            Dim Auto = S.Servos.Servo_AddAuto()
            Assert.True(Auto.Item1)
            Assert.Equal(1, Auto.Item2.ID)
            Dim Polled = S.Servos.Servo_Poll(2)
            Assert.True(Polled.Item1)
            Assert.Equal("SIM-SERVO", Polled.Item2.Telemetry.Model.Peek())
            ' ID 5 is not served, and ID 2 is already listed, so both polls fail.
            Assert.False(S.Servos.Servo_Poll(5).Item1)
            Assert.False(S.Servos.Servo_Poll(2).Item1)
            Assert.Equal({"001", "002"}, S.ListedIDs())

            Assert.False(Auto.Item2.IdentificationComplete)
            Assert.True(S.Servos.Servo_GetIdent(Auto.Item2))
            Assert.True(Auto.Item2.IdentificationComplete)
            Assert.Equal("368", Auto.Item2.Telemetry.Firmware.Peek())
            ' A servo added by hand is identified by the ident button.
            S.Servos.Servo_Remove(2)
            ' A servo added by hand starts unidentified, even though the auto-added one was
            ' identified earlier.
            Dim Manual = S.Servos.Servo_Add(2).Item2
            Assert.False(Manual.IdentificationComplete)
            S.Ident.PerformClick()
            Assert.True(Manual.IdentificationComplete)
            ' The second column reads model, then firmware and ID in brackets.
            Assert.Equal("SIM-SERVO [368][2]", S.List.Items(1).SubItems(1).Text)

            S.Combo.SelectedItem = Auto.Item2
            Assert.True(S.Servos.IsActive())
            ' The RC test servo also counts as active while the port is connected.
            S.Combo.SelectedItem = cServoList.RCTestServo
            Assert.True(S.Servos.IsActive())
            S.Combo.SelectedItem = Auto.Item2
            ' With a real servo selected, disconnecting is what turns IsActive False.
            S.Port.Disconnect()
            Assert.False(S.Servos.IsActive())
        End Using
    End Sub

    <Fact>
    Public Sub RepliesThroughTheReaderUpdateTheListedServo()
        Using S As New Setup(4)
            S.ConnectPort()
            Dim Servo = S.Servos.Servo_Add(4).Item2
            ' Commands written straight to the port bypass cServoList. Their replies arrive
            ' through the port's reader later, so the asserts must wait by pumping messages.
            S.Port.WritePort("#4D-450")
            S.Port.WritePort("#4QD")
            S.Port.WritePort("#4QT")
            ' The temperature query was sent last, so the test waits on it and then reads the
            ' earlier position reply.
            Assert.True(PumpUntil(Function() Servo.Telemetry.Temperature.Valid))
            Assert.Equal(-450L, Servo.Telemetry.Position.Peek())
            Assert.Equal(31, Servo.Telemetry.Temperature.Peek())

            S.Port.WritePort("#4QMS")
            S.Port.WritePort("#4QF")
            ' The model and firmware replies update the list row itself, so the test pumps until
            ' the row text changes.
            Assert.True(PumpUntil(Function() S.List.Items(0).SubItems(1).Text = "SIM-SERVO [368][4]"))
        End Using
    End Sub

    <Fact>
    Public Sub PollButtonFindsTheServedIDs()
        Using S As New Setup(3, 12)
            S.ConnectPort()
            ' The watcher starts before the click, so it is already polling when the window with
            ' this title opens; it closes that window, and the Using disposes the timer
            ' afterwards.
            Using AnswerWhenShown("Polling servos [0, 250]", Sub(f) f.Close())
                S.Poll.PerformClick()
            End Using
            ' Polling finds exactly the two IDs the simulator serves, 3 and 12.
            Assert.Equal({"003", "012"}, S.ListedIDs())
        End Using
    End Sub

End Class
