Namespace My.Resources

    ''' <summary>
    ''' The images embedded from Resources\*.png under their file names; each read gives a new Bitmap.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' The manifest name is the property name plus ".png", so Button_Pressed looks up
        ''' "Button_Pressed.png"; the lookup is case-sensitive, and a name with no matching resource
        ''' gives Nothing, on which the Bitmap constructor throws.
        ''' </summary>
        Private Function GetImage(ByVal Name As String) As Bitmap
            ' The stream is not closed here because a Bitmap built from a stream reads from it for
            ' as long as the Bitmap lives; disposing the returned Bitmap is left to the caller.
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(Name & ".png"))
        End Function

        ''' <summary>
        ''' Each skin has three state images, AtRest, Disabled and Pressed, and a caller must ask
        ''' for the exact suffix, as there is no Highlighted image in this set.
        ''' </summary>
        Friend ReadOnly Property Button_AtRest As Bitmap
            Get
                Return GetImage("Button_AtRest")
            End Get
        End Property

        Friend ReadOnly Property Button_Disabled As Bitmap
            Get
                Return GetImage("Button_Disabled")
            End Get
        End Property

        Friend ReadOnly Property Button_Pressed As Bitmap
            Get
                Return GetImage("Button_Pressed")
            End Get
        End Property

        ''' <summary>
        ''' CheckboxChecked_* and Checkbox_* are two separate sets of three files, one per checked
        ''' state, each read under its own full name.
        ''' </summary>
        Friend ReadOnly Property CheckboxChecked_AtRest As Bitmap
            Get
                Return GetImage("CheckboxChecked_AtRest")
            End Get
        End Property

        Friend ReadOnly Property CheckboxChecked_Disabled As Bitmap
            Get
                Return GetImage("CheckboxChecked_Disabled")
            End Get
        End Property

        Friend ReadOnly Property CheckboxChecked_Pressed As Bitmap
            Get
                Return GetImage("CheckboxChecked_Pressed")
            End Get
        End Property

        Friend ReadOnly Property Checkbox_AtRest As Bitmap
            Get
                Return GetImage("Checkbox_AtRest")
            End Get
        End Property

        Friend ReadOnly Property Checkbox_Disabled As Bitmap
            Get
                Return GetImage("Checkbox_Disabled")
            End Get
        End Property

        Friend ReadOnly Property Checkbox_Pressed As Bitmap
            Get
                Return GetImage("Checkbox_Pressed")
            End Get
        End Property

        ''' <summary>
        ''' ComboBoxWhite_* is a second combo-box set beside ComboBox_*, looked up under its own
        ''' file names.
        ''' </summary>
        Friend ReadOnly Property ComboBoxWhite_AtRest As Bitmap
            Get
                Return GetImage("ComboBoxWhite_AtRest")
            End Get
        End Property

        Friend ReadOnly Property ComboBoxWhite_Disabled As Bitmap
            Get
                Return GetImage("ComboBoxWhite_Disabled")
            End Get
        End Property

        Friend ReadOnly Property ComboBoxWhite_Pressed As Bitmap
            Get
                Return GetImage("ComboBoxWhite_Pressed")
            End Get
        End Property

        Friend ReadOnly Property ComboBox_AtRest As Bitmap
            Get
                Return GetImage("ComboBox_AtRest")
            End Get
        End Property

        Friend ReadOnly Property ComboBox_Disabled As Bitmap
            Get
                Return GetImage("ComboBox_Disabled")
            End Get
        End Property

        Friend ReadOnly Property ComboBox_Pressed As Bitmap
            Get
                Return GetImage("ComboBox_Pressed")
            End Get
        End Property

        Friend ReadOnly Property NumUpDown_AtRest As Bitmap
            Get
                Return GetImage("NumUpDown_AtRest")
            End Get
        End Property

        Friend ReadOnly Property NumUpDown_Disabled As Bitmap
            Get
                Return GetImage("NumUpDown_Disabled")
            End Get
        End Property

        ''' <summary>
        ''' As with every property here, a misspelt name fails only at run time, when the getter is
        ''' first called.
        ''' </summary>
        Friend ReadOnly Property NumUpDown_Pressed As Bitmap
            Get
                Return GetImage("NumUpDown_Pressed")
            End Get
        End Property

    End Module

End Namespace
