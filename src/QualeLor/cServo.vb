''' <summary>
''' Represents one servo by ID, an optional description and metadata, and a nested cTelemetry set of
''' cDataField values keyed by short identifiers. UpdateTelemetry routes each parsed token to the
''' field whose Identifier matches the token's. Once both Model and Firmware have been written, it
''' raises IdentificationCompleteEvent once, until ResetIdentificationCompletion clears the flag.
''' GetTelemetry and GetTelemetryStrings copy every field into a flat snapshot class. The shared
''' ToCSV overloads turn a snapshot into one comma-separated row in Header_CSV's column order, using
''' one shared StringBuilder under a lock. Shared IsValid helpers check IDs, firmware numbers and
''' model text against the class's constants.
''' </summary>
Public Class cServo

    Public ReadOnly Property ID As Integer
    ''' <summary>
    ''' Each servo gets its own telemetry set. The property is read-only, but the fields inside it
    ''' are public and can be reassigned.
    ''' </summary>
    Public ReadOnly Property Telemetry As New cTelemetry
    ''' <summary>
    ''' Stays Nothing for the ID-only constructor, which makes ToString use the model-and-ID format.
    ''' </summary>
    Public ReadOnly Property Description As String = Nothing
    Public ReadOnly Property Metadata As String

    Public Sub New(ByVal mID As Integer, Optional ByVal mMetadata As String = "")
        _ID = mID
        _Metadata = mMetadata
    End Sub

    ''' <summary>
    ''' Without an ID the servo takes CST_ID_AUTO (255), which IsValidID rejects.
    ''' </summary>
    Public Sub New(ByVal mDescription As String, Optional ByVal mMetadata As String = "")
        _ID = CST_ID_AUTO
        _Description = mDescription
        _Metadata = mMetadata
    End Sub

    Public Sub New(ByVal mDescription As String, ByVal mID As Integer, Optional ByVal mMetadata As String = "")
        _ID = mID
        _Description = mDescription
        _Metadata = mMetadata
    End Sub

    Private _IdentificationComplete As Boolean = False
    ''' <summary>
    ''' Overridable, and UpdateTelemetry reads this property rather than the field, so a subclass
    ''' that returns True stops the event from being raised.
    ''' </summary>
    Public Overridable ReadOnly Property IdentificationComplete As Boolean
        Get
            Return _IdentificationComplete
        End Get
    End Property
    Public Event IdentificationCompleteEvent(ByVal sender As cServo, ByVal e As EventArgs)


    ''' <summary>
    ''' Returns True only when the ID actually changes. No range check against IsValidID is made.
    ''' </summary>
    Public Function UpdateID(ByVal NewID As Integer) As Boolean
        Dim Result As Boolean = False
        If (NewID <> ID) Then
            _ID = NewID
            Result = True
        End If
        Return Result
    End Function

    Public Function UpdateDescription(ByVal NewDesc As String) As Boolean
        Dim Result As Boolean = False
        ' String.Equals is ordinal and case-sensitive. Two Nothing values count as equal, while
        ' changing text to Nothing counts as a change.
        If (Not String.Equals(NewDesc, Description)) Then
            _Description = NewDesc
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns False only when the token's identifier matches no field. The field's own Update
    ''' result is not checked.
    ''' </summary>
    Public Function UpdateTelemetry(ByVal Token As cProtocol.cToken) As Boolean
        Dim Result As Boolean = True
        Select Case Token.Identifier
            Case Telemetry.Model.Identifier
                Telemetry.Model.Update(Token.Value)
            Case Telemetry.Firmware.Identifier
                Telemetry.Firmware.Update(Token.ValueInt)
            Case Telemetry.Position.Identifier
                Telemetry.Position.Update(Token.ValueInt)
            Case Telemetry.Speed.Identifier
                Telemetry.Speed.Update(Token.ValueInt)
            Case Telemetry.SpeedRPM.Identifier
                Telemetry.SpeedRPM.Update(Token.ValueInt)
            Case Telemetry.Voltage.Identifier
                Telemetry.Voltage.Update(Token.ValueInt)
            Case Telemetry.Current.Identifier
                Telemetry.Current.Update(Token.ValueInt)
            Case Telemetry.Temperature.Identifier
                Telemetry.Temperature.Update(Token.ValueInt)
                ' Reading Temperature through Data leaves it marked Stale with ConsumeCount 1
                ' right after its own update. The Fahrenheit value is converted to Int32 by
                ' rounding: 25 gives 77 and 21 gives 69.8, stored as 70.
                Telemetry.TemperatureF.Update(Telemetry.Temperature.Data * 1.8 + 32)
            Case Telemetry.VoltageRaw.Identifier
                Telemetry.VoltageRaw.Update(Token.ValueInt)
            Case Telemetry.CurrentRaw.Identifier
                Telemetry.CurrentRaw.Update(Token.ValueInt)
            Case Telemetry.TemperatureRaw.Identifier
                Telemetry.TemperatureRaw.Update(Token.ValueInt)
            Case Telemetry.Status.Identifier
                Telemetry.Status.Update(Token.ValueInt)
            Case Else
                Result = False
        End Select

        ' Runs after every token, matched or not. Valid is set only by Update, so the
        ' constructor's empty strings do not count as identification.
        If (IdentificationComplete = False) Then
            If (Telemetry.Model.Valid = True AndAlso Telemetry.Firmware.Valid = True) Then
                _IdentificationComplete = True
                RaiseEvent IdentificationCompleteEvent(Me, EventArgs.Empty)
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Clears only the flag. Model and Firmware stay Valid, so the next UpdateTelemetry call for
    ''' any token raises the event again.
    ''' </summary>
    Public Sub ResetIdentificationCompletion()
        _IdentificationComplete = False
    End Sub

    ''' <summary>
    ''' Reads every field through Data, so taking a snapshot marks all fields Stale and adds to each
    ''' ConsumeCount.
    ''' </summary>
    Public Overridable Function GetTelemetry() As sTelemetry
        Return New sTelemetry With {
            .ID = ID,
            .Model = Telemetry.Model.Data(),
            .Firmware = Telemetry.Firmware.Data(),
            .Position = Telemetry.Position.Data(),
            .Speed = Telemetry.Speed.Data(),
            .SpeedRPM = Telemetry.SpeedRPM.Data(),
            .Voltage = Telemetry.Voltage.Data(),
            .Current = Telemetry.Current.Data(),
            .Temperature = Telemetry.Temperature.Data(),
            .VoltageRaw = Telemetry.VoltageRaw.Data(),
            .CurrentRaw = Telemetry.CurrentRaw.Data(),
            .TemperatureRaw = Telemetry.TemperatureRaw.Data(),
            .TemperatureF = Telemetry.TemperatureF.Data(),
            .Status = Telemetry.Status.Data()
        }
    End Function

    ''' <summary>
    ''' Goes through each field's ToString, which shows overriding text in place of the value and
    ''' consumes the field like Data.
    ''' </summary>
    Public Overridable Function GetTelemetryStrings() As sTelemetryStrings
        Return New sTelemetryStrings With {
            .ID = ID.ToString(),
            .Model = Telemetry.Model.ToString(),
            .Firmware = Telemetry.Firmware.ToString(),
            .Position = Telemetry.Position.ToString(),
            .Speed = Telemetry.Speed.ToString(),
            .SpeedRPM = Telemetry.SpeedRPM.ToString(),
            .Voltage = Telemetry.Voltage.ToString(),
            .Current = Telemetry.Current.ToString(),
            .Temperature = Telemetry.Temperature.ToString(),
            .VoltageRaw = Telemetry.VoltageRaw.ToString(),
            .CurrentRaw = Telemetry.CurrentRaw.ToString(),
            .TemperatureRaw = Telemetry.TemperatureRaw.ToString(),
            .TemperatureF = Telemetry.TemperatureF.ToString(),
            .Status = Telemetry.Status.ToString()
        }
    End Function

    ''' <summary>
    ''' With a description, "Arm" and firmware "12" give "Arm [12]". Without one, the model text,
    ''' firmware and ID are used. The fixed fallback is reached only if Model or Firmware has been
    ''' set to Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        If (Description IsNot Nothing) Then
            Return Description & " [" & Telemetry.Firmware.ToString() & "]"
        ElseIf (Telemetry.Model IsNot Nothing AndAlso Telemetry.Firmware IsNot Nothing) Then
            Return Telemetry.Model.Data() & " [" & Telemetry.Firmware.ToString() & "][" & ID.ToString() & "]"
        Else
            Return "MODEL [FIRM][ID]"
        End If
    End Function

    Public Class cTelemetry
        ''' <summary>
        ''' Each identifier is what UpdateTelemetry matches against the token's identifier, so these
        ''' must stay distinct for every token to reach one field.
        ''' </summary>
        Public Model As New cDataField(Of String)("QMS", "")
        Public Firmware As New cDataField(Of String)("QF", "")
        Public Position As New cDataField(Of Int64)("QD", 0)
        Public Speed As New cDataField(Of Int32)("QWD", 0)
        Public SpeedRPM As New cDataField(Of Int32)("QWR", 0)
        Public Voltage As New cDataField(Of Int32)("QV", 0) 'In mV
        Public Current As New cDataField(Of Int32)("QC", 0) 'In mA
        Public Temperature As New cDataField(Of Int32)("QT", 0) 'In C
        ''' <summary>
        ''' UpdateTelemetry has no case for this identifier, so the field is written only from the
        ''' Temperature branch.
        ''' </summary>
        Public TemperatureF As New cDataField(Of Int32)("QT_F", 0) 'In F
        Public VoltageRaw As New cDataField(Of Int32)("QV2", 0) 'In Raw
        Public CurrentRaw As New cDataField(Of Int32)("QC2", 0) 'In Raw
        Public TemperatureRaw As New cDataField(Of Int32)("QT2", 0) 'In Raw
        Public Status As New cDataField(Of Int32)("Q", 0) 'In Raw
    End Class

    Public Class sTelemetry
        Public ID As Int32
        Public Model As String
        Public Firmware As String
        Public Position As Int64
        Public Speed As Int32
        Public SpeedRPM As Int32
        Public Voltage As Int32
        Public Current As Int32
        Public Temperature As Int32
        Public TemperatureF As Int32
        Public VoltageRaw As Int32
        Public CurrentRaw As Int32
        Public TemperatureRaw As Int32
        Public Status As Int32
    End Class

    Public Class sTelemetryStrings
        Public ID As String
        Public Model As String
        Public Firmware As String
        Public Position As String
        Public Speed As String
        Public SpeedRPM As String
        Public Voltage As String
        Public Current As String
        Public Temperature As String
        Public TemperatureF As String
        Public VoltageRaw As String
        Public CurrentRaw As String
        Public TemperatureRaw As String
        Public Status As String
    End Class

    ''' <summary>
    ''' Shared by both ToCSV overloads. The lock keeps concurrent callers from interleaving appends,
    ''' and the row text is built before the lock is released.
    ''' </summary>
    Private Shared SB As New System.Text.StringBuilder
    ''' <summary>
    ''' Columns follow the append order in both ToCSV overloads. The header separates names with ",
    ''' ", while rows use "," with no space.
    ''' </summary>
    Public Shared ReadOnly Property Header_CSV As String = "Servo_ID, Servo_Model, Servo_Firmware, Servo_Position, Servo_Speed, Servo_SpeedRPM, Servo_Voltage, Servo_Current, Servo_Temperature, Servo_TemperatureF, Servo_Voltage_Raw, Servo_Current_Raw, Servo_Temperature_Raw, Servo_Status"
    Public Shared Function ToCSV(ByVal Data As sTelemetry)
        SyncLock SB
            SB.Clear()
            With Data
                SB.Append(.ID.ToString())
                SB.Append(",")
                ' A Nothing Model or Firmware appends nothing, leaving that column empty.
                SB.Append(.Model)
                SB.Append(",")
                SB.Append(.Firmware)
                SB.Append(",")
                SB.Append(.Position.ToString())
                SB.Append(",")
                SB.Append(.Speed.ToString())
                SB.Append(",")
                SB.Append(.SpeedRPM.ToString())
                SB.Append(",")
                SB.Append(.Voltage.ToString())
                SB.Append(",")
                SB.Append(.Current.ToString())
                SB.Append(",")
                SB.Append(.Temperature.ToString())
                SB.Append(",")
                SB.Append(.TemperatureF.ToString())
                SB.Append(",")
                SB.Append(.VoltageRaw.ToString())
                SB.Append(",")
                SB.Append(.CurrentRaw.ToString())
                SB.Append(",")
                SB.Append(.TemperatureRaw.ToString())
                SB.Append(",")
                SB.Append(.Status.ToString())
            End With
            Return SB.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' Appends the strings unchanged, so any overriding text such as "NA" appears in the row, and
    ''' Nothing fields leave empty columns.
    ''' </summary>
    Public Shared Function ToCSV(ByVal Data As sTelemetryStrings)
        SyncLock SB
            SB.Clear()
            With Data
                SB.Append(.ID)
                SB.Append(",")
                SB.Append(.Model)
                SB.Append(",")
                SB.Append(.Firmware)
                SB.Append(",")
                SB.Append(.Position)
                SB.Append(",")
                SB.Append(.Speed)
                SB.Append(",")
                SB.Append(.SpeedRPM)
                SB.Append(",")
                SB.Append(.Voltage)
                SB.Append(",")
                SB.Append(.Current)
                SB.Append(",")
                SB.Append(.Temperature)
                SB.Append(",")
                SB.Append(.TemperatureF)
                SB.Append(",")
                SB.Append(.VoltageRaw)
                SB.Append(",")
                SB.Append(.CurrentRaw)
                SB.Append(",")
                SB.Append(.TemperatureRaw)
                SB.Append(",")
                SB.Append(.Status)
            End With
            Return SB.ToString
        End SyncLock
    End Function

    Public Enum eControlStatus
        Unknown
        Limp
        FreeMoving
        Accelerating
        Travelling
        Decelerating
        Holding

        OutsideLimits
        Stuck
        Blocked
        Safe_Mode

        ''' <summary>
        ''' Comes after every status, so its value is 11, the number of members before it.
        ''' </summary>
        Last
    End Enum

    ''' <summary>
    ''' Unknown is set to 0 explicitly, and the models follow as 1, 2 and 3.
    ''' </summary>
    Public Enum eServoModel
        ST1 = 1
        HS1
        HT1
        Unknown = 0
    End Enum

    Public Const CST_ID_VALID_DEFAULT As Integer = 0
    Public Const CST_ID_VALID_MIN As Integer = 0
    ''' <summary>
    ''' Valid IDs run from 0 to 250. Broadcast 254, auto 255 and none -1 all fall outside that
    ''' range, so IsValidID rejects them.
    ''' </summary>
    Public Const CST_ID_VALID_MAX As Integer = 250
    Public Const CST_ID_BROADCAST As Integer = 254
    Public Const CST_ID_AUTO As Integer = 255
    Public Const CST_ID_NONE As Integer = -1

    Public Const CST_MODEL_STANDARD As String = "DALDAREL-ST1"
    Public Const CST_MODEL_HIGH_SPEED As String = "DALDAREL-HS1"
    Public Const CST_MODEL_HIGH_TORQUE As String = "DALDAREL-HT1"

    Public Const CST_STALL_TORQUE_STANDARD As Double = 14 '14 kg/cm (340 oz/in)
    Public Const CST_STALL_TORQUE_HIGH_SPEED As Double = 7.8 '7.8 kg/cm (190 oz/in)
    Public Const CST_STALL_TORQUE_HIGH_TORQUE As Double = 29 '29 kg/cm (400 oz/in)

    Public Const CST_ID_FIRMWARE_VERSION_MIN As Integer = 0
    ''' <summary>
    ''' The maximum is Int32.MaxValue, so only negative versions fail the range check.
    ''' </summary>
    Public Const CST_ID_FIRMWARE_VERSION_MAX As Integer = Int32.MaxValue

    Public Const CST_MODEL_NUMBER_STANDARD As UInt64 = (&HFFF000UL)
    Public Const CST_MODEL_NUMBER_HIGH_SPEED As UInt64 = (&HFFF000000UL)
    Public Const CST_MODEL_NUMBER_HIGH_TORQUE As UInt64 = (&HFFFFFF000UL)

    ''' <summary>
    ''' For example, 250 passes and 254 fails.
    ''' </summary>
    Public Shared Function IsValidID(ByVal ID As Integer) As Boolean
        Return (ID >= CST_ID_VALID_MIN AndAlso ID <= CST_ID_VALID_MAX)
    End Function

    Public Shared Function IsValidFirmwareVersion(ByVal FirmwareVersion As String) As Boolean
        Dim Ver As Integer
        ' Text that is not a whole number fails: "42" passes, while "4.2" and "-3" fail.
        If Integer.TryParse(FirmwareVersion, Ver) = True Then
            Return (Ver >= CST_ID_FIRMWARE_VERSION_MIN AndAlso Ver <= CST_ID_FIRMWARE_VERSION_MAX)
        Else
            Return False
        End If
    End Function

    Public Shared Function IsValidFirmwareVersion(ByVal FirmwareVersion As Integer) As Boolean
        Return (FirmwareVersion >= CST_ID_FIRMWARE_VERSION_MIN AndAlso FirmwareVersion <= CST_ID_FIRMWARE_VERSION_MAX)
    End Function

    Public Shared Function IsValidModelString(ByVal Model As String) As Boolean
        ' Only an exact, case-sensitive match with one of the three model constants passes.
        Select Case Model
            Case CST_MODEL_STANDARD
                Return True
            Case CST_MODEL_HIGH_SPEED
                Return True
            Case CST_MODEL_HIGH_TORQUE
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
