Imports BrasaTor
Imports MelveLia
Imports QualeLor
Imports QuataNex
Imports RenvoVio

''' <summary>
''' One window that joins the parts: a serial port and servo list, a caret dial that moves the
''' selected servo and follows its position, a telemetry graph fed from it, and a HEX file viewer.
''' </summary>
Public Class frmExample
    Inherits Form

    ''' <summary>
    ''' Each tick sends these in this order, each as "#" plus the current servo's ID plus the query,
    ''' so for ID 3 the first write is "#3QD" and the last "#3Q".
    ''' </summary>
    Private Shared ReadOnly TelemetryQueries As String() = {"QD", "QWD", "QC", "QV", "QT", "Q"}

    Private ReadOnly Port As cPort
    Private WithEvents Servos As cServoList
    ''' <summary>
    ''' WithEvents wires Dial_eCaretChange_Position to this instance; its rings and carets are added
    ''' in the constructor.
    ''' </summary>
    Private WithEvents Dial As New cCaretDisplay(New Point(220, 220), 300, 200)
    Private ReadOnly Graph As New cExtendedGraph()
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread every 500 ms, so its handler can use Dial
    ''' and Graph without Invoke; it is started last in the constructor.
    ''' </summary>
    Private WithEvents TelemetryTimer As New Timer With {.Interval = 500}
    Private WithEvents btnExport As New cControlBox("Export")
    Private WithEvents chkRecord As New cControlBox(True, "Record")
    ''' <summary>
    ''' Each row pairs a caption with a number that the selection handler casts straight to the
    ''' graph's range enum, so these numbers, including -1 for Infinite, must be values of that
    ''' enum.
    ''' </summary>
    Private WithEvents cmbRange As New cControlBox(New LinkedList(Of cExtendedComboBox.sDataRow)({
        New cExtendedComboBox.sDataRow("10 s", 10), New cExtendedComboBox.sDataRow("30 s", 30), New cExtendedComboBox.sDataRow("60 s", 60),
        New cExtendedComboBox.sDataRow("300 s", 300), New cExtendedComboBox.sDataRow("Infinite", -1)}), DefaultIndex:=1)
    Private WithEvents btnHex As New cControlBox("Open HEX")
    ''' <summary>
    ''' The three date fields start at today's date and are read only when a file without the .hex
    ''' extension is opened, where their values go to the decryption call.
    ''' </summary>
    Private ReadOnly numDay As New cControlBox(Today.Day, 1, 31, 1, 5)
    Private ReadOnly numMonth As New cControlBox(Today.Month, 1, 12, 1, 3)
    Private ReadOnly numYear As New cControlBox(Today.Year, 2000, 2100, 1, 10)

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New frmExample())
    End Sub

    ''' <summary>
    ''' Controls and the objects bound to them are built first; the graph is put in play and the
    ''' timer started only at the end, so the first tick finds Port, Servos and Graph in place.
    ''' </summary>
    Public Sub New()
        Text = "Servo client example"
        ClientSize = New Size(1100, 700)

        ' Port and servo list, on the left
        Dim cmbPort As New ComboBox With {.Location = New Point(8, 8), .Width = 160}
        Dim btnConnect As New Button With {.Location = New Point(176, 6), .Text = "CONNECT"}
        Dim lblStatus As New Label With {.Location = New Point(8, 36), .Size = New Size(260, 32)}
        Dim lsvServos As New ListView With {.Location = New Point(8, 72), .Size = New Size(260, 200), .View = View.Details, .FullRowSelect = True}
        lsvServos.Columns.Add("ID", 50)
        lsvServos.Columns.Add("Servo", 200)
        Dim mnuServos As New ContextMenuStrip
        mnuServos.Items.AddRange({New ToolStripMenuItem("Auto add"), New ToolStripMenuItem("Add..."), New ToolStripMenuItem("Remove"), New ToolStripMenuItem("Remove all")})
        lsvServos.ContextMenuStrip = mnuServos
        Dim cmbServos As New ComboBox With {.Location = New Point(8, 280), .Width = 260, .DropDownStyle = ComboBoxStyle.DropDownList}
        Dim lblCount As New Label With {.Location = New Point(8, 308), .Width = 260}
        Dim btnAutoAdd As New Button With {.Location = New Point(8, 332), .Text = "Auto add"}
        Dim btnPoll As New Button With {.Location = New Point(96, 332), .Text = "Poll"}
        Dim btnIdent As New Button With {.Location = New Point(184, 332), .Text = "Ident"}
        Controls.AddRange({cmbPort, btnConnect, lblStatus, lsvServos, cmbServos, lblCount, btnAutoAdd, btnPoll, btnIdent})

        ' Eight data bits, no parity and one stop bit at 115200 baud, with a carriage return as
        ' the line end.
        Dim Settings As New cPort.sPortSettings With {.Baud = 115200, .Parity = IO.Ports.Parity.None, .DataBits = 8, .StopBit = IO.Ports.StopBits.One,
                                                     .ReadTimeout = 100, .WriteTimeout = 500, .ReadBufferSize = 4096, .WriteBufferSize = 2048, .NewLine = vbCr, .DelayPreOpen = 10}
        Port = New cPort(Settings, cmbPort, btnConnect, lblStatus)
        ' The servo list is given the same cPort object, so its traffic and this form's writes go
        ' through one port.
        Servos = New cServoList(Port, lsvServos, cmbServos, lblCount, mnuServos, btnAutoAdd, btnPoll, btnIdent)

        ' Caret dial, in the middle
        Dim panDial As New Panel With {.Location = New Point(280, 0), .Size = New Size(440, 440)}
        panDial.Controls.Add(Dial)
        Controls.Add(panDial)
        ' The caret names act as keys: both carets join the ring "Servo" by name, and the tick
        ' handler moves the caret called "Position", so a rename must change every place.
        Dial.AddRing("Servo", 180, 24, Color.SteelBlue, Pens.Black)
        Dial.AddCaret("Servo", "Target", cCaret.eCaretType.Action, cCaret.eCaretStyle.Chevron, Color.Orange)
        Dial.AddCaret("Servo", "Position", cCaret.eCaretType.Telemetry, cCaret.eCaretStyle.RoundBullet, Color.LimeGreen)
        Dial.ShowDisplay()
        Dial.Play()

        ' HEX file viewer, on the right: the date parts open encrypted files
        Dim panHex As New Panel With {.Location = New Point(730, 8), .Size = New Size(360, 32)}
        panHex.Controls.AddRange({numDay, numMonth, numYear})
        Dim panHexButton As New Panel With {.Location = New Point(730, 48), .Size = New Size(360, 32)}
        panHexButton.Controls.Add(btnHex)
        Controls.AddRange({panHex, panHexButton})

        ' Telemetry graph with its controls, at the bottom
        Dim panGraphControls As New Panel With {.Location = New Point(280, 448), .Size = New Size(810, 32), .BackColor = Color.DimGray}
        panGraphControls.Controls.AddRange({cmbRange, chkRecord, btnExport})
        Dim panGraph As New Panel With {.Location = New Point(280, 484), .Size = New Size(810, 208), .BackColor = Color.Black}
        panGraph.Controls.Add(Graph)
        Controls.AddRange({panGraphControls, panGraph})
        Graph.GraphState_SetPlay(True)
        TelemetryTimer.Start()
    End Sub

    ''' <summary>
    ''' Each position change this event reports is sent as "#", the current servo's ID, "D" and the
    ''' caret value, so ID 3 at 900 gives "#3D900"; nothing is sent while no servo is active.
    ''' </summary>
    Private Sub Dial_eCaretChange_Position(caret As cCaret, e As EventArgs) Handles Dial.eCaretChange_Position
        If Servos.IsActive() Then Port.WritePort(String.Format("#{0}D{1}", Servos.GetCurrentServo.ID, caret.Value))
    End Sub

    Private Sub TelemetryTimer_Tick(sender As Object, e As EventArgs) Handles TelemetryTimer.Tick
        ' With no active servo the tick neither writes nor reads, so the dial and graph keep their
        ' last values.
        If Not Servos.IsActive() Then Return
        ' Taken once, so all six queries and the readings below refer to the same servo object.
        Dim Servo As cServo = Servos.GetCurrentServo
        For Each Query In TelemetryQueries
            Port.WritePort("#" & Servo.ID & Query)
        Next
        With Servo.Telemetry
            ' The servo keeps whole degrees Celsius; the graph takes tenths, so 31 is handed over as 310.
            Dial.UpdateCaret("Position", CInt(.Position.Peek()))
            ' Each tick adds one group of six series, read in the same pass as the caret value, so
            ' graph samples and dial stay in step.
            Graph.Data_AddTelemetryDataGroup(New LinkedList(Of Tuple(Of cExtendedGraph.eSeries, Integer))({
                Tuple.Create(cExtendedGraph.eSeries.Position, CInt(.Position.Peek())), Tuple.Create(cExtendedGraph.eSeries.Speed, .Speed.Peek()),
                Tuple.Create(cExtendedGraph.eSeries.Current, .Current.Peek()), Tuple.Create(cExtendedGraph.eSeries.Voltage, .Voltage.Peek()),
                Tuple.Create(cExtendedGraph.eSeries.Temperature, .Temperature.Peek() * 10), Tuple.Create(cExtendedGraph.eSeries.Status, .Status.Peek())}))
        End With
    End Sub

    Private Sub btnExport_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnExport.eMainControl_Click
        Graph.Data_Export()
    End Sub

    Private Sub chkRecord_eMainControl_CheckChange(sender As Object, e As cExtendedCheckbox.ExCheckboxValueChangeEventArgs) Handles chkRecord.eMainControl_CheckChange
        Graph.GraphState_SetRecord(e.NewValue)
    End Sub

    Private Sub cmbRange_eMainControl_SelectionChange(sender As Object, e As cExtendedComboBox.SelectionChangeEventArgs) Handles cmbRange.eMainControl_SelectionChange
        ' CType to an enum does not check the range, so a row number that matches no enum value
        ' passes through unchanged.
        Graph.Graph_ChangeRange(CType(e.Value.ValueInternal, cExtendedGraph.sOptionsGraph.eGraphRange))
    End Sub

    Private Sub btnHex_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnHex.eMainControl_Click
        Using Dialog As New OpenFileDialog
            ' Cancelling returns with no change, and Using disposes the dialog on every path.
            If Dialog.ShowDialog() <> DialogResult.OK Then Return
            Dim HexFile As SyvoTro.cHexFile
            ' The extension test ignores case, so "A.HEX" is read as text; any other extension, or
            ' none, is taken as encrypted compressed bytes keyed by the three date fields.
            If IO.Path.GetExtension(Dialog.FileName).ToLowerInvariant() = ".hex" Then
                HexFile = New SyvoTro.cHexFile(IO.File.ReadAllText(Dialog.FileName))
            Else
                HexFile = SytaDor.cEncryption.GetHexfileFromEncryptedCompressedData(IO.File.ReadAllBytes(Dialog.FileName), numDay.CurrentValueINT(), numMonth.CurrentValueINT(), numYear.CurrentValueINT())
            End If
            ' A Nothing result is shown as a fixed message, so ToString is never called on it.
            Dim Message As String = If(HexFile Is Nothing, "No HEX data could be read from this file.", HexFile.ToString())
            frmMessageBox.MessageBoxShow(IO.Path.GetFileName(Dialog.FileName), Message, frmMessageBox.eButtons.OK, 500, 96)
        End Using
    End Sub

End Class
