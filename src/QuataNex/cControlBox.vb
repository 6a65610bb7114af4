' Builds a panel holding one main control (a button, combo box, numeric up-down or checkbox), with
' an optional text label. The panel sizes itself in multiples of the base extended-panel width.
' Each constructor overload first fixes the read-only Type and ControlSize and sets the panel
' size. It creates the label when one is asked for, then calls one Init method that builds the
' main control, adds an optional separator and attaches forwarding handlers. The private handlers
' re-raise the inner control's events as this class's eMainControl_ events and pass the inner
' sender through unchanged. Update and CurrentValue methods check Type before casting MainControl
' to its concrete class. For boxes of another kind they return fallbacks such as False, -1,
' Nothing, "N/A" or Integer.MinValue.
Imports System.Runtime.InteropServices.ComTypes
Imports QuataNex.cExtendedPanel

Public Class cControlBox
    Inherits BufferedPanel

    'Events
    Public Event eMainControl_Click(ByVal sender As Object, ByVal e As cExtendedPanel.ExPanelMouseEventArgs)
    ''' <summary>
    ''' Raised only by combo boxes, because InitCombo is the only place the matching inner event is
    ''' wired to MainControl_SelectionChange.
    ''' </summary>
    Public Event eMainControl_SelectionChange(ByVal sender As Object, ByVal e As cExtendedComboBox.SelectionChangeEventArgs)
    ''' <summary>
    ''' Also combo-only. It forwards the inner combo's notice that its list is about to open, with
    ''' the same OpenEventArgs object.
    ''' </summary>
    Public Event eMainControl_ListBeforeOpen(ByVal sender As Object, ByVal e As cExtendedComboBox.OpenEventArgs)
    ''' <summary>
    ''' The value, up-click, down-click and enter events are wired only in InitNumUpDown, so boxes
    ''' of other types never raise them.
    ''' </summary>
    Public Event eMainControl_ValueChange(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownValueChangeEventArgs)
    Public Event eMainControl_ClickUp(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownClickUpDownEventArgs)
    Public Event eMainControl_ClickDown(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownClickUpDownEventArgs)
    ''' <summary>
    ''' Wired only in InitCheckbox. It can fire during construction when the default value is true,
    ''' because InitCheckbox then pushes 1 into the checkbox.
    ''' </summary>
    Public Event eMainControl_CheckChange(ByVal sender As Object, ByVal e As cExtendedCheckbox.ExCheckboxValueChangeEventArgs)
    ''' <summary>
    ''' The only event here without event args. It forwards just the sender of the inner up-down's
    ''' enter event.
    ''' </summary>
    Public Event eMainControl_Enter(ByVal sender As Object)

    'Variables
    Public Enum eControlBoxSize
        Standard = 0
        x2 = 1
        x3 = 2
        x4 = 3
    End Enum
    ''' <summary>
    ''' The initializer is only a starting value: every constructor overwrites it, and falls back to
    ''' Standard when given an undefined enum value.
    ''' </summary>
    Public ReadOnly ControlSize As eControlBoxSize = eControlBoxSize.Standard
    Public Enum eControlBoxType
        Button = 0
        ComboBox = 1
        ComboBoxWhite = 2
        NumUpDown = 3
        Checkbox = 4
        ButtonLabel = 5
        ComboBoxLabel = 6
        ComboBoxWhiteLabel = 7
        NumUpDownLabel = 8
        CheckboxLabel = 9
    End Enum
    Public ReadOnly Type As eControlBoxType
    Public Enum eTextSize
        ''' <summary>
        ''' Passed through to the button only. The combo, up-down and checkbox Init methods take no
        ''' text size.
        ''' </summary>
        Normal = 12
        Small = 10
        Smaller = 8
    End Enum 'Not used for ComboBox
    Public Enum eOptionalLabelSize
        ''' <summary>
        ''' These values are added straight to the box width in the labelled constructors. For
        ''' example, Medium adds 80 pixels to the width of a Standard box.
        ''' </summary>
        Maximum = 100
        Medium = 80
        Small = 64
        Smaller = 48
        VerySmall = 32
    End Enum 'Used for OptionalLabel
    ''' <summary>
    ''' Declared as the base panel type so all four kinds share UpdateText, UpdateEnable,
    ''' UpdateStatus, DisplayText and IsEnabled. Type-specific calls go through DirectCast after an
    ''' Is* check, because a cast to the wrong class would throw InvalidCastException.
    ''' </summary>
    Private WithEvents MainControl As cExtendedPanel 'Can be a Button, a ComboBox, a NumUpDown or a Checkbox
    ''' <summary>
    ''' Stays Nothing for boxes built without a label. UpdateOptionalLabel checks HasLabel before
    ''' touching it.
    ''' </summary>
    Private WithEvents OptionalLabel As Label 'Optional Label (Can be used with Button and ComboBox) 

    'Default Size Properties for cControlBox and elements inside it
    Public Shared ReadOnly Property DefaultSize_Button As Size = cExtendedPanel.DefaultSizeExtendedPanel
    ''' <summary>
    ''' The Xn sizes add (n-1) extra base widths and keep the base height. With a base width W, the
    ''' four sizes are W, 2W, 3W and 4W wide; W = 100 gives 100, 200, 300 and 400.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_Button_X2 As Size = DefaultSize_Button + New Size(DefaultSize_Button.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_Button_X3 As Size = DefaultSize_Button + New Size(DefaultSize_Button.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_Button_X4 As Size = DefaultSize_Button + New Size(DefaultSize_Button.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_ComboBox As Size = cExtendedPanel.DefaultSizeExtendedPanel
    Public Shared ReadOnly Property DefaultSize_ComboBox_X2 As Size = DefaultSize_ComboBox + New Size(DefaultSize_ComboBox.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_ComboBox_X3 As Size = DefaultSize_ComboBox + New Size(DefaultSize_ComboBox.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_ComboBox_X4 As Size = DefaultSize_ComboBox + New Size(DefaultSize_ComboBox.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_NumUpDown As Size = cExtendedPanel.DefaultSizeExtendedPanel
    Public Shared ReadOnly Property DefaultSize_NumUpDown_X2 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_NumUpDown_X3 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_NumUpDown_X4 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_Checkbox As Size = cExtendedPanel.DefaultSizeExtendedPanel
    ''' <summary>
    ''' Built from the up-down sizes. Both base sizes come from DefaultSizeExtendedPanel, so the
    ''' results equal the checkbox-based formula.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_Checkbox_X2 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_Checkbox_X3 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_Checkbox_X4 As Size = DefaultSize_NumUpDown + New Size(DefaultSize_NumUpDown.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_OptionalLabel As Size = cExtendedPanel.DefaultSizeExtendedPanel

    ''' <summary>
    ''' A box without a label is the base width plus 16 pixels. For example, W = 100 gives 116.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_ControlBox As Size = cExtendedPanel.DefaultSizeExtendedPanel + New Size(16, 0) 'Without Label
    ''' <summary>
    ''' Adds a second base width plus 8 pixels for the label column, so W + 16 + W + 8 = 2W + 24.
    ''' For example, W = 100 gives 224.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_ControlBox_WithLabel As Size = DefaultSize_ControlBox + New Size(DefaultSizeExtendedPanel.Width + 8, 0)

    Public Shared ReadOnly Property DefaultSize_ControlBox_Button As Size = DefaultSize_ControlBox
    ''' <summary>
    ''' Box width is the unlabelled box width plus the extra base widths of the main control. With W
    ''' = 100, Standard to X4 give 116, 216, 316 and 416.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_ControlBox_Button_X2 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Button.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_Button_X3 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Button.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_Button_X4 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Button.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_ControlBox_ComboBox As Size = DefaultSize_ControlBox
    Public Shared ReadOnly Property DefaultSize_ControlBox_ComboBox_X2 As Size = DefaultSize_ControlBox + New Size(DefaultSize_ComboBox.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_ComboBox_X3 As Size = DefaultSize_ControlBox + New Size(DefaultSize_ComboBox.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_ComboBox_X4 As Size = DefaultSize_ControlBox + New Size(DefaultSize_ComboBox.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_ControlBox_NumUpDown As Size = DefaultSize_ControlBox
    Public Shared ReadOnly Property DefaultSize_ControlBox_NumUpDown_X2 As Size = DefaultSize_ControlBox + New Size(DefaultSize_NumUpDown.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_NumUpDown_X3 As Size = DefaultSize_ControlBox + New Size(DefaultSize_NumUpDown.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_NumUpDown_X4 As Size = DefaultSize_ControlBox + New Size(DefaultSize_NumUpDown.Width * 3, 0)

    Public Shared ReadOnly Property DefaultSize_ControlBox_Checkbox As Size = DefaultSize_ControlBox
    Public Shared ReadOnly Property DefaultSize_ControlBox_Checkbox_X2 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Checkbox.Width * 1, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_Checkbox_X3 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Checkbox.Width * 2, 0)
    Public Shared ReadOnly Property DefaultSize_ControlBox_Checkbox_X4 As Size = DefaultSize_ControlBox + New Size(DefaultSize_Checkbox.Width * 3, 0)

    ''' <summary>
    ''' The labelled constructors read only the Height of these sizes. They compute the width
    ''' themselves from the matching unlabelled size plus 8 plus the chosen label size.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSize_ControlBox_Button_OptionalLabel As Size = DefaultSize_ControlBox_WithLabel
    Public Shared ReadOnly Property DefaultSize_ControlBox_ComboBox_OptionalLabel As Size = DefaultSize_ControlBox_WithLabel
    Public Shared ReadOnly Property DefaultSize_ControlBox_NumUpDown_OptionalLabel As Size = DefaultSize_ControlBox_WithLabel
    Public Shared ReadOnly Property DefaultSize_ControlBox_Checkbox_OptionalLabel As Size = DefaultSize_ControlBox_WithLabel

    'Regions - For the Extend Panel
    Public Shared ReadOnly Property DefaultRegionTopHalf As Region = New Region(New Rectangle(0, 0, 100, 16))
    Public Shared ReadOnly Property DefaultRegionBottomHalf As Region = New Region(New Rectangle(0, 16, 100, 16))

    ''' <summary>
    ''' When true, disabling a combo box leaves its text in place; when false, UpdateEnable blanks
    ''' it.
    ''' </summary>
    Public Property ComboKeepText As Boolean = False
    ''' <summary>
    ''' Backed by _OptionalLabelText, which InitOptionalLabel and UpdateOptionalLabel write. It
    ''' stays Nothing on unlabelled boxes, and ToString prints it only when HasLabel is true.
    ''' </summary>
    Public ReadOnly Property OptionalLabelText As String
    ''' <summary>
    ''' Each instance overload just forwards the box's Type to the matching enum overload below.
    ''' </summary>
    Private Shared Function IsButton(ByVal ControlBox As cControlBox) As Boolean
        Return IsButton(ControlBox.Type)
    End Function
    Private Shared Function IsCombo(ByVal ControlBox As cControlBox) As Boolean
        Return IsCombo(ControlBox.Type)
    End Function
    Private Shared Function IsNumUpDown(ByVal ControlBox As cControlBox) As Boolean
        Return IsNumUpDown(ControlBox.Type)
    End Function
    Private Shared Function IsCheckbox(ByVal ControlBox As cControlBox) As Boolean
        Return IsCheckbox(ControlBox.Type)
    End Function
    Private Shared Function HasLabel(ByVal ControlBox As cControlBox) As Boolean
        Return HasLabel(ControlBox.Type)
    End Function
    Private Shared Function IsButton(ByVal Type As eControlBoxType) As Boolean
        Return Type = eControlBoxType.Button OrElse Type = eControlBoxType.ButtonLabel
    End Function
    Private Shared Function IsCombo(ByVal Type As eControlBoxType) As Boolean
        ' Covers both colour variants, with and without a label: four of the ten types count as
        ' combo boxes.
        Return Type = eControlBoxType.ComboBox OrElse Type = eControlBoxType.ComboBoxLabel OrElse Type = eControlBoxType.ComboBoxWhite OrElse Type = eControlBoxType.ComboBoxWhiteLabel
    End Function
    Private Shared Function IsNumUpDown(ByVal Type As eControlBoxType) As Boolean
        Return Type = eControlBoxType.NumUpDown OrElse Type = eControlBoxType.NumUpDownLabel
    End Function
    Private Shared Function IsCheckbox(ByVal Type As eControlBoxType) As Boolean
        Return Type = eControlBoxType.Checkbox OrElse Type = eControlBoxType.CheckboxLabel
    End Function
    Private Shared Function HasLabel(ByVal Type As eControlBoxType) As Boolean
        ' True for exactly the five *Label types, which are the ones whose constructors call
        ' InitOptionalLabel.
        Return Type = eControlBoxType.ButtonLabel OrElse Type = eControlBoxType.ComboBoxLabel OrElse Type = eControlBoxType.ComboBoxWhiteLabel OrElse Type = eControlBoxType.NumUpDownLabel OrElse Type = eControlBoxType.CheckboxLabel
    End Function
    'Initialize 1
    Public Sub New(ByVal ButtonText As String, Optional ByVal AddSeparator As Boolean = True, Optional ByVal SizeReduction As Size = Nothing, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional ByVal TextSize As eTextSize = eTextSize.Normal, Optional ByVal TextAlign As ContentAlignment = ContentAlignment.MiddleLeft, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.Button

        'Control Box Size
        Select Case ControlSize
            ' Button box without a label. The size is picked from the ControlSize table, and any
            ' undefined value falls back to Standard. The caller's SizeReduction is then
            ' subtracted; its default, Nothing, is an empty Size, so by default nothing is
            ' removed. InitButton runs last, once Type is set.
            Case eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_Button
            Case eControlBoxSize.x2
                Me.Size = DefaultSize_ControlBox_Button_X2
            Case eControlBoxSize.x3
                Me.Size = DefaultSize_ControlBox_Button_X3
            Case eControlBoxSize.x4
                Me.Size = DefaultSize_ControlBox_Button_X4
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_Button
        End Select

        'Reduction???
        Me.Size -= SizeReduction

        'Create Button
        InitButton(ButtonText, Me, AddSeparator, Docking, TextSize, TextAlign, ControlSize)
    End Sub
    'Initialize 2
    Public Sub New(ByVal ButtonText As String, ByVal LabelText As String, Optional ByVal LabelSize As eOptionalLabelSize = eOptionalLabelSize.Maximum, Optional ByVal LabelTextAlign As ContentAlignment = ContentAlignment.MiddleRight, Optional ByVal LabelTextSizeSmall As Boolean = False, Optional ByVal AddSeparator As Boolean = True, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.ButtonLabel

        'Control Box Size
        Select Case ControlSize
            ' The width is the unlabelled button width plus 8 plus the label size. For example, a
            ' Standard box with a Maximum label is (W + 16) + 8 + 100 = W + 124. The height is the
            ' labelled default height. There is no SizeReduction on this path, and the button
            ' keeps the default text size and alignment.
            Case eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_Button.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Button_OptionalLabel.Height
            Case eControlBoxSize.x2
                Me.Width = DefaultSize_ControlBox_Button_X2.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Button_OptionalLabel.Height
            Case eControlBoxSize.x3
                Me.Width = DefaultSize_ControlBox_Button_X3.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Button_OptionalLabel.Height
            Case eControlBoxSize.x4
                Me.Width = DefaultSize_ControlBox_Button_X4.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Button_OptionalLabel.Height
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_Button.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Button_OptionalLabel.Height
        End Select

        'Create Optional Label
        InitOptionalLabel(LabelText, LabelTextAlign, LabelTextSizeSmall, Me)

        'Create Button
        InitButton(ButtonText, Me, AddSeparator, Docking, mSize:=ControlSize)
    End Sub
    'Initialize 1
    Public Sub New(ByVal mListItems As LinkedList(Of cExtendedComboBox.sDataRow), Optional ByVal WhiteTextBox As Boolean = False, Optional ByVal DefaultIndex As Integer = 0, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard, Optional ByVal AddSeparator As Boolean = True, Optional ByVal SizeReduction As Size = Nothing, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional nvComboKeepText As Boolean = False)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        If WhiteTextBox Then
            ' WhiteTextBox picks both the Type value here and the image set InitCombo loads.
            Type = eControlBoxType.ComboBoxWhite
        Else
            Type = eControlBoxType.ComboBox
        End If

        'Control Box Size
        Select Case ControlSize
            ' Same size table and fallback as the button box, using the combo sizes; SizeReduction
            ' is applied afterwards.
            Case eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_ComboBox
            Case eControlBoxSize.x2
                Me.Size = DefaultSize_ControlBox_ComboBox_X2
            Case eControlBoxSize.x3
                Me.Size = DefaultSize_ControlBox_ComboBox_X3
            Case eControlBoxSize.x4
                Me.Size = DefaultSize_ControlBox_ComboBox_X4
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_ComboBox
        End Select

        'Reduction???
        Me.Size -= SizeReduction

        ' Stored before InitCombo runs, so the flag is already in place once the combo exists.
        ComboKeepText = nvComboKeepText

        'Create ComboBox
        InitCombo(mListItems, WhiteTextBox, DefaultIndex, Me, AddSeparator, Docking, ControlSize)
    End Sub
    'Initialize 2
    Public Sub New(ByVal mListItems As LinkedList(Of cExtendedComboBox.sDataRow), ByVal LabelText As String, Optional ByVal LabelSize As eOptionalLabelSize = eOptionalLabelSize.Maximum, Optional ByVal LabelTextAlign As ContentAlignment = ContentAlignment.MiddleRight, Optional ByVal LabelTextSizeSmall As Boolean = False, Optional ByVal WhiteTextBox As Boolean = False, Optional ByVal DefaultIndex As Integer = 0, Optional ByVal AddSeparator As Boolean = True, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard, Optional nvComboKeepText As Boolean = False)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        If WhiteTextBox Then
            ' Labelled combo box. The width follows the same formula as the labelled button box,
            ' with the combo sizes.
            Type = eControlBoxType.ComboBoxWhiteLabel
        Else
            Type = eControlBoxType.ComboBoxLabel
        End If

        'Control Box Size
        Select Case ControlSize
            ' For example, a Standard box with a Small label is (W + 16) + 8 + 64 = W + 88 wide.
            Case eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_ComboBox.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_ComboBox_OptionalLabel.Height
            Case eControlBoxSize.x2
                Me.Width = DefaultSize_ControlBox_ComboBox_X2.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_ComboBox_OptionalLabel.Height
            Case eControlBoxSize.x3
                Me.Width = DefaultSize_ControlBox_ComboBox_X3.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_ComboBox_OptionalLabel.Height
            Case eControlBoxSize.x4
                Me.Width = DefaultSize_ControlBox_ComboBox_X4.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_ComboBox_OptionalLabel.Height
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_ComboBox.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_ComboBox_OptionalLabel.Height
        End Select

        ComboKeepText = nvComboKeepText

        'Create Optional Label
        InitOptionalLabel(LabelText, LabelTextAlign, LabelTextSizeSmall, Me)

        'Create ComboBox
        InitCombo(mListItems, WhiteTextBox, DefaultIndex, Me, AddSeparator, Docking, ControlSize)
    End Sub
    'Initialize 1
    Public Sub New(ByVal mDefaultValue As Integer, ByVal mMinValue As Integer, ByVal mMaxValue As Integer, ByVal mSmallChange As Integer, ByVal mLargeChange As Integer, Optional ByVal AddSeparator As Boolean = True, Optional ByVal SizeReduction As Size = Nothing, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.NumUpDown

        'Control Box Size
        Select Case ControlSize
            ' Up-down box without a label. It has the same size selection and fallback, and
            ' SizeReduction is subtracted afterwards. It takes no Docking parameter because
            ' InitNumUpDown always docks to the right.
            Case eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_NumUpDown
            Case eControlBoxSize.x2
                Me.Size = DefaultSize_ControlBox_NumUpDown_X2
            Case eControlBoxSize.x3
                Me.Size = DefaultSize_ControlBox_NumUpDown_X3
            Case eControlBoxSize.x4
                Me.Size = DefaultSize_ControlBox_NumUpDown_X4
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_NumUpDown
        End Select

        'Reduction???
        Me.Size -= SizeReduction

        'Create NumUpDown
        InitNumUpDown(mDefaultValue, mMinValue, mMaxValue, mSmallChange, mLargeChange, Me, AddSeparator, ControlSize)
    End Sub
    'Initialize 2
    Public Sub New(ByVal mDefaultValue As Integer, ByVal mMinValue As Integer, ByVal mMaxValue As Integer, ByVal mSmallChange As Integer, ByVal mLargeChange As Integer, ByVal LabelText As String, Optional ByVal LabelSize As eOptionalLabelSize = eOptionalLabelSize.Maximum, Optional ByVal LabelTextAlign As ContentAlignment = ContentAlignment.MiddleRight, Optional ByVal LabelTextSizeSmall As Boolean = False, Optional ByVal AddSeparator As Boolean = True, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.NumUpDownLabel

        'Control Box Size
        Select Case ControlSize
            ' For example, an X2 up-down box with a VerySmall label is (2W + 16) + 8 + 32 = 2W +
            ' 56 wide.
            Case eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_NumUpDown.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_NumUpDown_OptionalLabel.Height
            Case eControlBoxSize.x2
                Me.Width = DefaultSize_ControlBox_NumUpDown_X2.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_NumUpDown_OptionalLabel.Height
            Case eControlBoxSize.x3
                Me.Width = DefaultSize_ControlBox_NumUpDown_X3.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_NumUpDown_OptionalLabel.Height
            Case eControlBoxSize.x4
                Me.Width = DefaultSize_ControlBox_NumUpDown_X4.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_NumUpDown_OptionalLabel.Height
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_NumUpDown.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_NumUpDown_OptionalLabel.Height
        End Select

        'Create Optional Label
        InitOptionalLabel(LabelText, LabelTextAlign, LabelTextSizeSmall, Me)

        'Create NumUpDown
        InitNumUpDown(mDefaultValue, mMinValue, mMaxValue, mSmallChange, mLargeChange, Me, AddSeparator, ControlSize)
    End Sub
    'Initialize 1
    Public Sub New(ByVal mDefaultValue As Boolean, ByVal mText As String, Optional ByVal AddSeparator As Boolean = True, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.Checkbox

        'Control Box Size
        Select Case ControlSize
            ' Checkbox box without a label. Its size comes only from the table, with no
            ' SizeReduction parameter.
            Case eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_Checkbox
            Case eControlBoxSize.x2
                Me.Size = DefaultSize_ControlBox_Checkbox_X2
            Case eControlBoxSize.x3
                Me.Size = DefaultSize_ControlBox_Checkbox_X3
            Case eControlBoxSize.x4
                Me.Size = DefaultSize_ControlBox_Checkbox_X4
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Size = DefaultSize_ControlBox_Checkbox
        End Select

        'Create Checkbox
        InitCheckbox(mDefaultValue, mText, Me, AddSeparator, ControlSize)
    End Sub
    'Initialize 2
    Public Sub New(ByVal mDefaultValue As Boolean, ByVal mText As String, ByVal LabelText As String, Optional ByVal LabelSize As eOptionalLabelSize = eOptionalLabelSize.Maximum, Optional ByVal LabelTextAlign As ContentAlignment = ContentAlignment.MiddleRight, Optional ByVal LabelTextSizeSmall As Boolean = False, Optional ByVal AddSeparator As Boolean = True, Optional ByVal ControlBoxSize As eControlBoxSize = eControlBoxSize.Standard)
        'Control Box Size
        ControlSize = ControlBoxSize

        'Control Box Type
        Type = eControlBoxType.CheckboxLabel

        'Control Box Size
        Select Case ControlSize
            ' For example, a Standard checkbox box with a Smaller label is (W + 16) + 8 + 48 = W +
            ' 72 wide.
            Case eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_Checkbox.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Checkbox_OptionalLabel.Height
            Case eControlBoxSize.x2
                Me.Width = DefaultSize_ControlBox_Checkbox_X2.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Checkbox_OptionalLabel.Height
            Case eControlBoxSize.x3
                Me.Width = DefaultSize_ControlBox_Checkbox_X3.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Checkbox_OptionalLabel.Height
            Case eControlBoxSize.x4
                Me.Width = DefaultSize_ControlBox_Checkbox_X4.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Checkbox_OptionalLabel.Height
            Case Else
                ControlSize = eControlBoxSize.Standard
                Me.Width = DefaultSize_ControlBox_Checkbox.Width + 8 + LabelSize
                Me.Height = DefaultSize_ControlBox_Checkbox_OptionalLabel.Height
        End Select

        'Create Optional Label
        InitOptionalLabel(LabelText, LabelTextAlign, LabelTextSizeSmall, Me)

        'Create Checkbox
        InitCheckbox(mDefaultValue, mText, Me, AddSeparator, ControlSize)
    End Sub
    ''' <summary>
    ''' Docking here decides where the whole box sits in its parent. The button receives the text
    ''' size and alignment only on the unlabelled path.
    ''' </summary>
    Private Sub InitButton(ByVal ButtonText As String, Optional ByRef Owner As cControlBox = Nothing, Optional ByVal AddSeparator As Boolean = True, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional ByVal TextSize As eTextSize = eTextSize.Normal, Optional ByVal TextAlign As ContentAlignment = ContentAlignment.MiddleLeft, Optional ByVal mSize As eControlBoxSize = eControlBoxSize.Standard)
        ' Transparent so the parent's background shows around the inner control and separators.
        Me.Dock = Docking
        Me.BackColor = Color.Transparent

        'Create Button
        MainControl = New cExtendedButton(ButtonText, Color.White, CST_Default_Shadow_Opacity, Owner, TextSize, TextAlign, mSize)
        ' The button gets this box as owner and the size chosen in the constructor. It is
        ' highlighted in white, with the default shadow opacity.
        Me.Controls.Add(MainControl)

        'Add Separator
        If AddSeparator Then
            ' Added after the main control. Under WinForms docking order it is laid out first, at
            ' the outer edge next to the main control.
            Me.Controls.Add(New cSeparatorPanel(cSeparatorPanel.eSize.Large, cSeparatorPanel.eType.Right))
        End If

        'Click - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedButton).eExButton_Click, AddressOf MainControl_Click
    End Sub
    Private Sub InitCombo(ByVal mListItems As LinkedList(Of cExtendedComboBox.sDataRow), ByVal WhiteTextBox As Boolean, ByVal DefaultIndex As Integer, Optional ByRef Owner As cControlBox = Nothing, Optional ByVal AddSeparator As Boolean = True, Optional ByVal Docking As DockStyle = DockStyle.Right, Optional ByVal mSize As eControlBoxSize = eControlBoxSize.Standard)
        Me.Dock = Docking
        Me.BackColor = Color.Transparent

        'Create ComboBox
        If WhiteTextBox Then
            ' The at-rest image fills the first two image slots. The pressed image is paired with
            ' region ID 1, and the disabled image has its own slot. The white variant uses the
            ' ComboBoxWhite resources.
            MainControl = New cExtendedComboBox(mListItems, My.Resources.ComboBoxWhite_AtRest, My.Resources.ComboBoxWhite_AtRest, New LinkedList(Of cExtendedPanel.cImageRegionPair)({New cExtendedPanel.cImageRegionPair(1, My.Resources.ComboBoxWhite_Pressed)}), My.Resources.ComboBoxWhite_Disabled, Color.White, CST_Default_Shadow_Opacity, WhiteTextBox, DefaultIndex, Owner, mSize)
        Else
            ' Same arguments as the white branch, using the standard ComboBox resources. This call
            ' passes the ControlSize field rather than the mSize parameter.
            MainControl = New cExtendedComboBox(mListItems, My.Resources.ComboBox_AtRest, My.Resources.ComboBox_AtRest, New LinkedList(Of cExtendedPanel.cImageRegionPair)({New cExtendedPanel.cImageRegionPair(1, My.Resources.ComboBox_Pressed)}), My.Resources.ComboBox_Disabled, Color.White, CST_Default_Shadow_Opacity, WhiteTextBox, DefaultIndex, Owner, ControlSize)
        End If
        Me.Controls.Add(MainControl)

        'Add Separator
        If AddSeparator Then
            Me.Controls.Add(New cSeparatorPanel(cSeparatorPanel.eSize.Large, cSeparatorPanel.eType.Right))
        End If

        'SelectionChange - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedComboBox).eExCombo_SelectionChange, AddressOf MainControl_SelectionChange

        'Open before - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedComboBox).eExCombo_ListBeforeOpen, AddressOf MainControl_ListBeforeOpen
    End Sub
    Private Sub InitNumUpDown(ByVal mDefaultValue As Integer, ByVal mMinValue As Integer, ByVal mMaxValue As Integer, ByVal mSmallChange As Integer, ByVal mLargeChange As Integer, Optional ByRef Owner As cControlBox = Nothing, Optional ByVal AddSeparator As Boolean = True, Optional ByVal mSize As eControlBoxSize = eControlBoxSize.Standard)
        ' Always docks right; no docking argument reaches this method.
        Me.Dock = DockStyle.Right
        Me.BackColor = Color.Transparent

        'Create NumUpDown
        MainControl = New cExtendedNumUpDown(mDefaultValue, mMinValue, mMaxValue, mSmallChange, mLargeChange, Color.White, CST_Default_Shadow_Opacity, Owner, mSize)
        Me.Controls.Add(MainControl)

        'Add Separator
        If AddSeparator Then
            Me.Controls.Add(New cSeparatorPanel(cSeparatorPanel.eSize.Large, cSeparatorPanel.eType.Right))
        End If

        'ValueChanged - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedNumUpDown).eExNumUpDown_ValueChange, AddressOf MainControl_ValueChange

        'ClickUp - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedNumUpDown).eExNumUpDown_ClickUp, AddressOf MainControl_ClickUp

        'ClickDown - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedNumUpDown).eExNumUpDown_ClickDown, AddressOf MainControl_ClickDown

        'Enter - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedNumUpDown).eExNumUpDown_Enter, AddressOf MainControl_Enter
    End Sub
    Private Sub InitCheckbox(ByVal mDefaultValue As Boolean, ByVal mText As String, Optional ByRef Owner As cControlBox = Nothing, Optional ByVal AddSeparator As Boolean = True, Optional ByVal mSize As eControlBoxSize = eControlBoxSize.Standard)
        Me.Dock = DockStyle.Right
        Me.BackColor = Color.Transparent

        'Create Checkbox
        MainControl = New cExtendedCheckbox(mDefaultValue, mText, Color.White, CST_Default_Shadow_Opacity, Owner, mSize)
        Me.Controls.Add(MainControl)

        'Add Separator
        If AddSeparator Then
            Me.Controls.Add(New cSeparatorPanel(cSeparatorPanel.eSize.Large, cSeparatorPanel.eType.Right))
        End If

        'CheckChanged - Handler and Event
        AddHandler DirectCast(MainControl, cExtendedCheckbox).eExCheckbox_CheckChange, AddressOf MainControl_CheckChange

        ' Needs Type to be set already, because UpdateCurrentValue only reaches the checkbox when
        ' IsCheckbox(Me) is true. It runs after the CheckChange handler is attached, so any change
        ' event the checkbox raises passes through MainControl_CheckChange.
        If mDefaultValue Then UpdateCurrentValue(1)
    End Sub
    Private Sub InitOptionalLabel(ByVal LabelText As String, Optional ByVal LabelTextAlign As ContentAlignment = ContentAlignment.MiddleRight, Optional ByVal LabelTextSizeSmall As Boolean = False, Optional ByRef Owner As cControlBox = Nothing)
        'Text
        _OptionalLabelText = LabelText

        'Create Label
        OptionalLabel = New Label
        OptionalLabel.Dock = DockStyle.Right
        OptionalLabel.AutoSize = False
        ' The label always gets the default extended-panel size. The LabelSize chosen in the
        ' constructor only widens the box, not the label itself.
        OptionalLabel.Size = DefaultSize_OptionalLabel
        If LabelTextSizeSmall Then
            ' Small text uses the shared ControlFont_Small; otherwise it uses ControlFont.
            OptionalLabel.Font = ControlFont_Small
        Else
            OptionalLabel.Font = ControlFont
        End If
        ' The text colour comes from the shared ControlBackColor.
        OptionalLabel.ForeColor = ControlBackColor
        OptionalLabel.BackColor = Color.Transparent
        OptionalLabel.TextAlign = LabelTextAlign
        OptionalLabel.Text = OptionalLabelText

        'Add to Control
        Me.Controls.Add(OptionalLabel)

        'Add Separator
        Me.Controls.Add(New cSeparatorPanel(cSeparatorPanel.eSize.Small, cSeparatorPanel.eType.Right))

        'Set Owner
        OptionalLabel.Tag = Owner
    End Sub
    'Text - Data
    Public Sub UpdateText(ByVal mText As String)
        ' Forwarded to whichever control MainControl holds. For combo boxes, UpdateEnable also
        ' calls this method.
        MainControl.UpdateText(mText)
    End Sub
    Public Sub UpdateGenerateClick()
        ' Raised as a left click on the main control that hit no region.
        RaiseEvent eMainControl_Click(MainControl, New cExtendedPanel.ExPanelMouseEventArgs(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), CST_NoRegionSelected.ID, CST_NoRegionSelected.Region.Clone))
    End Sub
    'Combo ContextMenu
    Public Sub UpdateContextMenu_SingleItem(ByVal mIndex As Integer, ByVal mItem As cExtendedComboBox.sDataRow)
        ' Silently ignored unless the box is a combo box.
        If IsCombo(Me) Then DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu_SingleItem(mIndex, mItem)
    End Sub
    Public Sub UpdateContextMenu(ByVal mListItemsStrings As LinkedList(Of String), Optional ByVal mSelection As String = "")
        If IsCombo(Me) Then
            ' Wraps each string in an sDataRow built from that string, keeping list order. An
            ' empty input list sends an empty list to the combo.
            Dim mListItems As New LinkedList(Of cExtendedComboBox.sDataRow)
            For Each mString In mListItemsStrings
                mListItems.AddLast(New cExtendedComboBox.sDataRow(mString))
            Next
            ' Both overloads pass True and -1 as the fixed extra arguments, with mSelection
            ' defaulting to "".
            DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu(mListItems, True, mSelection, -1)
        End If
    End Sub
    Public Sub UpdateContextMenu(ByVal mListItems As LinkedList(Of cExtendedComboBox.sDataRow), Optional ByVal mSelection As String = "")
        If IsCombo(Me) Then DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu(mListItems, True, mSelection, -1)
    End Sub
    'Optional Label
    Public Sub UpdateOptionalLabel(ByVal mText As String)
        ' Ignored on unlabelled boxes, where OptionalLabel is Nothing.
        If HasLabel(Me) Then
            _OptionalLabelText = mText
            OptionalLabel.Text = OptionalLabelText
        End If
    End Sub
    'Enable/Disable
    Public Sub UpdateEnable(ByVal IsEnabled As Boolean)
        ' The enabled state is set on the inner control first. For combo boxes the text is then
        ' adjusted afterwards.
        MainControl.UpdateEnable(IsEnabled)
        If IsCombo(Me) Then
            If IsEnabled Then
                ' Re-enabling restores the text from the current row's ValueDisplay. Disabling
                ' blanks the text unless ComboKeepText is set.
                UpdateText(CurrentValueCombo().ValueDisplay)
            Else
                If Not ComboKeepText Then UpdateText("")
            End If
        End If
    End Sub
    'UpDown - Manual Update NumUpDown Value
    Public Sub UpdateNumValue(ByVal NewValue As Integer)
        If IsNumUpDown(Me) Then
            ' Non-up-down boxes ignore this. UpdateCurrentValue makes the same call for up-down
            ' boxes.
            DirectCast(MainControl, cExtendedNumUpDown).UpdateValue(NewValue, True)
        End If
    End Sub
    'Combo - Change selection
    Public Function UpdateSelection(ByVal Text As String, Optional ByVal Index As Integer = -1) As Boolean
        If IsCombo(Me) Then
            ' The result is the combo's own success flag. Non-combo boxes return False and change
            ' nothing.
            Return DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu_Selection(Text, Index)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' An Integer argument selects this overload and a String argument selects the one above.
    ''' DirectIndex is handed straight to the combo, with False as the default.
    ''' </summary>
    Public Function UpdateSelection(ByVal Value As Integer, Optional ByVal DirectIndex As Boolean = False) As Boolean
        If IsCombo(Me) Then
            Return DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu_Selection(Value, DirectIndex)
        Else
            Return False
        End If
    End Function
    'Update current/default value
    Public Function UpdateCurrentValue(ByVal Value As Integer) As Boolean

        ' An up-down box always reports True. A combo box returns the result of a selection by
        ' value, with DirectIndex False. A checkbox reports True after UpdateValue. A button
        ' returns False.
        If IsNumUpDown(Me) Then
            DirectCast(MainControl, cExtendedNumUpDown).UpdateValue(Value, True)
            Return True
        ElseIf IsCombo(Me) Then
            Return DirectCast(MainControl, cExtendedComboBox).UpdateContextMenu_Selection(Value, False)
        ElseIf IsCheckbox(Me) Then
            DirectCast(MainControl, cExtendedCheckbox).UpdateValue(Value)
            Return True
        Else
            Return False
        End If
    End Function

    'Status
    Public Sub UpdateStatus(ByVal NewStatus As cExtendedPanel.ImageGroup)
        ' Forwards the image group to the inner control regardless of its kind.
        MainControl.UpdateStatus(NewStatus)
    End Sub
    'MainControl - Click
    Private Sub MainControl_Click(ByVal sender As Object, ByVal e As cExtendedPanel.ExPanelMouseEventArgs)
        ' Every handler below re-raises with the inner control as sender, not this box.
        ' Subscribers that need the box must keep their own reference to it.
        RaiseEvent eMainControl_Click(sender, e)
    End Sub
    'MainControl - SelectionChange()
    Private Sub MainControl_SelectionChange(ByVal sender As Object, ByVal e As cExtendedComboBox.SelectionChangeEventArgs)
        RaiseEvent eMainControl_SelectionChange(sender, e)
    End Sub
    Private Sub MainControl_ListBeforeOpen(ByVal sender As Object, ByVal e As cExtendedComboBox.OpenEventArgs)
        RaiseEvent eMainControl_ListBeforeOpen(sender, e)
    End Sub
    'MainControl - ValueChange()
    Private Sub MainControl_ValueChange(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownValueChangeEventArgs)
        RaiseEvent eMainControl_ValueChange(sender, e)
    End Sub
    'MainControl - ClickUp()
    Private Sub MainControl_ClickUp(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownClickUpDownEventArgs)
        RaiseEvent eMainControl_ClickUp(sender, e)
    End Sub
    Private Sub MainControl_ClickDown(ByVal sender As Object, ByVal e As cExtendedNumUpDown.ExNumUpDownClickUpDownEventArgs)
        RaiseEvent eMainControl_ClickDown(sender, e)
    End Sub
    'MainControl - CheckChanged
    Private Sub MainControl_CheckChange(ByVal sender As Object, ByVal e As cExtendedCheckbox.ExCheckboxValueChangeEventArgs)
        RaiseEvent eMainControl_CheckChange(sender, e)
    End Sub
    'MainControl - Enter
    Private Sub MainControl_Enter(ByVal sender As Object)
        RaiseEvent eMainControl_Enter(sender)
    End Sub

    Public Function DisplayText() As String
        ' Forwards to the inner control, so a labelled box returns the main control's text, not
        ' the label text.
        Return MainControl.DisplayText()
    End Function
    Public Function CurrentValue() As String
        If IsCombo(Me) Then
            ' With an integer internal value the string is that integer; otherwise it is the
            ' display text. A button box returns "N/A".
            With DirectCast(MainControl, cExtendedComboBox).CurrentValue
                Select Case .InternalValueType
                    Case cExtendedComboBox.sDataRow.eInternalValueType.TypeInteger
                        Return .ValueInternal
                    Case Else
                        Return .ValueDisplay
                End Select
            End With
        ElseIf IsNumUpDown(Me) Then
            Return DirectCast(MainControl, cExtendedNumUpDown).CurrentValue
        ElseIf IsCheckbox(Me) Then
            Return DirectCast(MainControl, cExtendedCheckbox).CurrentValue
        Else
            Return "N/A"
        End If
    End Function
    Public Function CurrentValueINT() As Integer
        If IsCombo(Me) Then
            ' Combo rows without an integer internal value return Integer.MinValue. ToString
            ' therefore shows -2147483648 in brackets for such rows.
            With DirectCast(MainControl, cExtendedComboBox).CurrentValue
                Select Case .InternalValueType
                    Case cExtendedComboBox.sDataRow.eInternalValueType.TypeInteger
                        Return .ValueInternal
                    Case Else
                        Return Integer.MinValue
                End Select
            End With
        ElseIf IsNumUpDown(Me) Then
            Return DirectCast(MainControl, cExtendedNumUpDown).CurrentValue
        ElseIf IsCheckbox(Me) Then
            ' The checkbox's value is converted with CInt.
            Return CInt(DirectCast(MainControl, cExtendedCheckbox).CurrentValue)
        Else
            ' Boxes with no value, such as buttons, give the same Integer.MinValue marker.
            Return Integer.MinValue
        End If
    End Function
    Public Function CurrentValueData() As Object
        If IsCombo(Me) Then
            ' An integer row returns its ValueInternal, an object row returns its ValueData, and
            ' any other row type returns Nothing. Every non-combo box also returns Nothing.
            With DirectCast(MainControl, cExtendedComboBox).CurrentValue
                Select Case .InternalValueType
                    Case cExtendedComboBox.sDataRow.eInternalValueType.TypeInteger
                        Return .ValueInternal
                    Case cExtendedComboBox.sDataRow.eInternalValueType.TypeObject
                        Return .ValueData
                    Case Else
                        Return Nothing
                End Select
            End With
        Else
            Return Nothing
        End If
    End Function
    Public Function CurrentValueCombo() As cExtendedComboBox.sDataRow
        If IsCombo(Me) Then
            ' Returns the current row itself. UpdateEnable relies on this to restore the display
            ' text.
            Return DirectCast(MainControl, cExtendedComboBox).CurrentValue
        Else
            Return Nothing
        End If
    End Function
    Public Function CurrentValueBool() As Boolean
        ' For an up-down box, true means the value currently equals its DefaultValue. Buttons and
        ' combo boxes always get False.
        If IsCheckbox(Me) Then Return DirectCast(MainControl, cExtendedCheckbox).CurrentValue
        If IsNumUpDown(Me) Then Return (DirectCast(MainControl, cExtendedNumUpDown).CurrentValue = DirectCast(MainControl, cExtendedNumUpDown).DefaultValue)
        Return False
    End Function
    Public Function CurrentIndex() As Integer
        ' -1 means this is not a combo box. CurrentCountItems uses the same marker.
        If IsCombo(Me) Then Return DirectCast(MainControl, cExtendedComboBox).CurrentIndex
        Return -1
    End Function
    Public Function CurrentCountItems() As Integer
        If IsCombo(Me) Then Return DirectCast(MainControl, cExtendedComboBox).ListItems.Count
        Return -1
    End Function
    Public Function IsEnabled() As Boolean
        ' Forwards to the inner control, which also holds the state set by UpdateEnable.
        Return MainControl.IsEnabled()
    End Function
    Public Overrides Function ToString() As String
        ' The enum name is formatted in the first brackets. For example, a labelled combo box on
        ' row index 2 with integer value 3 prints "ControlBox[ComboBoxLabel][text][label] ::
        ' Value=3[3]; Index=2". Button boxes print only the header and " :: ;".
        If HasLabel(Me) Then
            If IsCombo(Me) Then
                Return String.Format("ControlBox[{0}][{1}][{2}] :: Value={3}[{4}]; Index={5}", Type, DisplayText(), OptionalLabelText, CurrentValue(), CurrentValueINT(), CurrentIndex())
            ElseIf IsNumUpDown(Me) Then
                Return String.Format("ControlBox[{0}][{1}][{2}] :: Value={3};", Type, DisplayText(), OptionalLabelText, CurrentValue())
            ElseIf IsCheckbox(Me) Then
                Return String.Format("ControlBox[{0}][{1}][{2}] :: Value={3};", Type, DisplayText(), OptionalLabelText, CurrentValue())
            Else
                Return String.Format("ControlBox[{0}][{1}][{2}] :: ;", Type, DisplayText(), OptionalLabelText)
            End If
        Else
            If IsCombo(Me) Then
                ' Same layout without the label brackets. For example, "ControlBox[ComboBox][text]
                ' :: Value=3[3]; Index=2".
                Return String.Format("ControlBox[{0}][{1}] :: Value={2}[{3}]; Index={4}", Type, DisplayText(), CurrentValue(), CurrentValueINT(), CurrentIndex())
            ElseIf IsNumUpDown(Me) Then
                Return String.Format("ControlBox[{0}][{1}] :: Value={2};", Type, DisplayText(), CurrentValue())
            ElseIf IsCheckbox(Me) Then
                Return String.Format("ControlBox[{0}][{1}] :: Value={2};", Type, DisplayText(), CurrentValue())
            Else
                Return String.Format("ControlBox[{0}][{1}] :: ;", Type, DisplayText())
            End If
        End If
    End Function
End Class
