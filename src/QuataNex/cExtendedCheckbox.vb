' A checkbox built on cExtendedPanel that uses two image sets: the standard images while unchecked
' and the alternate, checked images while checked. Every value change goes through UpdateValue.
' UpdateValue stores the value, switches the image group, and raises eExCheckbox_CheckChange, but
' only when the value really differs. A left click on the panel toggles the value through the same
' path.
Imports System.Drawing

Public Class cExtendedCheckbox
    Inherits cExtendedPanel

    Public Const CST_EXCHECKBOX_DEFAULT_VALUE As Boolean = False

    ''' <summary>
    ''' Carries both the value before the change and the value after it, so handlers can compare
    ''' them without reading CurrentValue.
    ''' </summary>
    Public Class ExCheckboxValueChangeEventArgs
        Inherits EventArgs

        ' Customize EventArgs to track information

        Private _OldValue As Boolean
        Private _NewValue As Boolean
        Public ReadOnly Property OldValue As Boolean
            Get
                OldValue = _OldValue
            End Get
        End Property
        Public ReadOnly Property NewValue As Boolean
            Get
                NewValue = _NewValue
            End Get
        End Property

        Public Sub New(ByVal mOldValue As Boolean, ByVal mNewValue As Boolean)
            ' save the passed value
            _OldValue = mOldValue
            _NewValue = mNewValue
        End Sub
        Public Overrides Function ToString() As String
            ' For example, a change from unchecked to checked formats as
            ' "CheckboxValueChange[False, True];".
            Return String.Format("CheckboxValueChange[{0}, {1}];", OldValue, NewValue)
        End Function
    End Class
    Public Delegate Sub eExCheckbox_CheckChangeEventHandler(ByVal sender As Object, ByVal e As ExCheckboxValueChangeEventArgs)
    Public Event eExCheckbox_CheckChange As eExCheckbox_CheckChangeEventHandler

    Private _CurrentValue As Boolean
    Public ReadOnly Property CurrentValue As Boolean
        Get
            CurrentValue = _CurrentValue
        End Get
    End Property
    Private _DefaultValue As Boolean
    ''' <summary>
    ''' Stored for callers to read; UpdateValue and the click handler never consult it.
    ''' </summary>
    Public ReadOnly Property DefaultValue As Boolean
        Get
            DefaultValue = _DefaultValue
        End Get
    End Property

    ''' <summary>
    ''' Starts unchecked whatever mDefaultValue is; cControlBox sets True afterwards through
    ''' UpdateValue, so that the change is raised.
    ''' </summary>
    Public Sub New(ByVal mDefaultValue As Boolean, ByVal mText As String, ByVal mHighlight As Color, ByVal mShadowOpacity As Integer,
                   Optional ByRef mOwner As cControlBox = Nothing,
                   Optional ByVal mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard)
        ' The first four images (rest, rest, pressed, disabled) form the standard group shown
        ' while unchecked. The second four, taken from the checked resources, form the alternate
        ' group that UpdateValue selects while checked.
        MyBase.New(My.Resources.Checkbox_AtRest, My.Resources.Checkbox_AtRest, New LinkedList(Of cImageRegionPair)({New cImageRegionPair(1, My.Resources.Checkbox_Pressed)}), My.Resources.Checkbox_Disabled, mHighlight, mShadowOpacity, mText, False, mOwner,
                   My.Resources.CheckboxChecked_AtRest, My.Resources.CheckboxChecked_AtRest, New LinkedList(Of cImageRegionPair)({New cImageRegionPair(1, My.Resources.CheckboxChecked_Pressed)}), My.Resources.CheckboxChecked_Disabled, mSize)

        ' The sizes x2, x3 and x4 each map to their own checkbox default size; Standard and any
        ' other value fall back to DefaultSize_Checkbox.
        Select Case mSize
            Case cControlBox.eControlBoxSize.x2
                MyBase.Size = cControlBox.DefaultSize_Checkbox_X2
            Case cControlBox.eControlBoxSize.x3
                MyBase.Size = cControlBox.DefaultSize_Checkbox_X3
            Case cControlBox.eControlBoxSize.x4
                MyBase.Size = cControlBox.DefaultSize_Checkbox_X4
            Case Else
                MyBase.Size = cControlBox.DefaultSize_Checkbox
        End Select

        _DefaultValue = mDefaultValue
        _CurrentValue = CST_EXCHECKBOX_DEFAULT_VALUE
    End Sub

    ''' <summary>
    ''' Passing the current value again only redraws the matching image group and raises no event,
    ''' so this call can resync the display without notifying handlers.
    ''' </summary>
    Public Sub UpdateValue(ByVal NewValue As Boolean)
        Dim mOldValue As Boolean = CurrentValue
        ' Check for changed value
        If mOldValue <> NewValue Then
            ' Set the new value
            _CurrentValue = NewValue
            ' Update the color of the Box
            If (CurrentValue) Then
                UpdateStatus(ImageGroup.AlternateStandard)
            Else
                UpdateStatus(ImageGroup.Standard)
            End If
            ' Check to see if anyone wants to know that this happened
            RaiseEvent eExCheckbox_CheckChange(Me, New ExCheckboxValueChangeEventArgs(mOldValue, CurrentValue))
        Else
            ' reset the display values
            If (CurrentValue) Then
                UpdateStatus(ImageGroup.AlternateStandard)
            Else
                UpdateStatus(ImageGroup.Standard)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the left button toggles the value. Because the value passed is always the opposite of
    ''' the current one, each left click raises the change event.
    ''' </summary>
    Private Sub cExtendedCheckbox_eExtendedPanel_Click(sender As Object, e As ExPanelMouseEventArgs) Handles Me.eExtendedPanel_Click
        Select Case e.Button
            Case MouseButtons.Left
                UpdateValue(Not CurrentValue)
        End Select
    End Sub
    ''' <summary>
    ''' Declared with Overloads, not Overrides, so this text appears only when the call goes through
    ''' a cExtendedCheckbox reference.
    ''' </summary>
    Public Overloads Function ToString() As String
        ToString = "Disp :: " & lblDisplayText.Text
    End Function

End Class
