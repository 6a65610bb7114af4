' Keeps the set of known servos on a serial port and mirrors it into a list view, a combo box and
' a count label, whose events it also handles. Servos are found by broadcasting a QID query and
' waiting for Port_DataReceived to store the reply in ServoIDObtained, by polling each valid ID
' with blocking QID, QMS and QF exchanges, or from an ID typed in by the user. Each servo is held
' in two hashtables, one keyed by the servo object and one by its ID, and both point to the same
' cServoBlock. Each add, removal or ID change calls RefreshServoLists, which rebuilds both
' controls, stores each servo's positions in its block and restores the current selection.
' Incoming tokens that are not taken by an ID wait go by ID to the matching servo's telemetry.
Imports System.ComponentModel

Public Class cServoList
    Public Const CST_OUTPUT_INFO As Boolean = False
    ''' <summary>
    ''' Number of 1 ms sleep rounds Servo_AddAuto waits for a QID reply, so the wait is about one
    ''' second plus the time spent in DoEvents.
    ''' </summary>
    Public Const CST_WAIT_ID_MAX_COUNT As Integer = 1000
    Public Shared ReadOnly Property EmptyServo As cServo
        Get
            Return _EmptyServo
        End Get
    End Property
    ''' <summary>
    ''' Placeholder that RefreshServoLists always puts at combo index 0; the selection falls back to
    ''' it when nothing is selected or the selected servo is gone.
    ''' </summary>
    Private Shared _EmptyServo As New cServo("None (#255)", cServo.CST_ID_AUTO, "")
    Public Shared ReadOnly Property BroadcastServo As cServo
        Get
            Return _BroadcastServo
        End Get
    End Property
    ''' <summary>
    ''' Combo entry at index 1 for the broadcast ID; IsRealServo rejects it by reference.
    ''' </summary>
    Private Shared _BroadcastServo As New cServo("All (#254)", cServo.CST_ID_BROADCAST, "")
    Public Shared ReadOnly Property InListServo As cServo
        Get
            Return _InListServo
        End Get
    End Property
    ''' <summary>
    ''' Combo entry at index 2; IsRealServo rejects it by reference, so its ID value plays no part
    ''' in that test.
    ''' </summary>
    Private Shared _InListServo As New cServo("All (in list)", 260, "")
    Public Shared ReadOnly Property RCTestServo As cServo
        Get
            Return _RCTestServo
        End Get
    End Property
    ''' <summary>
    ''' Combo entry at index 3; IsRealServo accepts it only when RCisOK is True, and IsActive counts
    ''' it as active without a port.
    ''' </summary>
    Private Shared _RCTestServo As New cServoRCTest

    ''' <summary>
    ''' Ties a servo to its positions in the list view and the combo. Both hashtables hold the same
    ''' block instance, so an index written by RefreshServoLists is seen through either key; both
    ''' indexes stay -1 until the first refresh.
    ''' </summary>
    Private Class cServoBlock
        Public Servo As cServo
        Public ListIndex As Integer
        Public ComboIndex As Integer
        Public Sub New(ByVal mServo As cServo, ByVal mListIndex As Integer, ByVal mComboIndex As Integer)
            Servo = mServo
            ListIndex = mListIndex
            ComboIndex = mComboIndex
        End Sub
    End Class

    Private WithEvents lsvServos As ListView
    Private WithEvents cmbServos As ComboBox
    Private WithEvents lblCount As Label
    Private WithEvents cmnuServos As ContextMenuStrip
    Private WithEvents btnAutoAdd As Button
    Private WithEvents btnPoll As Button
    Private WithEvents btnIdent As Button
    ''' <summary>
    ''' The selection, set by combo changes, list double-clicks and the add actions;
    ''' RefreshServoLists resets it to EmptyServo when it is Nothing or no longer in Servos.
    ''' </summary>
    Public ReadOnly Property GetCurrentServo As cServo
        Get
            Return _GetCurrentServo
        End Get
    End Property
    Private _GetCurrentServo As cServo

    Private WithEvents Port As MelveLia.cPort
    ''' <summary>
    ''' Servos is keyed by the cServo object and ServosID by the integer ID, with the same
    ''' cServoBlock as the value in both; every add and remove must touch both. Hashtable
    ''' enumeration order is not by ID, which is why the list view is sorted after each rebuild.
    ''' </summary>
    Private Servos As New Hashtable
    Private ServosID As New Hashtable
    ''' <summary>
    ''' Handshake state for Servo_AddAuto: Integer.MinValue means idle, -1 means waiting, and any
    ''' other value is the ID received. Port_DataReceived writes it only while it is -1.
    ''' </summary>
    Private ServoIDObtained As Integer = Integer.MinValue

    ''' <summary>
    ''' Compares by reference against the shared pseudo-servos, so only those exact instances are
    ''' excluded; Nothing gives False. For example, IsRealServo(RCTestServo) is False, while
    ''' IsRealServo(RCTestServo, True) is True.
    ''' </summary>
    Public Shared Function IsRealServo(ByVal Servo As cServo, Optional ByVal RCisOK As Boolean = False) As Boolean
        If RCisOK = True Then
            Return (Servo IsNot Nothing) AndAlso ((Servo IsNot EmptyServo) AndAlso (Servo IsNot BroadcastServo) AndAlso (Servo IsNot InListServo))
        Else
            Return (Servo IsNot Nothing) AndAlso ((Servo IsNot EmptyServo) AndAlso (Servo IsNot BroadcastServo) AndAlso (Servo IsNot InListServo) AndAlso (Not Servo Is RCTestServo))
        End If
    End Function

    ''' <summary>
    ''' Assigning the WithEvents fields connects the Handles clauses, so the controls' events are
    ''' live from here on. AddHandlers needs the context menu to hold at least four items in the
    ''' order add auto, add, remove, remove all. The first refresh fills the combo with the four
    ''' pseudo entries and selects EmptyServo.
    ''' </summary>
    Public Sub New(ByVal mPort As MelveLia.cPort, ByVal mListServos As ListView, ByVal mComboServos As ComboBox, ByVal mListCount As Label, ByVal mMenuServos As ContextMenuStrip, ByVal mbtnAutoAdd As Button, ByVal mbtnPoll As Button, ByVal mbtnIdent As Button)
        Me.Port = mPort
        Me.lsvServos = mListServos
        Me.cmbServos = mComboServos
        Me.lblCount = mListCount
        Me.cmnuServos = mMenuServos
        Me.btnAutoAdd = mbtnAutoAdd
        Me.btnPoll = mbtnPoll
        Me.btnIdent = mbtnIdent

        Me.lsvServos.Sorting = SortOrder.Ascending

        AddHandlers()

        RefreshServoLists()
    End Sub

    ''' <summary>
    ''' Returns (True, new servo) only when all three queries come back with the expected
    ''' identifiers, the QID value equals TargetID, and that ID is not listed yet. The port's sync
    ''' lock is held across the three exchanges so no other caller can interleave commands. Each
    ''' exchange reads for up to TimeoutDelay ms and then sleeps 10 ms.
    ''' </summary>
    Public Function Servo_Poll(ByVal TargetID As Integer, Optional ByVal TimeoutDelay As Integer = 50) As Tuple(Of Boolean, cServo)
        Dim ReturnTuple As New Tuple(Of Boolean, cServo)(False, Nothing)
        If Port.IsConnected Then
            'Verify that the Servo with the TargetID Responds to QID and QMS commands
            Dim IDToken As cProtocol.cToken = Nothing
            Dim QMS As cProtocol.cToken = Nothing
            Dim QF As cProtocol.cToken = Nothing
            ' Any failed exchange returns from inside the SyncLock; the lock is still released
            ' when the block is left.
            SyncLock MelveLia.cPort.GetSyncLockObject(Port)
                If Servo_WriteRead_Blocking(Port, TargetID, "QID", "QID", IDToken, 10, TimeoutDelay) = False Then Return ReturnTuple
                If Servo_WriteRead_Blocking(Port, TargetID, "QMS", "QMS", QMS, 10, TimeoutDelay) = False Then Return ReturnTuple
                If Servo_WriteRead_Blocking(Port, TargetID, "QF", "QF", QF, 10, TimeoutDelay) = False Then Return ReturnTuple
            End SyncLock

            'Verify if the ID is still the same than the target
            If (IDToken.ValueInt = TargetID) = False Then Return ReturnTuple

            'Verify if the ID is not already in the ServoID
            If ServosID.Contains(TargetID) Then
                Console.WriteLine("ERR :: Error while adding servo; ID already exists :: ID = " & TargetID.ToString)
                Return ReturnTuple
            End If

            'All good => add the servo with ID = TargetID
            Dim Servo As New cServo(TargetID, "")
            ' Both indexes stay -1 until RefreshServoLists assigns them below.
            Dim ServoBlock As New cServoBlock(Servo, -1, -1)
            ' The QMS and QF replies already read seed the new servo's telemetry, so no extra
            ' round trip is needed.
            Servo.UpdateTelemetry(QMS)
            Servo.UpdateTelemetry(QF)
            ' Lets the lists be rebuilt once the servo reports that its identification is
            ' complete.
            AddHandler Servo.IdentificationCompleteEvent, AddressOf Servo_IdentificationComplete
            ServosID.Add(Servo.ID, ServoBlock)
            Try
                Servos.Add(ServoBlock.Servo, ServoBlock)
                RefreshServoLists()
                ReturnTuple = New Tuple(Of Boolean, cServo)(True, ServoBlock.Servo)
            Catch ex As Exception
                ' The ID entry was added before the object-keyed one, so a failure at the second
                ' Add or during the refresh removes it again here.
                If ServosID.Contains(TargetID) Then ServosID.Remove(Servo.ID)
                Console.WriteLine("ERR :: Error while adding servo; invalid process :: ID = " & Servo.ID.ToString & "; ErrMsg = " & ex.Message)
            End Try
        End If
        Return ReturnTuple
    End Function
    ''' <summary>
    ''' Runs the same three-query exchange as Servo_Poll against a servo already in the list and
    ''' updates its telemetry in place. It changes neither table and does not refresh the lists;
    ''' btnIdent_Click refreshes once after its loop. It returns False when the port is down, an
    ''' exchange fails or the reported ID differs.
    ''' </summary>
    Public Function Servo_GetIdent(ByVal TargetServo As cServo, Optional ByVal TimeoutDelay As Integer = 50) As Boolean
        Dim Result As Boolean = False
        If Port.IsConnected Then
            'Verify that the Servo with the TargetID Responds to QID and QMS commands
            Dim IDToken As cProtocol.cToken = Nothing
            Dim QMS As cProtocol.cToken = Nothing
            Dim QF As cProtocol.cToken = Nothing
            SyncLock MelveLia.cPort.GetSyncLockObject(Port)
                If Servo_WriteRead_Blocking(Port, TargetServo.Id, "QID", "QID", IDToken, 10, TimeoutDelay) = False Then Return Result
                If Servo_WriteRead_Blocking(Port, TargetServo.Id, "QMS", "QMS", QMS, 10, TimeoutDelay) = False Then Return Result 'we know the call will succeed because Servo_WriteRead_Blocking includes a check for Port.IsConnected and port access is from one thread only at a time.
                If Servo_WriteRead_Blocking(Port, TargetServo.Id, "QF", "QF", QF, 10, TimeoutDelay) = False Then Return Result 'we know the call will succeed because Servo_WriteRead_Blocking includes a check for Port.IsConnected and port access is from one thread only at a time.
            End SyncLock

            'Verify if the ID is still the same than the target
            If (IDToken.ValueInt = TargetServo.Id) = False Then Return Result

            TargetServo.UpdateTelemetry(QMS)
            TargetServo.UpdateTelemetry(QF)
            Result = True
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Sends a QID query to #255, then pumps messages and sleeps 1 ms per round until
    ''' Port_DataReceived replaces the -1 marker or CST_WAIT_ID_MAX_COUNT rounds pass. Only the
    ''' first valid QID reply is taken, because the handler stops writing once the value is no
    ''' longer -1. Example: a reply of QID 5 sets ServoIDObtained to 5, the loop exits with
    ''' WaitCount below 1000, and servo 5 is added if it is not listed yet.
    ''' </summary>
    Public Function Servo_AddAuto() As Tuple(Of Boolean, cServo)
        Dim ReturnTuple As New Tuple(Of Boolean, cServo)(False, Nothing)
        If Port.IsConnected Then
            Dim WaitCount As Integer = 0
            ' Must be set before the write so that a fast reply is not missed by the handler.
            ServoIDObtained = -1 'mark ServoIDObtained as "we're waiting for an ID"
            Port.WritePort("#255 QID", True) 'Send the command to all servo. Previous system was locking itself over and over...
            Do While (ServoIDObtained = -1) AndAlso (WaitCount < CST_WAIT_ID_MAX_COUNT)
                Application.DoEvents()
                Threading.Thread.Sleep(1)
                WaitCount += 1
            Loop
            ' Checked first because a reply arriving after the last round can still change
            ' ServoIDObtained.
            If WaitCount >= CST_WAIT_ID_MAX_COUNT Then
                Console.WriteLine("ERR :: Servo_AdDAuto - WaitCount = " & WaitCount.ToString)
            ElseIf ServoIDObtained > -1 Then
                If ServosID.Contains(ServoIDObtained) = False Then
                    Dim Servo As New cServo(ServoIDObtained, "")
                    Dim ServoBlock As New cServoBlock(Servo, -1, -1)
                    AddHandler Servo.IdentificationCompleteEvent, AddressOf Servo_IdentificationComplete
                    ServosID.Add(Servo.Id, ServoBlock)
                    Try
                        Servos.Add(ServoBlock.Servo, ServoBlock)
                        RefreshServoLists()
                        ReturnTuple = New Tuple(Of Boolean, cServo)(True, ServoBlock.Servo)
                    Catch ex As Exception
                        Console.WriteLine("ERR :: Error while adding servo; invalid process :: ID = " & Servo.Id.ToString & "; ErrMsg = " & ex.Message)
                    End Try
                Else
                    Console.WriteLine("ERR :: Error while adding servo; ID already exists :: ID = " & ServoIDObtained.ToString)
                End If
            Else
                ' Reached only when the handler stored a negative ID other than -1, which ended
                ' the wait early.
                Console.WriteLine("ERR :: no timeout but no valid ID :: " & ServoIDObtained.ToString)
            End If
            ' Back to idle, after a timeout too, so later QID tokens update listed servos instead of
            ' being taken as a new ID.
            ServoIDObtained = Integer.MinValue 'mark ServoIDObtained as "process fulfilled"
        Else
            Console.WriteLine("ERR :: Error while adding servo; port is not connected")
        End If
        Return ReturnTuple
    End Function
    ''' <summary>
    ''' Adds a servo without any port traffic, after checking the range with cServo.IsValidID. An ID
    ''' already listed is not an error for the caller: it returns (True, existing servo), so the
    ''' menu handler still selects it. An invalid ID returns (False, Nothing).
    ''' </summary>
    Public Function Servo_Add(ByVal ID As Integer) As Tuple(Of Boolean, cServo)
        Dim ReturnTuple As New Tuple(Of Boolean, cServo)(False, Nothing)
        If cServo.IsValidID(ID) Then
            If ServosID.Contains(ID) = False Then
                Dim Servo As New cServo(ID, "")
                Dim ServoBlock As New cServoBlock(Servo, -1, -1)
                AddHandler Servo.IdentificationCompleteEvent, AddressOf Servo_IdentificationComplete 'Just in case a servo with a wrong ID is added manually. Then we'd like to know if it was actually not existing
                ServosID.Add(Servo.Id, ServoBlock)
                Try
                    Servos.Add(ServoBlock.Servo, ServoBlock)
                    RefreshServoLists()
                    ReturnTuple = New Tuple(Of Boolean, cServo)(True, ServoBlock.Servo)
                Catch ex As Exception 'Intercept other cases
                    Console.WriteLine("ERR :: Error while adding servo; invalid process :: ID = " & Servo.Id.ToString & "; ErrMsg = " & ex.Message)
                End Try
            Else
                Console.WriteLine("ERR :: Error while adding servo; ID already exists :: ID = " & ID.ToString)
                ReturnTuple = New Tuple(Of Boolean, cServo)(True, DirectCast(ServosID(ID), cServoBlock).Servo)
            End If
        Else
            Console.WriteLine("ERR :: Error while adding servo; invalid ID = " & ID.ToString)
        End If
        Return ReturnTuple
    End Function
    ''' <summary>
    ''' Clears the selection first when it is the servo being removed, so the refresh falls back to
    ''' EmptyServo. The object key is read through ServosID before the ID entry is dropped.
    ''' </summary>
    Public Function Servo_Remove(ByVal ID As Integer) As Boolean
        Dim Result As Boolean = False
        If ServosID.Contains(ID) Then
            If GetCurrentServo Is DirectCast(ServosID(ID), cServoBlock).Servo Then _GetCurrentServo = Nothing
            Servos.Remove(DirectCast(ServosID(ID), cServoBlock).Servo)
            ServosID.Remove(ID)
            RefreshServoLists()
            Result = True
        Else
            Console.WriteLine("ERR :: Tried to remove servo ID = " & ID.ToString & ". The ServosID hashtable does not contain this ID.")
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Re-keys the servo's block in ServosID: it removes the entry under the old ID, calls
    ''' UpdateID, and adds the entry again under the new ID. Servos is keyed by the object, so it
    ''' needs no change. It returns False for pseudo-servos and when NewID equals the current ID.
    ''' </summary>
    Public Function Servo_CurrentServoChangeID(ByVal NewID As Integer) As Boolean
        Dim Result As Boolean = False
        If IsRealServo(GetCurrentServo) AndAlso Not NewID = GetCurrentServo.Id Then
            Dim ServoBlock As cServoBlock = ServosID(GetCurrentServo.Id)
            ServosID.Remove(ServoBlock.Servo.Id)
            ServoBlock.Servo.UpdateID(NewID)
            ServosID.Add(ServoBlock.Servo.Id, ServoBlock)
            Try
                RefreshServoLists()
                Result = True
            Catch ex As Exception
                Console.WriteLine("ERR :: Error while adding servo; invalid process :: ID = " & ServoBlock.Servo.Id.ToString & "; ErrMsg = " & ex.Message)
            End Try
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Copies the servos into a new list, in Hashtable enumeration order and not by ID. Callers can
    ''' loop over this list while the tables change.
    ''' </summary>
    Public Function GetServos() As LinkedList(Of cServo)
        Dim Result As New LinkedList(Of cServo)
        Dim CurrentServo As cServo
        For Each DictionaryEntryCurrent As DictionaryEntry In Servos
            CurrentServo = DirectCast(DictionaryEntryCurrent.Value, cServoBlock).Servo
            Result.AddLast(CurrentServo)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' When RCTestServo is selected, the result is True with no port at all. Otherwise it needs a
    ''' port that is connected and a real selected servo with a valid ID whose identification is
    ''' complete.
    ''' </summary>
    Public Function IsActive() As Boolean
        If IsRealServo(GetCurrentServo, True) AndAlso GetCurrentServo Is RCTestServo Then
            Return True
        Else
            If Me.Port IsNot Nothing Then
                If Port.IsConnected Then
                    If IsRealServo(GetCurrentServo) Then
                        If cServo.IsValidID(GetCurrentServo.ID) AndAlso GetCurrentServo.IdentificationComplete Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False 'the servo is not a realServo (being at ID => byte, or More, we wouldn't want the RCTestServo)
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the received text into tokens using the Daldarel2017Q4 protocol. While Servo_AddAuto
    ''' is waiting, a QID token supplies the ID. Every other token, including those that arrive
    ''' during the wait, goes to the listed servo with the token's ID, or is logged when that ID is
    ''' not listed.
    ''' </summary>
    Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As MelveLia.cPort.DataReceivedEventArgs) Handles Port.DataReceived
        Dim Tokens As LinkedList(Of cProtocol.cToken) = cProtocol.GetTokens(e.Data, cProtocol.eProtocolType.Daldarel2017Q4)
        For Each Token As cProtocol.cToken In Tokens
            ' A QID value of Integer.MinValue is not taken, because storing it would set the idle
            ' marker and end the wait with no ID.
            If Token.Identifier = "QID" AndAlso Me.ServoIDObtained = -1 AndAlso Not Token.ValueInt = Integer.MinValue Then
                ServoIDObtained = Token.ValueInt
            ElseIf ServosID.Contains(Token.Id) Then
                DirectCast(ServosID.Item(Token.Id), cServoBlock).Servo.UpdateTelemetry(Token)
            Else
                Console.WriteLine("ERR :: ID not in list; ID = " + Token.Id.ToString)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Warnings from the port are only logged.
    ''' </summary>
    Private Sub Port_Warning(ByVal sender As Object, ByVal e As MelveLia.cPort.DataReceivedEventArgs) Handles Port.Warning
        Console.WriteLine(String.Format("WRN :: *** :: {0}", e.Data))
    End Sub

    ''' <summary>
    ''' Binds by position, so reordering the context menu items changes which action each item runs.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler Me.cmnuServos.Items.Item(0).Click, AddressOf tsmiServos_AddAuto_Click
        AddHandler Me.cmnuServos.Items.Item(1).Click, AddressOf tsmiServos_Add_Click
        AddHandler Me.cmnuServos.Items.Item(2).Click, AddressOf tsmiServos_Remove_Click
        AddHandler Me.cmnuServos.Items.Item(3).Click, AddressOf tsmiServos_RemoveAll_Click
    End Sub

    ''' <summary>
    ''' Rebuilds the lists so the row text, taken from Servo.ToString, shows the identification
    ''' result.
    ''' </summary>
    Private Sub Servo_IdentificationComplete(sender As cServo, e As EventArgs)
        RefreshServoLists()
    End Sub
    ''' <summary>
    ''' The row's Tag holds the cServo, which is used to find its combo index. Setting SelectedIndex
    ''' raises cmbServos_SelectedIndexChanged, which sets the selection again from the combo and
    ''' raises eServoSelectionChanged.
    ''' </summary>
    Private Sub lsvServos_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lsvServos.MouseDoubleClick
        If lsvServos.SelectedItems.Count > 0 Then
            _GetCurrentServo = lsvServos.SelectedItems.Item(0).Tag
            cmbServos.SelectedIndex = DirectCast(Servos.Item(GetCurrentServo), cServoBlock).ComboIndex
        End If
    End Sub
    ''' <summary>
    ''' Remove is enabled only while a row is selected, since tsmiServos_Remove_Click acts on the
    ''' first selected row.
    ''' </summary>
    Private Sub cmnuServos_Opening(ByVal sender As Object, ByVal e As CancelEventArgs) Handles cmnuServos.Opening
        If lsvServos.SelectedItems.Count > 0 Then
            Me.cmnuServos.Items.Item(2).Enabled = True
        Else
            Me.cmnuServos.Items.Item(2).Enabled = False
        End If
    End Sub
    Private Sub tsmiServos_Add_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ServoID As Integer = -1
        Try
            ' The reply is converted implicitly to Integer, so non-numeric text or a cancelled box
            ' (an empty string) throws. The catch then leaves ServoID at -1, and that value still
            ' goes to Servo_Add for its IsValidID check.
            ServoID = InputBox(String.Format("Enter a valid ID ({0}-{1})", cServo.CST_ID_VALID_MIN, cServo.CST_ID_VALID_MAX), Title:="Adding a servo manually", DefaultResponse:=ServoID.ToString)
        Catch ex As Exception
            Console.WriteLine("ERR :: Failed to add ID = " & ServoID.ToString & vbCrLf & "ErrMsg = " & ex.Message)
        End Try
        Dim ReturnTuple As Tuple(Of Boolean, cServo) = Me.Servo_Add(ServoID)
        ' Item1 is also True for an ID already listed, so that existing servo becomes the
        ' selection.
        If ReturnTuple.Item1 = True Then
            _GetCurrentServo = ReturnTuple.Item2
            cmbServos.SelectedIndex = DirectCast(Servos.Item(GetCurrentServo), cServoBlock).ComboIndex
        End If
    End Sub
    ''' <summary>
    ''' Same flow as btnAutoAdd_Click, started from the context menu.
    ''' </summary>
    Private Sub tsmiServos_AddAuto_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ReturnTuple As Tuple(Of Boolean, cServo) = Me.Servo_AddAuto()
        If ReturnTuple.Item1 = True Then
            _GetCurrentServo = ReturnTuple.Item2
            cmbServos.SelectedIndex = DirectCast(Servos.Item(GetCurrentServo), cServoBlock).ComboIndex
        End If
    End Sub
    Private Sub tsmiServos_Remove_Click(ByVal sender As Object, ByVal e As EventArgs)
        If lsvServos.SelectedItems.Count > 0 Then
            Try
                ' A Tag that is not a cServo makes the cast throw, and the catch logs it.
                Dim ServoID As Integer = DirectCast(lsvServos.SelectedItems.Item(0).Tag, cServo).Id
                Servo_Remove(ServoID)
            Catch ex As Exception
                Console.WriteLine("ERR :: Failed to obtain ID from selected item in lsvServos.")
            End Try
        End If
    End Sub
    Private Sub tsmiServos_RemoveAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        If lsvServos.Items.Count > 0 Then
            Dim ServoID As Integer
            ' Each removal rebuilds the list view, so the loop walks a copy of its items.
            For Each Item As ListViewItem In lsvServos.Items.Cast(Of ListViewItem)().ToArray()
                Try
                    ServoID = DirectCast(Item.Tag, cServo).Id
                    Servo_Remove(ServoID)
                Catch ex As Exception
                    Console.WriteLine(String.Format("ERR :: Failed to remove servo ID [{0}] from lsvServos.", DirectCast(lsvServos.Items.Item(0).Tag, cServo).Id))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends "#" followed by the ID and the command, so ServoID 5 and "QID" give "#5QID". It uses
    ''' WritePortSync when GetPortSyncClearInput is True and WritePort otherwise, then reads one
    ''' reply within ReadTimeout ms. Success needs exactly one parsed token whose Identifier equals
    ''' ExpectedIdentifier. It takes no lock itself, so callers that need an exclusive exchange hold
    ''' the port's sync lock, as Servo_Poll and Servo_GetIdent do.
    ''' </summary>
    Public Shared Function Servo_WriteRead_Blocking(ByRef Port As MelveLia.cPort, ByVal ServoID As Integer, ByVal Command As String, ByVal ExpectedIdentifier As String, ByRef Token As cProtocol.cToken, Optional ByVal Delay As Integer = 10, Optional ReadTimeout As Integer = 50, Optional ByVal GetPortSyncClearInput As Boolean = False) As Boolean
        Dim ReturnValue As Boolean = False
        'Send the command
        Dim WriteReturnTuple As Tuple(Of Boolean, String)
        Try
            If GetPortSyncClearInput = True Then WriteReturnTuple = Port.WritePortSync(String.Format("{0}{1}{2}", "#", ServoID, Command), True) Else WriteReturnTuple = Port.WritePort(String.Format("{0}{1}{2}", "#", ServoID, Command), True)
            If Not WriteReturnTuple.Item1 Then
                Console.WriteLine("ERR :: " + WriteReturnTuple.Item2)
                Return ReturnValue
            End If
        Catch ex As Exception
            Return ReturnValue
        End Try
        Dim ReadReturnTuple As Tuple(Of Boolean, String)
        Try
            ReadReturnTuple = Port.ReadPort(ReadTimeout)
            If ReadReturnTuple.Item1 = False Then
                Return ReturnValue
            End If
        Catch ex As Exception
            Return ReturnValue
        End Try

        Dim ValuesSplit As LinkedList(Of cProtocol.cToken)
        Try
            ValuesSplit = cProtocol.GetTokens(ReadReturnTuple.Item2, cProtocol.eProtocolType.Daldarel2017Q4)

            If ValuesSplit.Count = 0 Then 'verify that we got a response
                Return ReturnValue
            End If
            ' With two or more tokens, there is no way to tell which one answers this command, so
            ' the reply is rejected.
            If ValuesSplit.Count > 1 Then 'if multiple anwsers (output without command), there IS an issue, and it's impossible to identify if we got the right token...
                Return ReturnValue
            End If
            ' Token is written before the identifier check, so the caller gets the token even when
            ' the result is False.
            Token = ValuesSplit.First.Value
            If ExpectedIdentifier.Equals(Token.Identifier) Then
                ReturnValue = True
            Else
                ReturnValue = False
            End If
        Catch ex As Exception 'This can happen if any failure at the token level
            If Token IsNot Nothing Then
                Console.WriteLine("ERR :: [Servo_WriteRead_Blocking.ConfirmResponse] :: " + ex.Message + " :: Token=" + Token.ToString)
            Else
                Console.WriteLine("ERR :: [Servo_WriteRead_Blocking.ConfirmResponse] :: " + ex.Message)
            End If
            Return ReturnValue
        End Try
        Try
            ' Above 15, 10 ms is taken off: Delay 20 sleeps 10 ms and Delay 16 sleeps 6 ms, while
            ' the default of 10 sleeps the full 10 ms. The sleep runs only after a reply was
            ' parsed.
            If Delay > 15 Then Delay = Delay - 10 'Usually due to data transit...
            System.Threading.Thread.Sleep(Delay)
        Catch ex As Exception
            Console.WriteLine("ERR :: Crashed on delay; " + ex.Message)
        End Try
        Return ReturnValue
    End Function

    Private Delegate Sub Delegate_RefreshServoLists()
    Public Event eServoSelectionChanged(ByRef Servo As cServo)
    ''' <summary>
    ''' Called from other threads, for example by an identification event; Invoke runs the rebuild
    ''' on the list view's UI thread and waits for it to finish. The four pseudo entries are added
    ''' first, so real servos start at combo index 4. ListIndex records the position at insertion,
    ''' before the sort below.
    ''' </summary>
    Private Sub RefreshServoLists()
        If lsvServos.InvokeRequired Then
            lsvServos.Invoke(New Delegate_RefreshServoLists(AddressOf RefreshServoLists))
        Else
            lsvServos.Items.Clear()
            cmbServos.Items.Clear()
            cmbServos.Items.Add(EmptyServo)
            cmbServos.Items.Add(BroadcastServo)
            cmbServos.Items.Add(InListServo)
            cmbServos.Items.Add(RCTestServo)
            Dim ServoBlockCurrent As cServoBlock
            Dim Item As ListViewItem
            For Each DictionaryEntryCurrent As DictionaryEntry In Servos
                ServoBlockCurrent = DirectCast(DictionaryEntryCurrent.Value, cServoBlock)
                ' Zero-padding makes the text sort follow numeric order: 7 becomes "007" and sorts
                ' before "012".
                Item = lsvServos.Items.Add(ServoBlockCurrent.Servo.ID.ToString("000"))
                Item.SubItems.Add(ServoBlockCurrent.Servo.ToString)
                Item.Tag = ServoBlockCurrent.Servo
                ServoBlockCurrent.ListIndex = Item.Index
                ' ComboBox.Items.Add returns the new item's index, and that value is stored for
                ' later SelectedIndex assignments.
                ServoBlockCurrent.ComboIndex = cmbServos.Items.Add(ServoBlockCurrent.Servo)
            Next

            If Servos.Count > 0 Then lblCount.Text = String.Format("{0} servos", Servos.Count) Else lblCount.Text = "No servos" 'format the counting label
            lsvServos.Sort() 'the list always order on ID
            ' The clears above reset the combo selection, so this assignment raises
            ' SelectedIndexChanged, and each refresh announces the selection again.
            If GetCurrentServo IsNot Nothing Then 'Update the index to reflect the same servo as before
                If Servos.Contains(GetCurrentServo) Then
                    cmbServos.SelectedIndex = DirectCast(Servos(GetCurrentServo), cServoBlock).ComboIndex
                Else
                    _GetCurrentServo = EmptyServo
                    cmbServos.SelectedIndex = 0
                End If
            Else
                _GetCurrentServo = EmptyServo
                cmbServos.SelectedIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index 0 maps to EmptyServo. Any other index takes the item object, which may be a
    ''' pseudo-servo such as BroadcastServo. Index -1 gives Nothing as the selection and raises the
    ''' event with Nothing.
    ''' </summary>
    Private Sub cmbServos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbServos.SelectedIndexChanged
        If cmbServos.SelectedIndex = 0 Then
            _GetCurrentServo = EmptyServo
            RaiseEvent eServoSelectionChanged(GetCurrentServo)
        Else
            _GetCurrentServo = cmbServos.SelectedItem
            RaiseEvent eServoSelectionChanged(GetCurrentServo)
        End If
    End Sub

    Private Sub btnAutoAdd_Click(sender As Object, e As EventArgs) Handles btnAutoAdd.Click
        Dim ReturnTuple As Tuple(Of Boolean, cServo) = Me.Servo_AddAuto()

        If ReturnTuple.Item1 = True Then
            _GetCurrentServo = ReturnTuple.Item2
            cmbServos.SelectedIndex = DirectCast(Servos.Item(GetCurrentServo), cServoBlock).ComboIndex
        End If

    End Sub

    ''' <summary>
    ''' Calls Servo_Poll on every ID in the valid range, one after the other on the UI thread. Each
    ''' ID can take up to three 50 ms reads plus 10 ms sleeps, and DoEvents runs between IDs.
    ''' Servo_Poll already refreshes after each add; the last refresh covers the case where none was
    ''' found.
    ''' </summary>
    Private Sub btnPoll_Click(sender As Object, e As EventArgs) Handles btnPoll.Click
        If Me.Port.IsConnected Then

            MessageBox.Show("The polling will take ~12.5 s during which interface the interface will freeze. Please be patient! ;)", String.Format("Polling servos [{0}, {1}]", cServo.CST_ID_VALID_MIN, cServo.CST_ID_VALID_MAX), MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim ReturnTuple As Tuple(Of Boolean, cServo)
            For ID As Integer = cServo.CST_ID_VALID_MIN To cServo.CST_ID_VALID_MAX
                ReturnTuple = Servo_Poll(ID)
                Console.WriteLine("INF :: [btnPoll.Click] :: Servo ID {0} = {1}", ID, ReturnTuple.Item1)
                Application.DoEvents()
            Next

            RefreshServoLists()
        End If
    End Sub

    ''' <summary>
    ''' Runs the three-query exchange against each listed servo in turn. Results are ignored, and
    ''' one rebuild at the end shows the updated telemetry.
    ''' </summary>
    Private Sub btnIdent_Click(sender As Object, e As EventArgs) Handles btnIdent.Click

        If Me.Port.IsConnected Then
            For Each Servo As cServo In Me.GetServos
                Me.Servo_GetIdent(Servo)
                Application.DoEvents()
            Next
            Me.RefreshServoLists()
        End If
    End Sub

    ''' <summary>
    ''' Without a custom sorter, ListView sorts by each item's text, which here is the padded ID, so
    ''' clicking any column only toggles the direction of the ID order.
    ''' </summary>
    Private Sub lsvServos_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lsvServos.ColumnClick
        If lsvServos.Sorting = SortOrder.Ascending Then
            lsvServos.Sorting = SortOrder.Descending
        Else
            lsvServos.Sorting = SortOrder.Ascending
        End If
        lsvServos.Sort()
    End Sub
End Class
