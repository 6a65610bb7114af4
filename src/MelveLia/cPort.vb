' Wraps one System.IO.Ports.SerialPort together with the WinForms controls (or a pair of
' QuataNex.cControlBox controls) that pick a port name and toggle the connection. Two shared
' collections tie all instances together: PortList holds every constructed instance, and
' PortInUseList maps each connected port name to its owner, so each instance's list leaves out
' names held by the others. Every change to either collection pushes a list refresh to all
' instances. A connect click clones the settings, test-opens the port with CreatePort, opens it
' for real and starts a BackgroundWorker that reads lines (UART) or byte frames (MODBUS RTU) under
' SyncLock_Port and raises DataReceived or Warning. A disconnect raises a closing flag, waits for
' the worker to acknowledge it, releases the name and disposes the port.
Imports System.Collections.Generic
Public Class cPort
#Region "Public enums, structures and classes"
    ''' <summary>
    ''' Picks which DoWork handler the constructors attach to the reader worker; any value outside
    ''' the two members falls back to the UART handler.
    ''' </summary>
    Public Enum ePortType As Integer
        Standard_UART = 0
        MODBUS_RTU = 1
    End Enum
    ''' <summary>
    ''' CreatePort hands these values to the SerialPort constructor and setters, and values out of
    ''' the range those accept become a failure tuple. ReadTimeout also bounds the disconnect and
    ''' Reconnect wait loops, which run ReadTimeout + CST_MAX_WAIT_COUNT iterations.
    ''' </summary>
    Public Structure sPortSettings
        Public Name As String
        Public Baud As Integer
        Public Parity As System.IO.Ports.Parity
        Public DataBits As Integer
        Public StopBit As System.IO.Ports.StopBits
        Public ReadTimeout As Integer
        Public WriteTimeout As Integer
        Public ReadBufferSize As Integer
        Public WriteBufferSize As Integer
        Public NewLine As String

        ''' <summary>
        ''' Milliseconds to sleep before the single retry of Open after a first failure. It must be
        ''' zero or more: Thread.Sleep treats -1 as infinite and throws for other negative values,
        ''' which ends up in the failure tuple.
        ''' </summary>
        Public DelayPreOpen As Integer

        ''' <summary>
        ''' Copies every field one by one. The only change is that a Nothing Name becomes "", so the
        ''' copy's Name is never Nothing.
        ''' </summary>
        Public Function Clone() As sPortSettings
            Dim NewPortSettings As New sPortSettings
            If Name IsNot Nothing Then
                NewPortSettings.Name = Name.Clone
            Else
                NewPortSettings.Name = ""
            End If
            NewPortSettings.Baud = Baud
            NewPortSettings.Parity = Parity
            NewPortSettings.DataBits = DataBits
            NewPortSettings.StopBit = StopBit
            NewPortSettings.ReadTimeout = ReadTimeout
            NewPortSettings.WriteTimeout = WriteTimeout
            NewPortSettings.ReadBufferSize = ReadBufferSize
            NewPortSettings.WriteBufferSize = WriteBufferSize
            NewPortSettings.NewLine = NewLine
            NewPortSettings.DelayPreOpen = DelayPreOpen
            Return NewPortSettings
        End Function
    End Structure
    ''' <summary>
    ''' Carries either a text line (UART data and every Warning message) or a byte frame (MODBUS
    ''' data). Type says which of the two is set; the other property stays Nothing.
    ''' </summary>
    Public Class DataReceivedEventArgs
        Inherits EventArgs

        Public Enum eDataType As Integer
            StringVar = 0
            ByteArray = 1
        End Enum

        Private _Type As eDataType
        Private _Data As String = Nothing
        Private _DataArray() As Byte = Nothing

        Public ReadOnly Property Type() As eDataType
            Get
                Return _Type
            End Get
        End Property
        Public ReadOnly Property Data() As String
            Get
                Return _Data
            End Get
        End Property
        Public ReadOnly Property DataArray() As Byte()
            Get
                Return _DataArray
            End Get
        End Property

        Public Sub New(Data As String)
            MyBase.New()
            _Type = eDataType.StringVar
            _Data = Data
        End Sub
        ''' <summary>
        ''' Keeps the caller's array reference as given, so a receiver that edits DataArray edits
        ''' the same array the reader built.
        ''' </summary>
        Public Sub New(Data() As Byte)
            MyBase.New()
            _Type = eDataType.ByteArray
            _DataArray = Data
        End Sub
    End Class
#End Region
#Region "Private constants"
    ''' <summary>
    ''' Added to ReadTimeout to give the number of 1 ms waits allowed for the reader to stop. It
    ''' also caps the close-wait and reopen-retry loops in UpdateBaud.
    ''' </summary>
    Private Const CST_MAX_WAIT_COUNT As Integer = 10
    ''' <summary>
    ''' The UART reader counts read timeouts that leave bytes pending; once the count goes past this
    ''' value the input buffer is discarded.
    ''' </summary>
    Private Const CST_READ_MAX_ERROR_BUFFER As Integer = 1
#End Region
#Region "Private variables"

    ''' <summary>
    ''' Failure result (False, "") returned by WritePort and ReadPort when nothing else is assigned.
    ''' Tuple is immutable, so one shared instance can be handed out from every call.
    ''' </summary>
    Private Shared DefaultResult As New Tuple(Of Boolean, String)(False, "")

    ''' <summary>
    ''' Every instance, added by its constructor. Port_PushRefresh walks this list to rebuild every
    ''' port list.
    ''' </summary>
    Private Shared PortList As New LinkedList(Of cPort)
    ''' <summary>
    ''' Maps port name to the instance that holds that port open. ObtainPortList compares names
    ''' against these keys, so a name in here is hidden from every other instance's list.
    ''' </summary>
    Private Shared PortInUseList As New Hashtable

    ''' <summary>
    ''' Set only by the constructor that was used. Every UI method branches on it to choose between
    ''' the standard control set and the extended one.
    ''' </summary>
    Private isInterfaceExtended As Boolean = False
    Private WithEvents cmbList As System.Windows.Forms.ComboBox
    Private WithEvents btnConnect As System.Windows.Forms.Button
    Private lblStatus As System.Windows.Forms.Label
    Private ttpStatus As System.Windows.Forms.ToolTip
    Private WithEvents chkOverrideBaud As System.Windows.Forms.CheckBox
    Private WithEvents cmbOverrideBaud As System.Windows.Forms.ComboBox

    Private WithEvents ex_cmbList As QuataNex.cControlBox
    Private WithEvents ex_btnConnect As QuataNex.cControlBox

    ''' <summary>
    ''' While True, both reader loops keep running but skip reading, and PortIsConnected reports
    ''' connected even if the port is closed. It is set back to False on connect and at the end of a
    ''' live baud change.
    ''' </summary>
    Private Flag_PauseReading As Boolean = False
    ''' <summary>
    ''' The connection state as the connect and disconnect code last set it. It can differ from
    ''' PortIsConnected, which asks the port object itself.
    ''' </summary>
    Private _IsConnected As Boolean = False
    Private _IsReadingThreaded As Boolean = True

    Private _PortType As ePortType
    Private PortSettings As sPortSettings
    Private COMPort As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Runs the read loop chosen in the constructor. It receives COMPort as its argument, so the
    ''' loop keeps its own reference even after DisposePort sets the field to Nothing.
    ''' </summary>
    Private WithEvents ThreadDataReception As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Stop handshake: disconnect code sets RequestClosing, and the loop exits and sets
    ''' ClosingCompleted. Both flags are reset just before the worker is started.
    ''' </summary>
    Private ThreadDataReception_RequestClosing As Boolean = False
    Private ThreadDataReception_ClosingCompleted As Boolean = False

    ''' <summary>
    ''' Either supplied by the caller, so that several instances or outside code can share one lock,
    ''' or a private object. It serialises each read pass, DisposePort, UpdateBaud and
    ''' WritePortSync.
    ''' </summary>
    Private SyncLock_Port As Object

    'Events related to the port
    Public Event DataReceived(sender As Object, e As DataReceivedEventArgs)
    ''' <summary>
    ''' DataReceived and Warning are raised from the worker's DoWork, so their handlers run on a
    ''' background thread while SyncLock_Port is held. Handlers must marshal before touching
    ''' controls, and a slow handler delays the next read and any WritePortSync.
    ''' </summary>
    Public Event Warning(sender As Object, e As DataReceivedEventArgs)
    Public Event Connected(sender As Object, e As EventArgs)
    Public Event Disconnecting(sender As Object, e As EventArgs)
    Public Event Disconnected(sender As Object, e As EventArgs)

#End Region
#Region "Accessors/mutators"
    ''' <summary>
    ''' Reports the stored flag, not a live check of the port; use PortIsConnected for that.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return _IsConnected
        End Get
    End Property
    Public ReadOnly Property IsReadingThreaded() As Boolean
        Get
            Return _IsReadingThreaded
        End Get
    End Property

    Public ReadOnly Property PortType() As ePortType
        Get
            Return _PortType
        End Get
    End Property

#End Region
#Region "Public methods"
    ''' <summary>
    ''' Returns Nothing before the first connect and after any disconnect, because DisposePort
    ''' clears the field.
    ''' </summary>
    Public Shared Function GetCOMPortObject(ByRef Port As cPort) As System.IO.Ports.SerialPort
        Return Port.COMPort
    End Function
    ''' <summary>
    ''' Lets outside code take the same lock the reader uses, so its own reads and writes do not
    ''' interleave with a read pass.
    ''' </summary>
    Public Shared Function GetSyncLockObject(ByRef Port As cPort) As Object
        Return Port.SyncLock_Port
    End Function
    ''' <summary>
    ''' Each instance's RefreshList marshals to its own UI thread with a blocking Invoke, so this
    ''' returns only after every list has been rebuilt.
    ''' </summary>
    Public Shared Sub Port_PushRefresh()
        For Each PortInstance In PortList
            PortInstance.RefreshList()
        Next
    End Sub
    ''' <summary>
    ''' Called from both constructors. A second registration of the same instance is logged and
    ''' ignored, and any exception is written to the console instead of being thrown.
    ''' </summary>
    Public Shared Sub Port_Register(PortInstance As cPort)
        Try
            If PortInstance IsNot Nothing Then
                If Not PortList.Contains(PortInstance) Then
                    PortList.AddLast(PortInstance)
                    ' The refresh includes the new instance, which fills its own list right away.
                    Port_PushRefresh()
                Else
                    Console.WriteLine("ERR :: Tried to add port instance [" & PortInstance.COMPort.PortName & "] to list. Instance is already registered.")
                End If
            Else
                Console.WriteLine("ERR :: Tried to add port instance with an invalid port instance, COM port or COM port name.")
            End If
        Catch ex As Exception
            If ex IsNot Nothing Then
                If ex.Message IsNot Nothing Then
                    Console.WriteLine("ERR :: " & ex.Message)
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Releases the in-use name first, so other instances list the port again when the refresh
    ''' runs. The flag step only applies while the instance still holds a port object with a name.
    ''' </summary>
    Public Shared Sub Port_Remove(PortInstance As cPort)
        Try
            If PortInstance IsNot Nothing Then
                If PortList.Contains(PortInstance) Then
                    Port_FlagAvailable(PortInstance)
                    PortList.Remove(PortInstance)
                    Port_PushRefresh()
                Else
                    Console.WriteLine("ERR :: Tried to remove port instance [" & PortInstance.COMPort.PortName & "] to list. Instance is not registered.")
                End If
            Else
                Console.WriteLine("ERR :: Tried to remove port instance with an invalid port instance, COM port or COM port name.")
            End If
        Catch ex As Exception
            If ex IsNot Nothing Then
                If ex.Message IsNot Nothing Then
                    Console.WriteLine("ERR :: " & ex.Message)
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Needs a port object with a name, so this only works after a connect. Because the key is the
    ''' port name, a second instance flagging the same name is only logged.
    ''' </summary>
    Public Shared Sub Port_FlagInUse(PortInstance As cPort)
        Try
            If PortInstance IsNot Nothing AndAlso PortInstance.PortIsValid Then
                If Not PortInUseList.Contains(PortInstance.COMPort.PortName) Then
                    PortInUseList.Add(PortInstance.COMPort.PortName, PortInstance)
                    Port_PushRefresh()
                Else
                    Console.WriteLine("ERR :: Tried to add port instance [" & PortInstance.COMPort.PortName & "] to list. Instance is already registered.")
                End If
            Else
                Console.WriteLine("ERR :: Tried to add port instance with an invalid port instance, COM port or COM port name.")
            End If
        Catch ex As Exception
            If ex IsNot Nothing Then
                If ex.Message IsNot Nothing Then
                    Console.WriteLine("ERR :: " & ex.Message)
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Removes this port's name so that ObtainPortList shows it again to every instance after the
    ''' refresh.
    ''' </summary>
    Public Shared Sub Port_FlagAvailable(PortInstance As cPort)
        Try
            If PortInstance IsNot Nothing AndAlso PortInstance.PortIsValid Then
                If PortInUseList.Contains(PortInstance.COMPort.PortName) Then
                    PortInUseList.Remove(PortInstance.COMPort.PortName)
                    Port_PushRefresh()
                Else
                    Console.WriteLine("ERR :: Tried to remove port instance [" & PortInstance.COMPort.PortName & "] to list. Instance is not registered.")
                End If
            Else
                Console.WriteLine("ERR :: Tried to remove port instance with an invalid port instance, COM port or COM port name.")
            End If
        Catch ex As Exception
            If ex IsNot Nothing Then
                If ex.Message IsNot Nothing Then
                    Console.WriteLine("ERR :: " & ex.Message)
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Starts from the system's serial port names and, when OnlyAvailable is set, drops every name
    ''' that is a key in PortInUseList. Example: the system reports COM1, COM3 and COM4 while COM3
    ''' is in use, so the result is COM1 and COM4. Object.Equals on two strings is an ordinal,
    ''' case-sensitive match.
    ''' </summary>
    Public Shared Function ObtainPortList(Optional OnlyAvailable As Boolean = True) As LinkedList(Of String)
        Dim Result As New LinkedList(Of String)(My.Computer.Ports.SerialPortNames)
        Dim FilteredResult As New LinkedList(Of String)

        Dim IsAvailable As Boolean

        If OnlyAvailable Then
            If PortInUseList.Count > 0 Then
                For Each Port_Result In Result
                    IsAvailable = True
                    For Each Port_InUse As DictionaryEntry In PortInUseList
                        If Object.Equals(Port_Result, Port_InUse.Key) Then
                            IsAvailable = False
                            Exit For
                        End If
                    Next
                    If IsAvailable Then
                        FilteredResult.AddLast(Port_Result)
                    End If
                Next
            Else
                ' Nothing is in use, so the result is a plain copy of the system list.
                FilteredResult = New LinkedList(Of String)(Result)
            End If
        Else
            FilteredResult = New LinkedList(Of String)(Result)
        End If

        Return FilteredResult
    End Function
    ''' <summary>
    ''' Returns (opened, error message, port). Any exception while building, opening or closing
    ''' gives (False, message, Nothing). With TestPort the port is opened, checked, then closed and
    ''' disposed, so Item3 is Nothing and Item1 tells only whether the open worked. Without it the
    ''' caller receives the open port and owns it.
    ''' </summary>
    Private Shared Function CreatePort(PortSettings As sPortSettings, Optional TestPort As Boolean = True) As Tuple(Of Boolean, String, System.IO.Ports.SerialPort)
        Dim IsOpen As Boolean = False
        Dim Port As System.IO.Ports.SerialPort
        Dim DelayPreOpen As Integer = PortSettings.DelayPreOpen

        'Create the new port
        Try
            Port = New System.IO.Ports.SerialPort(PortSettings.Name, PortSettings.Baud, PortSettings.Parity, PortSettings.DataBits, PortSettings.StopBit)
            Port.NewLine = PortSettings.NewLine
            Port.ReadBufferSize = PortSettings.ReadBufferSize
            Port.ReadTimeout = PortSettings.ReadTimeout
            Port.WriteBufferSize = PortSettings.WriteBufferSize
            Port.WriteTimeout = PortSettings.WriteTimeout
        Catch ex As Exception
            Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(False, ex.Message, Nothing)
        End Try

        'Open the port
        Try
            Port.Open()
        Catch ex As Exception
            Try
                ' A failed first Open is retried exactly once after DelayPreOpen milliseconds; the
                ' message of the second failure is the one returned.
                System.Threading.Thread.Sleep(DelayPreOpen)
                Port.Open()
            Catch ex2 As Exception
                Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(False, ex2.Message, Nothing)
            End Try
        End Try

        'Get the new state of the port
        Try
            ' IsOpen is read before any test-mode close, so Item1 reports the opened state even
            ' though the port is closed again below.
            IsOpen = Port.IsOpen
        Catch ex As Exception
            Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(False, ex.Message, Nothing)
        End Try

        'If we don't want to get the port object returned as a result of this sub, get rid of it
        If TestPort Then
            'Close the port
            Try
                Port.Close()
            Catch ex As Exception
                Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(False, ex.Message, Nothing)
            End Try
            'Dispose the port
            Try
                Port.Dispose()
            Catch ex As Exception
                Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(False, ex.Message, Nothing)
            End Try
            'Set the port object to nothing
            Port = Nothing
        End If

        Return New Tuple(Of Boolean, String, System.IO.Ports.SerialPort)(IsOpen, "", Port)
    End Function
#End Region
#Region "Initializer"
    ''' <summary>
    ''' Constructor for the standard controls. mList must not be Nothing, since its style is set
    ''' below. A supplied mcmbOverrideBaud must already hold at least one item, because its
    ''' SelectedIndex is set to 0. Cancellation and progress support are enabled only for threaded
    ''' reading, but a DoWork handler is attached either way.
    ''' </summary>
    Public Sub New(mPortSettings As sPortSettings, mList As System.Windows.Forms.ComboBox,
                   mConnect As System.Windows.Forms.Button, mStatus As System.Windows.Forms.Label, Optional mToolTip As System.Windows.Forms.ToolTip = Nothing,
                   Optional mReadingThreaded As Boolean = True, Optional mSyncLock_Port As Object = Nothing, Optional mPortType As ePortType = ePortType.Standard_UART,
                   Optional ByRef mchkOverrideBaud As System.Windows.Forms.CheckBox = Nothing, Optional ByRef mcmbOverrideBaud As System.Windows.Forms.ComboBox = Nothing)
        isInterfaceExtended = False
        cmbList = mList
        btnConnect = mConnect
        lblStatus = mStatus
        ttpStatus = mToolTip
        chkOverrideBaud = mchkOverrideBaud
        cmbOverrideBaud = mcmbOverrideBaud
        PortSettings = mPortSettings
        _IsReadingThreaded = mReadingThreaded

        'Sync lock to be used
        If mSyncLock_Port IsNot Nothing Then
            SyncLock_Port = mSyncLock_Port
        Else
            SyncLock_Port = New Object
        End If

        _PortType = mPortType

        If mcmbOverrideBaud IsNot Nothing Then
            mcmbOverrideBaud.SelectedIndex = 0
        End If

        ' DropDownList stops the user from typing a name, so a connect can only use a name taken
        ' from ObtainPortList.
        cmbList.DropDownStyle = ComboBoxStyle.DropDownList

        Select Case PortType
            Case ePortType.Standard_UART
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_UART_Work
            Case ePortType.MODBUS_RTU
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_MODBUS_RTU_Work
            Case Else
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_UART_Work
        End Select

        If IsReadingThreaded Then
            ThreadDataReception.WorkerSupportsCancellation = True
            ThreadDataReception.WorkerReportsProgress = True
        End If

        ' Registering runs Port_PushRefresh, which fills this instance's list as the last step,
        ' after all fields are set.
        Port_Register(Me)
    End Sub
    ''' <summary>
    ''' Constructor for the extended controls. There is no status label, tooltip or baud override in
    ''' this mode, so UpdateInterface ignores the status text and the configured baud is always
    ''' used.
    ''' </summary>
    Public Sub New(mPortSettings As sPortSettings, mList As QuataNex.cControlBox,
                   mConnect As QuataNex.cControlBox,
                   Optional mReadingThreaded As Boolean = True, Optional mSyncLock_Port As Object = Nothing, Optional mPortType As ePortType = ePortType.Standard_UART)
        isInterfaceExtended = True
        ex_cmbList = mList
        ex_btnConnect = mConnect
        PortSettings = mPortSettings
        _IsReadingThreaded = mReadingThreaded

        'Sync lock to be used
        If mSyncLock_Port IsNot Nothing Then
            SyncLock_Port = mSyncLock_Port
        Else
            SyncLock_Port = New Object
        End If

        _PortType = mPortType

        Select Case PortType
            Case ePortType.Standard_UART
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_UART_Work
            Case ePortType.MODBUS_RTU
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_MODBUS_RTU_Work
            Case Else
                AddHandler ThreadDataReception.DoWork, AddressOf ThreadDataReception_UART_Work
        End Select

        If IsReadingThreaded Then
            ThreadDataReception.WorkerSupportsCancellation = True
            ThreadDataReception.WorkerReportsProgress = True
        End If

        Port_Register(Me)
    End Sub
#End Region
#Region "Private methods"
    Private Delegate Sub DELEGATE_RefreshList()
    ''' <summary>
    ''' Re-enters itself through Invoke when called off the UI thread. The extended path reuses the
    ''' list-open handler, passing the box's current value and index so the current selection is
    ''' offered again.
    ''' </summary>
    Private Sub RefreshList()
        If isInterfaceExtended Then
            If ex_cmbList.InvokeRequired Then
                ex_cmbList.Invoke(New DELEGATE_RefreshList(AddressOf RefreshList))
            Else
                ex_cmbList_eMainControl_ListBeforeOpen(Nothing, New QuataNex.cExtendedComboBox.OpenEventArgs(ex_cmbList.CurrentValueCombo, ex_cmbList.CurrentIndex))
            End If
        Else
            If cmbList.InvokeRequired Then
                cmbList.Invoke(New DELEGATE_RefreshList(AddressOf RefreshList))
            Else
                cmbList_UpdateList()
            End If
        End If
    End Sub
    Private Delegate Sub Delegate_UpdateInterface(ByVal ButtonText As String, ByVal StatusText As String, ByVal ComboEnabled As Boolean, ByVal ButtonEnabled As Boolean)
    ''' <summary>
    ''' Marshals to the UI thread the same way RefreshList does. In standard mode the override-baud
    ''' controls follow the port list's enabled state, so the baud cannot be changed while
    ''' connecting or connected.
    ''' </summary>
    Private Sub UpdateInterface(ByVal ButtonText As String, ByVal StatusText As String, ByVal ComboEnabled As Boolean, ByVal ButtonEnabled As Boolean)
        If isInterfaceExtended Then
            If ex_btnConnect.InvokeRequired Then
                ex_btnConnect.Invoke(New Delegate_UpdateInterface(AddressOf UpdateInterface), ButtonText, StatusText, ComboEnabled, ButtonEnabled)
            Else
                ex_btnConnect.UpdateText(ButtonText)
                ex_cmbList.UpdateEnable(ComboEnabled)
                ex_btnConnect.UpdateEnable(ButtonEnabled)
            End If
        Else
            If btnConnect.InvokeRequired Then
                btnConnect.Invoke(New Delegate_UpdateInterface(AddressOf UpdateInterface), ButtonText, StatusText, ComboEnabled, ButtonEnabled)
            Else
                btnConnect.Text = ButtonText

                lblStatus.Text = "Status: " & StatusText
                If ttpStatus IsNot Nothing Then
                    ' The tooltip repeats the whole label text, including any error message placed
                    ' on its second line.
                    ttpStatus.SetToolTip(lblStatus, lblStatus.Text)
                End If

                cmbList.Enabled = ComboEnabled
                btnConnect.Enabled = ButtonEnabled

                If chkOverrideBaud IsNot Nothing Then
                    chkOverrideBaud.Enabled = cmbList.Enabled
                End If
                If cmbOverrideBaud IsNot Nothing Then
                    cmbOverrideBaud.Enabled = cmbList.Enabled
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the list is disabled, which keeps a connected instance's own port name in
    ''' place. Otherwise it refills the list with available names and selects the stored name if
    ''' present, or else the first item containing "COM". Example: the items are COM1 and COM4; a
    ''' stored name of COM4 selects index 1, while a stored COM9 selects COM1. If no item contains
    ''' "COM", nothing is selected and connect stops early.
    ''' </summary>
    Private Sub cmbList_UpdateList()
        If cmbList.Enabled Then
            cmbList.Text = ""
            cmbList.Items.Clear()

            For Each ValidPort In ObtainPortList()
                cmbList.Items.Add(ValidPort)
            Next

            If cmbList.Items.Count > 0 Then
                If Not String.IsNullOrEmpty(PortSettings.Name) Then
                    For idx = 0 To cmbList.Items.Count - 1 Step 1
                        If String.Equals(cmbList.Items(idx).ToString, PortSettings.Name) Then
                            cmbList.SelectedIndex = idx
                            Exit Sub
                        End If
                    Next
                End If

                For idx = 0 To cmbList.Items.Count - 1 Step 1
                    If cmbList.Items(idx).ToString.IndexOf("COM") > -1 Then
                        cmbList.SelectedIndex = idx
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the list each time it opens, so ports attached since the last refresh appear.
    ''' </summary>
    Private Sub cmbList_DropDown(sender As Object, e As EventArgs) Handles cmbList.DropDown
        cmbList_UpdateList()
    End Sub
    ''' <summary>
    ''' Offers the available names and the current display value, or "" when nothing is selected
    ''' (index -1).
    ''' </summary>
    Private Sub ex_cmbList_eMainControl_ListBeforeOpen(sender As Object, e As QuataNex.cExtendedComboBox.OpenEventArgs) Handles ex_cmbList.eMainControl_ListBeforeOpen
        If ex_cmbList.IsEnabled Then
            If e.Index > -1 Then
                ex_cmbList.UpdateContextMenu(ObtainPortList, e.Value.ValueDisplay)
            Else
                ex_cmbList.UpdateContextMenu(ObtainPortList, "")
            End If
        End If
    End Sub
    ''' <summary>
    ''' A single toggle used by both button kinds and by Reconnect, which passes Nothing for both
    ''' arguments. The disconnect branch stops the reader, raises Disconnecting, releases the name,
    ''' disposes the port, resets the controls and raises Disconnected. The connect branch validates
    ''' the selection, builds draft settings, test-opens, opens, starts the reader and then flags
    ''' the name as in use.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click, ex_btnConnect.eMainControl_Click

        Dim Status As String = ""

        ' Decides by the port object's state, not by _IsConnected.
        If PortIsConnected() Then
            'Port is open => close it

            If isInterfaceExtended Then
                ' Keeps the current text and list state and only disables the button, so a second
                ' click cannot arrive while the reader is being stopped.
                UpdateInterface(ex_btnConnect.DisplayText, "Disconnecting...", Me.ex_cmbList.Enabled, False)
            Else
                UpdateInterface(btnConnect.Text, "Disconnecting...", Me.cmbList.Enabled, False)
            End If


            If IsReadingThreaded Then
                ThreadDataReception_RequestClosing = True

                Dim ThreadWaitCount As Integer = 0
                ' The worker is asked to stop through a flag, not through cancellation. This loop
                ' sleeps 1 ms at most ReadTimeout + CST_MAX_WAIT_COUNT times, long enough for a
                ' worker blocked in a read to time out and finish its pass.
                Do While Not ThreadDataReception_ClosingCompleted AndAlso ThreadWaitCount < PortSettings.ReadTimeout + CST_MAX_WAIT_COUNT
                    System.Threading.Thread.Sleep(1)
                    ThreadWaitCount = ThreadWaitCount + 1
                Loop

                ' Reached when the reader never acknowledged within the limit. Example:
                ' ReadTimeout 500 allows at least 510 ms, because each Sleep(1) lasts at least 1
                ' ms. A ReadTimeout of -1 (SerialPort.InfiniteTimeout) leaves only 9 iterations.
                If ThreadWaitCount >= PortSettings.ReadTimeout + CST_MAX_WAIT_COUNT Then
                    Try
                        ThreadDataReception.Dispose()
                    Catch ex As Exception
                        Console.WriteLine("ERR :: [cPort].Finalize :: ThreadDataReception.Dispose() exception = " & ex.Message)
                    End Try
                    Console.WriteLine("ERR :: WaitCount == " & ThreadWaitCount.ToString & " / " & CST_MAX_WAIT_COUNT.ToString)
                End If
            Else
                Console.WriteLine("INF :: Not threaded, skipping all thread related dispose")
            End If

            ' Raised after the reader has stopped but before the port is disposed, so handlers can
            ' still use the port object.
            RaiseEvent Disconnecting(Me, EventArgs.Empty)

            Port_FlagAvailable(Me)
            DisposePort()
            Status = "Port is closed" & Status
            UpdateInterface("CONNECT", Status, True, True)

            _IsConnected = False
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        Else
            'Port is closed => open if possible

            If isInterfaceExtended Then
                ' The extended box's "N/A" value is treated as having nothing selected.
                If ex_cmbList.CurrentValue = "N/A" Then
                    'Task aborted because button should not even be enabled if nothing is present or selected
                    Exit Sub
                End If

                ' Both controls are disabled during the attempt, so no second connect can start in
                ' parallel.
                UpdateInterface(ex_btnConnect.DisplayText, "Connecting...", False, False)
            Else
                If cmbList.Items.Count = 0 OrElse cmbList.SelectedItem Is Nothing Then
                    'Task aborted because button should not even be enabled if nothing is present or selected
                    Exit Sub
                End If

                UpdateInterface(btnConnect.Text, "Connecting...", False, False)
            End If


            ' Works on a copy, so the chosen name and any baud override go only into this
            ' session's port. PortSettings keeps its configured name and baud.
            Dim DraftPortSettings As sPortSettings = PortSettings.Clone

            If Not isInterfaceExtended Then
                'Set current COM port in settings
                DraftPortSettings.Name = cmbList.SelectedItem.ToString
            Else
                'Set current COM port in settings
                DraftPortSettings.Name = ex_cmbList.CurrentValue
            End If

            Dim PortResult As Tuple(Of Boolean, String, System.IO.Ports.SerialPort)

            'Get desired baud
            If chkOverrideBaud IsNot Nothing AndAlso cmbOverrideBaud IsNot Nothing AndAlso chkOverrideBaud.Checked Then
                Dim OverrideValue As Integer
                Try
                    OverrideValue = cmbOverrideBaud.SelectedItem
                    DraftPortSettings.Baud = OverrideValue
                Catch ex As Exception
                    DraftPortSettings.Baud = PortSettings.Baud
                End Try
            End If

            ' The first call only proves that the port can be opened, then closes it. The port
            ' that is kept comes from the second call, made only when the test succeeded; a test
            ' failure shows "(test)" in the status.
            PortResult = CreatePort(DraftPortSettings, True)
            If PortResult.Item1 Then
                PortResult = CreatePort(DraftPortSettings, False)
                If PortResult.Item1 AndAlso PortResult.Item3 IsNot Nothing Then


                    'Attempt to start the port using the newly defined settings
                    COMPort = PortResult.Item3

                    ' The handshake flags are reset here; a ClosingCompleted left True from the
                    ' previous session would otherwise end the next disconnect wait at once.
                    If IsReadingThreaded Then
                        ThreadDataReception_RequestClosing = False
                        ThreadDataReception_ClosingCompleted = False
                        Flag_PauseReading = False

                        Try
                            ' RunWorkerAsync throws InvalidOperationException while the worker is
                            ' still busy, for example when a previous reader did not stop within
                            ' its wait. The catch then rolls back: it disposes the new port and
                            ' reports a failed connection.
                            ThreadDataReception.RunWorkerAsync(COMPort)
                        Catch ex As Exception
                            UpdateInterface("CONNECT", "Connection failed" & vbNewLine & PortResult.Item2, True, True)
                            Port_FlagAvailable(Me)
                            DisposePort()
                            _IsConnected = False
                            RaiseEvent Disconnected(Me, EventArgs.Empty)
                            Exit Sub
                        End Try
                    Else
                        Console.WriteLine("INF :: Not threaded, skipping all thread related creation & background worker async stuff")
                    End If

                    UpdateInterface("DISC", "Connecting...", False, False)
                    ' The list is already disabled at this point, so the refresh triggered by
                    ' flagging the name skips this instance and leaves its selected name in place.
                    Port_FlagInUse(Me)
                    _IsConnected = True
                    RaiseEvent Connected(Me, EventArgs.Empty)
                    UpdateInterface("DISC", "Connected!", False, True)
                Else
                    ' The second open failed after the test open succeeded. COMPort was not
                    ' assigned, so there is no port to dispose.
                    UpdateInterface("CONNECT", "Connection failed" & vbNewLine & PortResult.Item2, True, True)
                    Port_FlagAvailable(Me)

                    _IsConnected = False
                    RaiseEvent Disconnected(Me, EventArgs.Empty)
                End If
            Else
                UpdateInterface("CONNECT", "Connection failed (test)" & vbNewLine & PortResult.Item2, True, True)
                Port_FlagAvailable(Me)

                _IsConnected = False
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            End If
        End If
    End Sub
#End Region
#Region "Public methods"
    ''' <summary>
    ''' Same sequence as the disconnect branch of the click handler, but it also runs when only
    ''' _IsConnected is set, and it forces a full garbage collection and waits for pending
    ''' finalizers both before and after disposing the port. It returns True when there was nothing
    ''' to close as well. False means an exception stopped it partway, which can leave the state
    ''' partly changed.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Try
            Dim Status As String = ""

            If PortIsConnected() OrElse IsConnected Then
                'Port is open => close it

                If isInterfaceExtended Then
                    UpdateInterface(ex_btnConnect.DisplayText, "Disconnecting...", Me.ex_cmbList.Enabled, False)
                Else
                    UpdateInterface(btnConnect.Text, "Disconnecting...", Me.cmbList.Enabled, False)
                End If

                If IsReadingThreaded Then
                    ThreadDataReception_RequestClosing = True

                    Dim ThreadWaitCount As Integer = 0
                    Do While Not ThreadDataReception_ClosingCompleted AndAlso ThreadWaitCount < PortSettings.ReadTimeout + CST_MAX_WAIT_COUNT
                        System.Threading.Thread.Sleep(1)
                        ThreadWaitCount = ThreadWaitCount + 1
                    Loop

                    If ThreadWaitCount >= PortSettings.ReadTimeout + CST_MAX_WAIT_COUNT Then
                        Try
                            ThreadDataReception.Dispose()
                        Catch ex As Exception
                            Console.WriteLine("ERR :: [cPort].Finalize :: ThreadDataReception.Dispose() exception = " & ex.Message)
                        End Try
                        Console.WriteLine("ERR :: WaitCount == " & ThreadWaitCount.ToString & " / " & CST_MAX_WAIT_COUNT.ToString)
                    End If
                Else
                    Console.WriteLine("INF :: Not threaded, skipping all thread related dispose")
                End If

                RaiseEvent Disconnecting(Me, EventArgs.Empty)

                Port_FlagAvailable(Me)
                GC.Collect()
                GC.WaitForPendingFinalizers()
                DisposePort()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Status = "Port is closed" & Status
                UpdateInterface("CONNECT", Status, True, True)

                _IsConnected = False
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            End If

            Return True
        Catch ex As Exception
            Console.WriteLine("ERR :: [cPort].Disconnect :: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' If connected, the first toggle disconnects and the second reconnects. If the reconnect fails
    ''' but the state still reads connected, a third toggle closes it. Between the toggles, messages
    ''' are pumped while the reader is busy: it stays busy until its completion runs on the UI thread.
    ''' </summary>
    Public Function Reconnect() As Boolean
        If IsConnected Then
            btnConnect_Click(Nothing, Nothing)
        End If
        Dim ThreadWaitCount As Integer = 0
        ' When nothing was connected, the first toggle is skipped, the worker is not busy, and
        ' this loop exits at once.
        Do While ThreadDataReception.IsBusy AndAlso ThreadWaitCount < PortSettings.ReadTimeout + CST_MAX_WAIT_COUNT
            Application.DoEvents()
            System.Threading.Thread.Sleep(1)
            ThreadWaitCount = ThreadWaitCount + 1
        Loop
        ' This toggle connects using whatever the port list currently has selected.
        btnConnect_Click(Nothing, Nothing)

        If PortIsConnected() Then
            Return True
        Else
            If IsConnected Then
                btnConnect_Click(Nothing, Nothing)
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' The Nothing test is repeated inside the lock because another thread may have disposed the
    ''' port while this one waited. The base stream is disposed before Close. Even when disposal
    ''' throws, the field is cleared and True is returned; False means there was no port object at
    ''' all. Taking SyncLock_Port makes this wait for the end of any read pass in progress.
    ''' </summary>
    Public Function DisposePort() As Boolean
        Dim Result As Boolean = False
        If COMPort IsNot Nothing Then
            SyncLock SyncLock_Port
                Try
                    If COMPort IsNot Nothing Then
                        If COMPort.IsOpen Then
                            COMPort.BaseStream.Dispose()
                            COMPort.Close()
                        End If
                        COMPort.Dispose()
                    End If
                Catch ex As Exception
                    Try
                        If COMPort IsNot Nothing Then
                            COMPort.Dispose()
                        End If
                        If ex.Message IsNot Nothing Then
                            Console.WriteLine("ERR :: DisposePort() issue :: " & ex.Message)
                        Else
                            Console.WriteLine("ERR :: DisposePort() issue :: " + ex.Message.ToString)
                        End If
                    Catch ex2 As Exception
                        If ex2.Message IsNot Nothing Then
                            Console.WriteLine("ERR :: ERR :: Compounded DisposePort() issue :: " & ex.Message & " :: " & ex2.Message)
                        Else
                            Console.WriteLine("ERR :: ERR :: Compounded DisposePort() issue :: " & ex.Message & " :: " + ex2.ToString)
                        End If
                    End Try
                End Try

                ' After this the reader's own reference points to a closed port, so its IsOpen
                ' check stops it from reading.
                COMPort = Nothing

                Result = True
            End SyncLock
        End If
        Return Result
    End Function

    ''' <summary>
    ''' True only when a port object exists and has a name; this says nothing about whether it is
    ''' open. The flag methods require it.
    ''' </summary>
    Public Function PortIsValid() As Boolean
        PortIsValid = COMPort IsNot Nothing
        If PortIsValid Then
            PortIsValid = COMPort.PortName IsNot Nothing
        End If
    End Function

    ''' <summary>
    ''' Also counts a paused port as connected, so a port closed while Flag_PauseReading is set
    ''' still reads as connected.
    ''' </summary>
    Public Function PortIsConnected() As Boolean
        PortIsConnected = COMPort IsNot Nothing
        If PortIsConnected Then
            PortIsConnected = COMPort.PortName IsNot Nothing AndAlso (COMPort.IsOpen OrElse Flag_PauseReading)
        End If
    End Function

    ''' <summary>
    ''' Returns True with no work when the baud is unchanged. Otherwise the new baud is stored in
    ''' PortSettings in every case, even when the result is False. Live on a connected port, the
    ''' port is closed, its baud is set and it is reopened. Not live on a disconnected port, only
    ''' the stored value changes. Either mixed case returns False. Any change is followed by a 20 ms
    ''' sleep.
    ''' </summary>
    Public Function UpdateBaud(NewBaud As Integer, Optional LiveUpdate As Boolean = False) As Boolean
        Dim Result As Boolean = True

        If PortSettings.Baud <> NewBaud Then
            Dim IsOpenDiagnosticCount As Integer

            SyncLock SyncLock_Port
                PortSettings.Baud = NewBaud

                If LiveUpdate AndAlso IsConnected Then
                    'Update the baud rate live (an unclean attempt... works 99.99% of the time)
                    Try
                        'Close the port
                        COMPort.Close()
                        'Wait for port to close
                        System.Threading.Thread.Sleep(1)
                        'Wait until the port is closed properly (IsOpen == False)
                        IsOpenDiagnosticCount = 0
                        ' Backoff of 1, 2, ... 10 ms between checks, at most 55 ms in all before
                        ' the baud is set anyway.
                        Do While COMPort.IsOpen AndAlso IsOpenDiagnosticCount < CST_MAX_WAIT_COUNT
                            IsOpenDiagnosticCount = IsOpenDiagnosticCount + 1
                            System.Threading.Thread.Sleep(IsOpenDiagnosticCount)
                        Loop
                        If IsOpenDiagnosticCount > 0 Then
                            Console.WriteLine("DBG :: COMPort.IsOpen count = " & IsOpenDiagnosticCount.ToString)
                        End If
                        'Reset the diagnostic count
                        IsOpenDiagnosticCount = 0
                        'Update the baud rate of the port
                        COMPort.BaudRate = PortSettings.Baud
                        ' The first Open runs without delay. Each failure sleeps count squared
                        ' milliseconds (1, 4, 9 ... 100), so ten failures add 385 ms before the
                        ' loop gives up with the port closed.
                        Do
                            Try
                                'Open the port again
                                COMPort.Open()
                            Catch ex As Exception
                                IsOpenDiagnosticCount = IsOpenDiagnosticCount + 1
                                System.Threading.Thread.Sleep(IsOpenDiagnosticCount ^ 2)
                                Console.WriteLine("ERR :: Live port baud rate update :: " & ex.Message)
                            End Try
                        Loop While COMPort.IsOpen = False AndAlso IsOpenDiagnosticCount < CST_MAX_WAIT_COUNT
                        If IsOpenDiagnosticCount > 0 Then
                            Console.WriteLine("DBG :: COMPort.Open error count = " & IsOpenDiagnosticCount.ToString)
                        End If
                        'Return True if the COM port is opened properly, or False if it is not
                        Result = COMPort.IsOpen
                    Catch ex As Exception
                        Console.WriteLine("ERR :: Live baud rate crash :: " & ex.Message)
                        Result = False
                    End Try
                    ' The reader is blocked on the lock for this whole block, so it resumes with
                    ' the pause cleared and both buffers emptied of anything held over the reopen.
                    Flag_PauseReading = False
                    ClearBuffers(True, True)
                ElseIf Not LiveUpdate AndAlso Not IsConnected Then
                    'Just update the baud rate without messing with the port... it's closed so whatevs
                    Try
                        ' With no port object, only the stored baud is updated; it is used at the
                        ' next connect.
                        PortSettings.Baud = NewBaud
                        If COMPort IsNot Nothing Then COMPort.BaudRate = PortSettings.Baud
                        Result = True
                    Catch ex As Exception
                        Console.WriteLine("ERR :: Live baud rate crash :: " & ex.Message)
                        Result = False
                    End Try
                Else
                    Result = False
                End If
            End SyncLock

            'Once updated, wait a bit for stability
            System.Threading.Thread.Sleep(20)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Replaces all settings without taking the lock. An open port is not changed; the new values
    ''' apply at the next connect, although disconnect and Reconnect waits use the new ReadTimeout
    ''' right away.
    ''' </summary>
    Public Function UpdateSettings(mPortSettings As sPortSettings) As Boolean
        PortSettings = mPortSettings
        Return True
    End Function

    ''' <summary>
    ''' Sends the character "R" followed by the value as two bytes, high byte first. Example: 1000
    ''' gives High 3 and Low 232, since 3 × 256 + 232 = 1000. A value outside 0 to 65535, or no port
    ''' object, makes a conversion or the write throw, and the result is False. No lock is taken.
    ''' </summary>
    Public Function WriteUINT16_T(Value As Integer) As Boolean
        Dim High As Byte
        Dim Low As Byte

        Try
            High = Math.Floor(Value / 256)
            Low = (Value Mod 256)

            COMPort.Write("R")
            COMPort.Write({High, Low}, 0, 2)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Out-of-range arguments are clamped instead of thrown. Example: with 10 bytes, Offset 4 and
    ''' Count 20, Count becomes 6 and bytes 4 to 9 are written. With Offset 12 and Count 3, Offset
    ''' becomes 7. The default Count of 0 writes no bytes. On any exception a Warning is raised and
    ''' (False, "") comes back, without the exception message.
    ''' </summary>
    Public Function WritePort(Data() As Byte, Optional Offset As Integer = 0, Optional Count As Integer = 0) As Tuple(Of Boolean, String)
        Dim Result As Tuple(Of Boolean, String) = DefaultResult
        Try
            If Offset < 0 Then Offset = 0
            If Count < 0 Then Count = 0
            If Offset > Data.Length Then Offset = Math.Max(Data.Length - Count, 0)
            If Offset + Count > Data.Length Then Count = Data.Length - Offset
            COMPort.Write(Data, Offset, Count)
            Result = New Tuple(Of Boolean, String)(True, "")
        Catch ex As Exception
            RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR :: WritePort :: Data was empty or null"))
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' WriteLine appends the port's NewLine, which CreatePort took from the settings. Success
    ''' returns the text that was sent; failure returns the exception message and also raises a
    ''' Warning.
    ''' </summary>
    Public Function WritePort(Data As String, Optional EndLine As Boolean = True) As Tuple(Of Boolean, String)
        Dim Result As Tuple(Of Boolean, String) = DefaultResult
        Try
            If EndLine Then
                COMPort.WriteLine(Data)
            Else
                COMPort.Write(Data)
            End If
            Result = New Tuple(Of Boolean, String)(True, Data)
        Catch ex As Exception
            RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR :: WritePort :: Data was empty or null"))
            Result = New Tuple(Of Boolean, String)(False, ex.Message)
        End Try
        Return Result
    End Function
    Public Function WritePortSync(Data As String, Optional EndLine As Boolean = True) As Tuple(Of Boolean, String)
        ' The background readers take the same lock on every pass, so none reads while the buffers
        ' are cleared and the data is written.
        SyncLock SyncLock_Port
            'Clear out all data in the current buffers
            ClearBuffers(True, True)

            'Carry on with sending this data
            Return WritePort(Data, EndLine)
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads one byte at a time and treats the first read timeout after at least one byte as the
    ''' end of a frame. Example: with ReadTimeout 50, a device that sends 8 bytes and then goes
    ''' quiet gets an 8-byte frame about 50 ms later. TimeOut is checked only between reads, so a
    ''' blocked read can run past it. No lock is taken, so a running reader worker competes for the
    ''' same bytes.
    ''' </summary>
    Public Function ReadPort_MODBUS(Optional TimeOut As Integer = 1000) As Tuple(Of Boolean, String, DataReceivedEventArgs)
        Dim Watch As New Stopwatch

        Dim ReadBuffer As New List(Of Byte)
        Watch.Restart()

        Do
            Try
                ' A closed port discards any partial frame and keeps polling until TimeOut ends
                ' with "Timeout".
                If Not COMPort.IsOpen Then
                    ReadBuffer.Clear()
                Else
                    ReadBuffer.Add(COMPort.ReadByte)
                End If
            Catch ex As TimeoutException
                If ReadBuffer.Count > 0 Then
                    Dim ReadResult() As Byte = ReadBuffer.ToArray
                    Return New Tuple(Of Boolean, String, DataReceivedEventArgs)(True, "", New DataReceivedEventArgs(ReadResult))
                Else
                    ReadBuffer.Clear()
                End If
            Catch ex As Exception
                Return New Tuple(Of Boolean, String, DataReceivedEventArgs)(False, ex.Message, Nothing)
            End Try
            System.Threading.Thread.Sleep(1)
        Loop While Watch.ElapsedMilliseconds <= TimeOut

        Return New Tuple(Of Boolean, String, DataReceivedEventArgs)(False, "Timeout", Nothing)
    End Function
    ''' <summary>
    ''' The port must be connected: its timeout is read before the Try, so a Nothing port throws to
    ''' the caller. A positive mReadTimeOut replaces the read timeout for this one call, and Finally
    ''' restores the previous value.
    ''' </summary>
    Public Function ReadPort(Optional mReadTimeOut As Integer = 0) As Tuple(Of Boolean, String)
        Dim Result As Tuple(Of Boolean, String) = DefaultResult
        Dim PreviousTimeout As Integer = COMPort.ReadTimeout

        Try
            If mReadTimeOut > 0 Then
                COMPort.ReadTimeout = mReadTimeOut
            End If

            Dim ReadResult As String = COMPort.ReadLine()
            If Not String.IsNullOrEmpty(ReadResult) Then
                Result = New Tuple(Of Boolean, String)(True, ReadResult)
            Else
                Result = New Tuple(Of Boolean, String)(False, "EmptyOrNull")
            End If
        Catch ex As TimeoutException
            Result = New Tuple(Of Boolean, String)(False, "Timeout")
        Catch ex As Exception
            Result = New Tuple(Of Boolean, String)(False, "ERR: BlockingRead :: " & ex.Message)
        Finally
            COMPort.ReadTimeout = PreviousTimeout
        End Try

        Return Result
    End Function

    ''' <param name="Input">Clears input related buffers</param>
    ''' <param name="Output">Clears output related buffers</param>
    ''' <returns>True if the port is open and the requested buffers were cleared, False otherwise</returns>
    Public Function ClearBuffers(Optional Input As Boolean = False, Optional Output As Boolean = False) As Boolean
        Try
            ' The Discard calls throw on a closed port, so a closed port or no port object simply
            ' returns False.
            If COMPort IsNot Nothing AndAlso COMPort.IsOpen Then
                If Input Then
                    COMPort.DiscardInBuffer()
                End If
                If Output Then
                    COMPort.DiscardOutBuffer()
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
#Region "Threaded data reception"
    ''' <summary>
    ''' Builds a frame one byte per pass and releases the lock between bytes, so other users of the
    ''' lock can get in mid-frame. A ReadByte timeout closes the frame: a non-empty buffer is raised
    ''' as DataReceived and then cleared. Any other exception raises a Warning and keeps the partial
    ''' buffer.
    ''' </summary>
    Private Sub ThreadDataReception_MODBUS_RTU_Work(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim ReadMODBUSbuffer As New List(Of Byte)
        Dim ReadMODBUSarray() As Byte
        Dim PrivatePort As System.IO.Ports.SerialPort = DirectCast(e.Argument, System.IO.Ports.SerialPort)

        'The current thread is allowed to operate only as long as it is not requesting to close itself
        Do While Not Me.ThreadDataReception_RequestClosing

            'Only one transmit/receive function is allowed to operate at any given time (without this SyncLock, the serial port Thread is allowed to monopolize the serial port)
            SyncLock SyncLock_Port
                'If an external blocking operation is not operating
                If Me.Flag_PauseReading = False Then
                    Try
                        If Not PrivatePort.IsOpen Then
                            ReadMODBUSbuffer.Clear()
                        Else
                            ReadMODBUSbuffer.Add(PrivatePort.ReadByte)
                        End If
                    Catch ex As TimeoutException
                        If ReadMODBUSbuffer.Count > 0 Then
                            ReadMODBUSarray = ReadMODBUSbuffer.ToArray
                            RaiseEvent DataReceived(Me, New DataReceivedEventArgs(ReadMODBUSarray))
                        End If
                        ReadMODBUSbuffer.Clear()
                    Catch ex As Exception
                        RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR: [ThreadDataReception] :: " & ex.Message))
                    End Try
                End If
            End SyncLock

            'Allow other threads to operate before reloading again
            System.Threading.Thread.Sleep(1)
        Loop
        ' The disconnect wait loops watch for this flag, which is set only after the current pass
        ' and its lock have finished.
        Me.ThreadDataReception_ClosingCompleted = True
    End Sub
    ''' <summary>
    ''' Calls ReadLine only when bytes are waiting, so the lock is not held through a full
    ''' ReadTimeout while the line is idle. A bare NewLine reads as an empty string and is raised as
    ''' a Warning instead of data.
    ''' </summary>
    Private Sub ThreadDataReception_UART_Work(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim ReadLine As String = ""

        Dim Count As Integer = 0

        Dim PrivatePort As System.IO.Ports.SerialPort = DirectCast(e.Argument, System.IO.Ports.SerialPort)

        'The current thread is allowed to operate only as long as it is not requesting to close itself
        Do While Not Me.ThreadDataReception_RequestClosing

            'Only one transmit/receive function is allowed to operate at any given time (without this SyncLock, the serial port Thread is allowed to monopolize the serial port)
            SyncLock SyncLock_Port
                'If an external blocking operation is not operating
                If Me.Flag_PauseReading = False Then
                    Try
                        'If the port is enabled
                        If PrivatePort.IsOpen Then
                            'Read a line only if there is at least 1 byte waiting
                            If PrivatePort.BytesToRead > 0 Then
                                ReadLine = PrivatePort.ReadLine()

                                'Find if the string isn't null
                                If Not String.IsNullOrEmpty(ReadLine) Then
                                    'Data received => throwing the event
                                    RaiseEvent DataReceived(Me, New DataReceivedEventArgs(ReadLine))
                                Else
                                    RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR :: ThreadDataReception :: Data was empty or null"))
                                End If
                            End If
                        Else
                            System.Threading.Thread.Sleep(1)
                        End If
                    Catch ex As TimeoutException
                        ' Count goes up only for timeouts that leave bytes pending, and it is
                        ' reset only after a discard, so such timeouts add up across successful
                        ' reads. Example: the first one gives Count 1, which is not above 1, so
                        ' only a warning is raised. The second gives Count 2, so the pending text
                        ' is logged, the input buffer is discarded and Count goes back to 0.
                        If PrivatePort.BytesToRead > 0 Then
                            Count = Count + 1
                        End If

                        If Count > CST_READ_MAX_ERROR_BUFFER Then
                            RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR :: Timeout :: [ThreadDataReception] :: " & ex.Message))
                            ' ReadExisting already consumes the pending text while logging it;
                            ' ClearBuffers then drops anything that arrived after it.
                            Console.WriteLine(String.Format("OUT :: [ThreadDataReception-BufferClear] :: Baud=[{0}]; Buffer contents={1};",
                                                            PrivatePort.BaudRate.ToString,
                                                            PrivatePort.ReadExisting))
                            ClearBuffers(True, False)
                            Count = 0
                        Else
                            RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR :: Timeout :: [ThreadDataReception] :: " & ex.Message))
                            Console.WriteLine(String.Format("OUT :: [ThreadDataReception-Error] :: Baud=[{0}];", PrivatePort.BaudRate.ToString))
                        End If

                    Catch ex As Exception
                        RaiseEvent Warning(Me, New DataReceivedEventArgs("ERR: [ThreadDataReception] :: " & ex.Message))
                        Console.WriteLine("DBG :: [ThreadDataReception] :: " & PrivatePort.BaudRate.ToString)
                    End Try
                End If
            End SyncLock

            'Allow other threads to operate before reloading again
            System.Threading.Thread.Sleep(1)
        Loop
        Me.ThreadDataReception_ClosingCompleted = True
    End Sub
    Private Sub ThreadDataReception_Progress() Handles ThreadDataReception.ProgressChanged
        'Raised whenever a thread makes a progress report
    End Sub
    ''' <summary>
    ''' This empty handler still matters to Reconnect: the worker's IsBusy clears only once this
    ''' completion has run.
    ''' </summary>
    Private Sub ThreadDataReception_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ThreadDataReception.RunWorkerCompleted
        'Raised once the thread is completed
    End Sub

    Private Sub ThreadDataReception_Disposed() Handles ThreadDataReception.Disposed
        'Raised once the thread is disposed from memory
    End Sub
#End Region
End Class
