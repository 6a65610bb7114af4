Imports QualeLor
Imports Xunit

Public Class ProtocolTests

    ''' <summary>
    ''' Parses one reply and fails the test unless it yields exactly one token.
    ''' </summary>
    Private Shared Function OnlyToken(Reply As String) As cProtocol.cToken
        Dim Tokens = cProtocol.GetTokens(Reply)
        Assert.Equal(1, Tokens.Count)
        Return Tokens.First.Value
    End Function

    <Fact>
    Public Sub RepliesBecomeTokens()
        ' *5QD1234 gives ID 5, identifier QD and value 1234; *12QD-45 below shows a two-digit ID
        ' and a negative value.
        Dim Position = OnlyToken("*5QD1234")
        Assert.Equal(5, Position.ID)
        Assert.Equal("QD", Position.Identifier)
        Assert.Equal(1234, Position.ValueInt)

        Assert.Equal(-45, OnlyToken("*12QD-45").ValueInt)

        ' For *5QV12,3 the identifier becomes QV2 and ValueInt is 12.
        Dim Raw = OnlyToken("*5QV12,3")
        Assert.Equal("QV2", Raw.Identifier)
        Assert.Equal(12, Raw.ValueInt)

        ' A value that is not a number stays as text in Value, and ValueInt holds
        ' Integer.MinValue.
        Dim Model = OnlyToken("*1QMSSIM-A1")
        Assert.Equal("QMS", Model.Identifier)
        Assert.Equal("SIM-A1", Model.Value)
        Assert.Equal(Integer.MinValue, Model.ValueInt)
    End Sub

    <Fact>
    Public Sub GarbageGivesNoToken()
        ' A reply without a leading * or without an ID gives an empty result rather than a token.
        Assert.Empty(cProtocol.GetTokens("hello"))
        Assert.Empty(cProtocol.GetTokens("*QD12"))
    End Sub

End Class

Public Class ServoTests

    <Fact>
    Public Sub TokensAreRoutedAndIdentificationCompletesOnce()
        Dim Servo As New cServo(3)
        Dim Completed As Integer = 0
        AddHandler Servo.IdentificationCompleteEvent, Sub(s, e) Completed += 1

        ' The model alone does not complete identification; the first QF token does and raises the
        ' event once, and a later QF updates the field without raising it again.
        Assert.True(Servo.UpdateTelemetry(New cProtocol.cToken(3, "QMS", "SIM-A1")))
        Assert.Equal(0, Completed)
        Assert.True(Servo.UpdateTelemetry(New cProtocol.cToken(3, "QF", "368")))
        Assert.Equal(1, Completed)
        Assert.True(Servo.IdentificationComplete)
        Assert.True(Servo.UpdateTelemetry(New cProtocol.cToken(3, "QF", "369")))
        Assert.Equal(1, Completed)
        ' An unknown identifier is not accepted, so UpdateTelemetry returns False.
        Assert.False(Servo.UpdateTelemetry(New cProtocol.cToken(3, "QXYZ", "1")))

        Assert.True(Servo.UpdateTelemetry(New cProtocol.cToken(3, "QD", "-900")))
        Assert.Equal(-900L, Servo.Telemetry.Position.Peek())
        Assert.Equal("369", Servo.Telemetry.Firmware.Peek())
    End Sub

    <Fact>
    Public Sub FieldsCountConsumptionAndDeriveFahrenheit()
        Dim Servo As New cServo(3)
        Dim Voltage = Servo.Telemetry.Voltage
        Assert.True(Voltage.Stale)
        Assert.False(Voltage.Valid)
        Dim Updates As New List(Of DataUpdateEventArgs)
        AddHandler Voltage.DataUpdate, Sub(s, e) Updates.Add(e)

        ' The update raises DataUpdate once and leaves the field fresh with ConsumeCount 0. Peek
        ' reads without consuming, while each Data() call consumes, so two calls leave it stale
        ' with a count of 2.
        Servo.UpdateTelemetry(New cProtocol.cToken(3, "QV", "12000"))
        Assert.Equal("12000", Updates.Single().Data)
        Assert.False(Voltage.Stale)
        Assert.Equal(0, Voltage.ConsumeCount)
        Assert.True(Voltage.Valid)
        Assert.Equal(12000, Voltage.Peek())
        Assert.False(Voltage.Stale)
        Assert.Equal(12000, Voltage.Data())
        Assert.Equal(12000, Voltage.Data())
        Assert.True(Voltage.Stale)
        Assert.Equal(2, Voltage.ConsumeCount)

        ' 21 gives 21 × 9 / 5 + 32 = 69.8, which reads as 70; deriving it consumes Temperature
        ' once.
        Servo.UpdateTelemetry(New cProtocol.cToken(3, "QT", "21"))
        Assert.Equal(70, Servo.Telemetry.TemperatureF.Peek())
        Assert.Equal(1, Servo.Telemetry.Temperature.ConsumeCount)

        ' A reset string field holds Nothing, which still compares.
        Servo.Telemetry.Model.Reset()
        ' Nothing compared with a string is unequal, while Nothing compared with Nothing is equal.
        Assert.False(cDataField(Of String).IsEqual(Servo.Telemetry.Model.Peek(), "SIM-A1"))
        Assert.True(cDataField(Of String).IsEqual(Servo.Telemetry.Model.Peek(), Servo.Telemetry.Model.Peek()))
    End Sub

End Class
