Imports MelveLia
Imports Xunit

Public Class PortTests

    ''' <summary>
    ''' Bundles the WinForms controls a cPort is built with; Controls() leaves out Tip because a
    ''' ToolTip is a component, not a control that can be hosted.
    ''' </summary>
    Private Class StandardControls
        Public ReadOnly List As New ComboBox
        Public ReadOnly Connect As New Button
        Public ReadOnly Status As New Label
        Public ReadOnly Tip As New ToolTip
        Public ReadOnly OverrideBaud As New CheckBox
        Public ReadOnly Bauds As New ComboBox
        Public Function Controls() As Control()
            Return {List, Connect, Status, OverrideBaud, Bauds}
        End Function
    End Class

    <Fact>
    Public Sub ButtonConnectsAndDisconnects()
        Using Sim As New Simulator(1)
            Dim C As New StandardControls
            ' These entries back the baud override, and the override step below picks index 0,
            ' which is 9600.
            C.Bauds.Items.AddRange({"9600", "115200"})
            Dim Port As New cPort(Simulator.Settings(Sim.Path), C.List, C.Connect, C.Status, C.Tip, mchkOverrideBaud:=C.OverrideBaud, mcmbOverrideBaud:=C.Bauds)
            Using Host(C.Controls())
                Dim Events As New List(Of String)
                AddHandler Port.Connected, Sub(s, e) Events.Add("Connected")
                AddHandler Port.Disconnected, Sub(s, e) Events.Add("Disconnected")
                ' Given the simulator's path in its settings, the new port already lists and
                ' selects that path.
                Assert.Contains(Sim.Path, C.List.Items.Cast(Of String)())
                Assert.Equal(Sim.Path, C.List.SelectedItem)

                ' Connecting locks the port list and relabels the button DISC; with the override
                ' unchecked, the port opens at 115200.
                C.Connect.PerformClick()
                Assert.Equal("Status: Connected!", C.Status.Text)
                Assert.Equal("DISC", C.Connect.Text)
                Assert.True(Port.IsConnected)
                Assert.False(C.List.Enabled)
                Assert.Equal(115200, cPort.GetCOMPortObject(Port).BaudRate)

                ' The second click disconnects, and by then Connected and Disconnected have each
                ' been raised once, in that order.
                C.Connect.PerformClick()
                Assert.Equal("Status: Port is closed", C.Status.Text)
                Assert.Equal("CONNECT", C.Connect.Text)
                Assert.Equal({"Connected", "Disconnected"}, Events)

                ' Until the old reader's completion is pumped it is busy: the connect fails and lets the port go.
                C.Connect.PerformClick()
                Assert.StartsWith("Status: Connection failed", C.Status.Text)
                Assert.False(Port.IsConnected)
                Assert.Null(cPort.GetCOMPortObject(Port))
                ' Waiting for the reception worker to go idle lets the next connect succeed.
                Assert.True(PumpUntil(Function() Not DirectCast(GetField(Port, "_ThreadDataReception"), ComponentModel.BackgroundWorker).IsBusy))

                ' With the override checked, the rate comes from the selected entry of Bauds
                ' instead of the 115200 seen above.
                C.OverrideBaud.Checked = True
                C.Bauds.SelectedIndex = 0
                C.Connect.PerformClick()
                Assert.True(Port.IsConnected)
                Assert.Equal(9600, cPort.GetCOMPortObject(Port).BaudRate)
                ' Port_Remove is shared and takes the port as its argument, so each test hands its
                ' ports to it before ending.
                Assert.True(Port.Disconnect())
                cPort.Port_Remove(Port)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub APortThatCannotOpenFailsTheTest()
        Dim C As New StandardControls
        ' No simulator runs in this test, so opening the selected path fails; the status keeps the
        ' failure text and the port stays disconnected.
        Dim Port As New cPort(Simulator.Settings("/dev/ttyUSB89"), C.List, C.Connect, C.Status)
        Using Host(C.Controls())
            C.List.Items.Add("/dev/ttyUSB89")
            C.List.SelectedIndex = C.List.Items.Count - 1
            C.Connect.PerformClick()
            Assert.StartsWith("Status: Connection failed (test)", C.Status.Text)
            Assert.False(Port.IsConnected)
            cPort.Port_Remove(Port)
        End Using
    End Sub

    <Fact>
    Public Sub ControlBoxesConnectAndDisconnect()
        Using Sim As New Simulator(1)
            ' Both controls are cControlBox here: one built from a list of rows serves as the port
            ' list, and one with the text CONNECT serves as the button.
            Dim List As New QuataNex.cControlBox(New LinkedList(Of QuataNex.cExtendedComboBox.sDataRow))
            Dim Connect As New QuataNex.cControlBox("CONNECT")
            Dim Port As New cPort(Simulator.Settings(), List, Connect)
            Using Host(List, Connect)
                Assert.True(List.UpdateSelection(Sim.Path))
                ' The click target is the Label inside the box's cExtendedPanel, and clicking it
                ' toggles the connection the way PerformClick does on a plain Button.
                Dim Button = Connect.Controls.OfType(Of QuataNex.cExtendedPanel)().First().Controls.OfType(Of Label)().First()
                Click(Button)
                Assert.True(Port.IsConnected)
                Assert.Equal("DISC", Connect.DisplayText())
                Assert.False(List.IsEnabled())
                ' The second click reverses all three effects: the port disconnects, the text goes
                ' back to CONNECT and the list is enabled again.
                Click(Button)
                Assert.False(Port.IsConnected)
                Assert.Equal("CONNECT", Connect.DisplayText())
                Assert.True(List.IsEnabled())
                cPort.Port_Remove(Port)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AConnectedPortLeavesTheOtherLists()
        Using Sim As New Simulator(1)
            Dim A As New StandardControls, B As New StandardControls
            Dim PortA As New cPort(Simulator.Settings(Sim.Path), A.List, A.Connect, A.Status)
            Dim PortB As New cPort(Simulator.Settings(), B.List, B.Connect, B.Status)
            Using Host(A.Controls().Concat(B.Controls()).ToArray())
                Assert.Contains(Sim.Path, B.List.Items.Cast(Of String)())
                A.Connect.PerformClick()
                Assert.True(PortA.IsConnected)
                ' While A holds the port, ObtainPortList() leaves it out but ObtainPortList(False)
                ' still includes it; B's list drops the path and gets it back once A disconnects.
                Assert.DoesNotContain(Sim.Path, cPort.ObtainPortList())
                Assert.Contains(Sim.Path, cPort.ObtainPortList(False))
                Assert.DoesNotContain(Sim.Path, B.List.Items.Cast(Of String)())
                A.Connect.PerformClick()
                Assert.Contains(Sim.Path, cPort.ObtainPortList())
                Assert.Contains(Sim.Path, B.List.Items.Cast(Of String)())
                cPort.Port_Remove(PortA)
                cPort.Port_Remove(PortB)
            End Using
        End Using
    End Sub

    ''' <summary>Connects a port of the given kind to the simulator and hands it to Test.</summary>
    Private Shared Sub WithPort(PortType As cPort.ePortType, Threaded As Boolean, Test As Action(Of cPort))
        Using Sim As New Simulator(1)
            Dim C As New StandardControls
            Dim Port As New cPort(Simulator.Settings(Sim.Path), C.List, C.Connect, C.Status, mReadingThreaded:=Threaded, mPortType:=PortType)
            Using Host(C.Controls())
                ' The Finally block disconnects and removes the port even when Test fails an
                ' assertion.
                Try
                    C.Connect.PerformClick()
                    Assert.True(Port.IsConnected)
                    Test(Port)
                Finally
                    Port.Disconnect()
                    cPort.Port_Remove(Port)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UartReaderRaisesReplyLines()
        WithPort(cPort.ePortType.Standard_UART, True,
            Sub(Port)
                ' The queue is concurrent because, with a threaded reader, the DataReceived
                ' handler may run on another thread.
                Dim Lines As New Concurrent.ConcurrentQueue(Of String)
                AddHandler Port.DataReceived, Sub(s, e) Lines.Enqueue(e.Data)
                ' Item2 of the write result is the text that was sent; each command gets one reply
                ' line, and the lines arrive in the order the commands were sent.
                Assert.Equal("#1QID", Port.WritePort("#1QID").Item2)
                Assert.True(PumpUntil(Function() Lines.Count >= 1))
                Assert.True(Port.WritePortSync("#1QMS").Item1)
                Assert.True(PumpUntil(Function() Lines.Count >= 2))
                Assert.Equal({"*1QID1", "*1QMSSIM-SERVO"}, Lines)
            End Sub)
    End Sub

    <Fact>
    Public Sub ReconnectFromTheMessageLoopRestartsTheReader()
        WithPort(cPort.ePortType.Standard_UART, True,
            Sub(Port)
                Dim Result As Boolean? = Nothing
                ' Reconnect runs from a timer tick, that is, from inside the message loop that
                ' PumpUntil keeps running, and not from the test method directly.
                Using Tick As New Timer With {.Interval = 1}
                    AddHandler Tick.Tick, Sub()
                                              Tick.Stop()
                                              Result = Port.Reconnect()
                                          End Sub
                    Tick.Start()
                    Assert.True(PumpUntil(Function() Result.HasValue))
                End Using
                Assert.True(Result)
                Assert.True(Port.IsConnected)
                Dim Lines As New Concurrent.ConcurrentQueue(Of String)
                AddHandler Port.DataReceived, Sub(s, e) Lines.Enqueue(e.Data)
                Port.WritePort("#1QID")
                Assert.True(PumpUntil(Function() Lines.Count >= 1))
                ' Exactly one line arrives for the one command sent after the reconnect.
                Assert.Equal("*1QID1", Lines.Single())
            End Sub)
    End Sub

    <Fact>
    Public Sub BlockingReadsAndBufferClearing()
        WithPort(cPort.ePortType.Standard_UART, False,
            Sub(Port)
                ' Without the reader thread, replies come through ReadPort: the first read gets
                ' the reply within 500 ms, and the next finds nothing and returns False with
                ' Timeout.
                Port.WritePort("#1QF")
                Assert.Equal(Tuple.Create(True, "*1QF368"), Port.ReadPort(500))
                Assert.Equal(Tuple.Create(False, "Timeout"), Port.ReadPort(50))
                Port.WritePort("#1QV")
                ' The pause gives the #1QV reply time to arrive, so the read that then times out
                ' shows ClearBuffers discarded it.
                Threading.Thread.Sleep(100)
                Assert.True(Port.ClearBuffers(True, True))
                Assert.Equal(Tuple.Create(False, "Timeout"), Port.ReadPort(50))
            End Sub)
    End Sub

    <Fact>
    Public Sub ModbusFramesComeBackWhole()
        WithPort(cPort.ePortType.MODBUS_RTU, True,
            Sub(Port)
                Dim Frames As New Concurrent.ConcurrentQueue(Of Byte())
                AddHandler Port.DataReceived, Sub(s, e) Frames.Enqueue(e.DataArray)
                ' Ten bytes sent whole come back as one frame equal to them.
                Dim Data As Byte() = {1, 3, 0, 13, 0, 1, 20, 8, 9, 10}
                Assert.True(Port.WritePort(Data, 0, 10).Item1)
                Assert.True(PumpUntil(Function() Frames.Count >= 1))
                Assert.Equal(Data, Frames.Single())

                ' Offset 12 lies past the 10-byte array, yet the frame is the last four bytes,
                ' indices 6 to 9. Offset 8 with count 5 runs past the end and yields only the two
                ' bytes left, 9 and 10.
                Assert.True(Port.WritePort(Data, 12, 4).Item1)
                Assert.True(PumpUntil(Function() Frames.Count >= 2))
                Assert.Equal(New Byte() {20, 8, 9, 10}, Frames.Last())
                Assert.True(Port.WritePort(Data, 8, 5).Item1)
                Assert.True(PumpUntil(Function() Frames.Count >= 3))
                Assert.Equal(New Byte() {9, 10}, Frames.Last())

                ' 1000 is 3 × 256 + 232, so the frame is R followed by the high byte 3 and the low
                ' byte 232; 70000 does not fit in 16 bits and is refused.
                Assert.True(Port.WriteUINT16_T(1000))
                Assert.True(PumpUntil(Function() Frames.Count >= 4))
                Assert.Equal(New Byte() {AscW("R"c), 3, 232}, Frames.Last())
                Assert.False(Port.WriteUINT16_T(70000))
            End Sub)
    End Sub

    <Fact>
    Public Sub ModbusReaderStopsBeforeDisconnectAndWarnsOfALostDevice()
        ' Sim is not in a Using block because it is disposed part way through the test to take the
        ' device away.
        Dim Sim As New Simulator(1)
        Dim C As New StandardControls
        Dim Port As New cPort(Simulator.Settings(Sim.Path), C.List, C.Connect, C.Status, mPortType:=cPort.ePortType.MODBUS_RTU)
        Using Host(C.Controls())
            ' The reader is inside its first read, which lasts a ReadTimeout; Disconnecting comes once it has finished.
            Dim Finished As New List(Of Boolean)
            ' The handler reads the private completion flag at the moment Disconnecting is raised;
            ' a single True shows the event came once, after the reader had finished.
            AddHandler Port.Disconnecting, Sub(s, e) Finished.Add(GetField(Port, "ThreadDataReception_ClosingCompleted"))
            C.Connect.PerformClick()
            Assert.True(Port.Disconnect())
            Assert.Equal({True}, Finished)

            ' As in the UART test, the next connect waits for the worker to go idle.
            Assert.True(PumpUntil(Function() Not DirectCast(GetField(Port, "_ThreadDataReception"), ComponentModel.BackgroundWorker).IsBusy))
            C.Connect.PerformClick()
            Assert.True(Port.IsConnected)
            Dim Warnings As New Concurrent.ConcurrentQueue(Of String)
            AddHandler Port.Warning, Sub(s, e) Warnings.Enqueue(e.Data)
            Sim.Dispose()
            ' A port that stops working is reported as a warning, not in a box on the reader thread.
            Assert.True(PumpUntil(Function() Warnings.Count > 0))
            ' Disconnect still returns True on a port whose device has gone.
            Assert.True(Port.Disconnect())
            Assert.False(Port.IsConnected)
            cPort.Port_Remove(Port)
        End Using
    End Sub

    <Fact>
    Public Sub BlockingModbusRead()
        WithPort(cPort.ePortType.MODBUS_RTU, False,
            Sub(Port)
                Port.WritePort(New Byte() {5, 6, 7}, 0, 3)
                ' Item3 carries the received frame, whose DataArray equals the three bytes sent; a
                ' second read with nothing pending gives Timeout in Item2.
                Dim Frame = Port.ReadPort_MODBUS(1000)
                Assert.True(Frame.Item1)
                Assert.Equal(New Byte() {5, 6, 7}, Frame.Item3.DataArray)
                Assert.Equal("Timeout", Port.ReadPort_MODBUS(300).Item2)
            End Sub)
    End Sub

    <Fact>
    Public Sub BaudChangesReconnectAndDisconnect()
        WithPort(cPort.ePortType.Standard_UART, False,
            Sub(Port)
                ' UpdateBaud returns False for 57600 with False, and True for 9600 with True,
                ' after which the port is open at 9600.
                Assert.False(Port.UpdateBaud(57600, False))
                Assert.True(Port.UpdateBaud(9600, True))
                Assert.Equal(9600, cPort.GetCOMPortObject(Port).BaudRate)
                Assert.True(cPort.GetCOMPortObject(Port).IsOpen)

                ' Reconnect keeps the updated rate.
                Assert.True(Port.Reconnect())
                Assert.True(Port.IsConnected)
                Assert.Equal(9600, cPort.GetCOMPortObject(Port).BaudRate)

                Dim Events As New List(Of String)
                AddHandler Port.Disconnecting, Sub(s, e) Events.Add("Disconnecting")
                AddHandler Port.Disconnected, Sub(s, e) Events.Add("Disconnected")
                ' Disconnecting is raised before Disconnected, the port object is gone afterwards,
                ' and a synchronous write then fails.
                Assert.True(Port.Disconnect())
                Assert.False(Port.IsConnected)
                Assert.Null(cPort.GetCOMPortObject(Port))
                Assert.Equal({"Disconnecting", "Disconnected"}, Events)
                Assert.False(Port.WritePortSync("#1QID").Item1)
            End Sub)
    End Sub

End Class
