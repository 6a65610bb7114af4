Namespace My.Resources

    ''' <summary>
    ''' The images embedded from Resources\*.png under their file names; each read gives a new Bitmap.
    ''' </summary>
    Friend Module Resources

        Private Function GetImage(ByVal Name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(Name & ".png"))
        End Function

        Friend ReadOnly Property CaretControl_ProtractorDegrees As Bitmap
            Get
                Return GetImage("CaretControl_ProtractorDegrees")
            End Get
        End Property

        Friend ReadOnly Property CaretControl_ProtractorRPM As Bitmap
            Get
                Return GetImage("CaretControl_ProtractorRPM")
            End Get
        End Property

    End Module

End Namespace
