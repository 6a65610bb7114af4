''' <summary>
''' Builds a servo described as "RC Test" with ID 999, outside the range IsValidID accepts. Every
''' telemetry field is given the overriding text "NA", so ToString and GetTelemetryStrings show NA
''' while GetTelemetry still returns the stored values.
''' </summary>
Public Class cServoRCTest
    Inherits cServo

    Public Sub New()
        MyBase.New("RC Test", 999, "")
        With Telemetry
            .Current.SetOverridingValue("NA") 'In mA
            .CurrentRaw.SetOverridingValue("NA") 'In Raw
            .Firmware.SetOverridingValue("NA")
            .Model.SetOverridingValue("NA")
            .Position.SetOverridingValue("NA")
            .Speed.SetOverridingValue("NA")
            .SpeedRPM.SetOverridingValue("NA")
            .Status.SetOverridingValue("NA") 'In Raw
            .Temperature.SetOverridingValue("NA") 'In C
            .TemperatureF.SetOverridingValue("NA") 'In F
            .TemperatureRaw.SetOverridingValue("NA") 'In Raw
            .Voltage.SetOverridingValue("NA") 'In mV
            .VoltageRaw.SetOverridingValue("NA") 'In Raw
        End With
    End Sub

    ''' <summary>
    ''' Always True, so UpdateTelemetry never raises IdentificationCompleteEvent and
    ''' ResetIdentificationCompletion has no effect here.
    ''' </summary>
    Private _IdentificationComplete As Boolean = True
    Public Overrides ReadOnly Property IdentificationComplete As Boolean
        Get
            Return _IdentificationComplete
        End Get
    End Property

End Class
