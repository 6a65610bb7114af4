' Implements an integer spin box: a text box for typing the value, drawn over an image panel whose
' top half steps the value up and whose bottom half steps it down. Clicks, held mouse buttons, the
' wheel, arrow and page keys, and typed text all end in UpdateValue, which clamps to
' MinValue..MaxValue, rewrites the text and raises the value-change event. Holding a half starts
' one of two timers whose synthetic clicks carry sentinel X coordinates, so the click handler can
' choose a small or large step. Text edits are filtered at key press and again in TextChanged
' before they are parsed into the value.
Imports System.ComponentModel
Imports System.Text.RegularExpressions



Public Class cExtendedNumUpDown
    Inherits cExtendedPanel

    Public Event eExNumUpDown_ValueChange(sender As Object, e As ExNumUpDownValueChangeEventArgs)
    Public Event eExNumUpDown_ClickUp(sender As Object, e As ExNumUpDownClickUpDownEventArgs)
    Public Event eExNumUpDown_ClickDown(sender As Object, e As ExNumUpDownClickUpDownEventArgs)
    Public Event eExNumUpDown_Enter(sender As Object)

    ''' <summary>
    ''' Carries the value before and after a change; it is raised only when clamping still leaves a
    ''' different value.
    ''' </summary>
    Public Class ExNumUpDownValueChangeEventArgs
        Inherits EventArgs

        Private _OldValue As Integer
        Private _NewValue As Integer

        Public ReadOnly Property OldValue As Integer
            Get
                Return _OldValue
            End Get
        End Property
        Public ReadOnly Property NewValue As Integer
            Get
                Return _NewValue
            End Get
        End Property

        Public Sub New(mOldValue As Integer, mNewValue As Integer)
            _OldValue = mOldValue
            _NewValue = mNewValue
        End Sub
    End Class

    ''' <summary>
    ''' Subscribers to the up/down click events can set Handled to True to stop the control applying
    ''' its own step for that click.
    ''' </summary>
    Public Class ExNumUpDownClickUpDownEventArgs
        Inherits ExPanelMouseEventArgs

        Private _Handled As Boolean
        Public Property Handled As Boolean
            Get
                Return _Handled
            End Get
            Set(value As Boolean)
                _Handled = value
            End Set
        End Property

        Public Sub New(mExPanelMouseEventArgs As ExPanelMouseEventArgs)
            MyBase.New(mExPanelMouseEventArgs, mExPanelMouseEventArgs.RegionID, mExPanelMouseEventArgs.Region)
            Handled = False
        End Sub
    End Class


    ''' <summary>
    ''' Holds the visible value; it is kept equal to CurrentValue except while the user is part-way
    ''' through typing.
    ''' </summary>
    Protected WithEvents txtValueDisplay As TextBox


    ' ##### ========================================================================= ##### '
    ' ##### Tolerances and Settings

    Private _CurrentValue As Integer
    ''' <summary>
    ''' MinValue and MaxValue are stored as given and not checked against each other or against
    ''' DefaultValue.
    ''' </summary>
    Private _DefaultValue As Integer
    Private _MinValue As Integer
    Private _MaxValue As Integer
    Private _SmallChange As Integer
    Private _LargeChange As Integer

    ' ## Properties
    Public ReadOnly Property CurrentValue As Integer
        Get
            Return _CurrentValue
        End Get
    End Property
    Public ReadOnly Property DefaultValue As Integer
        Get
            Return _DefaultValue
        End Get
    End Property
    Public ReadOnly Property MinValue As Integer
        Get
            Return _MinValue
        End Get
    End Property
    Public ReadOnly Property MaxValue As Integer
        Get
            Return _MaxValue
        End Get
    End Property
    Public ReadOnly Property SmallChange As Integer
        Get
            Return _SmallChange
        End Get
    End Property
    Public ReadOnly Property LargeChange As Integer
        Get
            Return _LargeChange
        End Get
    End Property


    ' ##### ========================================================================= ##### '
    ' ##### Repeat Settings

    Private _RepeatActive As Boolean
    Private _RepeatDelay_Initial As Integer
    Private _RepeatDelay_Held As Integer
    Private _RepeatCount_HeldFast As Integer

    ' ## Properties
    Public ReadOnly Property RepeatActive As Boolean
        Get
            Return _RepeatActive
        End Get
    End Property
    Public ReadOnly Property RepeatDelay_Initial As Integer
        Get
            Return _RepeatDelay_Initial
        End Get
    End Property
    Public ReadOnly Property RepeatDelay_Held As Integer
        Get
            Return _RepeatDelay_Held
        End Get
    End Property
    Public ReadOnly Property RepeatCount_HeldFast As Integer
        Get
            Return _RepeatCount_HeldFast
        End Get
    End Property

    ''' <summary>
    ''' These three arrays and RepeatTimers are indexed by timer slot: 0 for the up half (region 1)
    ''' and 1 for the down half (region 2).
    ''' </summary>
    Private RepeatRegions_First As Boolean()
    Private RepeatRegions_Active As Boolean()
    Private RepeatRegions_Count As Integer()
    Private WithEvents RepeatTimer1 As Timer
    Private WithEvents RepeatTimer2 As Timer
    Private RepeatTimers As Timer()


    ' ##### ========================================================================= ##### '
    ' ##### Constants

    Public Shared ReadOnly Property CST_DefaultSizeTextBox As Size = New Size(61, 19)
    Public Shared ReadOnly Property CST_DefaultLocationTextBox As Size = New Point(6, 6)
    Public Shared ReadOnly Property CST_CharBackspace As Char = Convert.ToChar(Keys.Back)

    Public Shared ReadOnly Property CST_RegEx_ExtraMinusSigns As New Regex("-{1}")
    Public Shared ReadOnly Property CST_RegEx_ValidateInteger As New Regex("^(-)?(\d)+$")

    ''' <summary>
    ''' Negative sentinels put into the X coordinate of synthetic clicks, so the click handler can
    ''' tell a timer repeat from a real click and pick the step size.
    ''' </summary>
    Private Const IncrementSmall As Integer = -1000
    Private Const IncrementLarge As Integer = -2000


    ' ##### ========================================================================= ##### '
    ' ##### Constructor

    Public Sub New(mDefaultValue As Integer, mMinValue As Integer, mMaxValue As Integer, mSmallChange As Integer, mLargeChange As Integer,
                   mHighlight As Color, mShadowOpacity As Integer,
                   Optional ByRef mOwner As cControlBox = Nothing,
                   Optional mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard)
        ' The pressed image is attached to region 1 on the top half and region 2 on the bottom
        ' half; the click, mouse-down and mouse-up handlers rely on those region IDs.
        MyBase.New(My.Resources.NumUpDown_AtRest, My.Resources.NumUpDown_AtRest,
                   New LinkedList(Of cImageRegionPair)({New cImageRegionPair(1, My.Resources.NumUpDown_Pressed, cControlBox.DefaultRegionTopHalf.Clone),
                                                         New cImageRegionPair(2, My.Resources.NumUpDown_Pressed, cControlBox.DefaultRegionBottomHalf.Clone)}),
                   My.Resources.NumUpDown_Disabled, mHighlight, mShadowOpacity, Nothing, False, mOwner, Nothing, Nothing, Nothing, Nothing, mSize)

        ' The timers and arrays must exist before InitNumUpDown tags the timers and hooks their
        ' Tick handlers.
        txtValueDisplay = New TextBox
        RepeatTimer1 = New Timer
        RepeatTimer2 = New Timer
        RepeatTimers = {RepeatTimer1, RepeatTimer2}
        RepeatRegions_First = New Boolean(1) {}
        RepeatRegions_Active = New Boolean(1) {}
        RepeatRegions_Count = New Integer(1) {}

        _RepeatActive = True
        _RepeatDelay_Initial = 500
        _RepeatDelay_Held = 100
        _RepeatCount_HeldFast = 10

        ' The panel is sized and docked first; InitTextBox then sets the text box to a fixed size
        ' and location inside it.
        InitPanel(DockStyle.Right, mSize)
        InitNumUpDown(mDefaultValue, mMinValue, mMaxValue, mSmallChange, mLargeChange)
        InitTextBox(mDefaultValue)
    End Sub


    ' ##### ========================================================================= ##### '
    ' ##### Methods

    Private Sub InitPanel(Optional DockState As DockStyle = DockStyle.Right, Optional mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard)
        Select Case mSize
            Case cControlBox.eControlBoxSize.Standard
                Me.Size = cControlBox.DefaultSize_NumUpDown
            Case cControlBox.eControlBoxSize.x2
                Me.Size = cControlBox.DefaultSize_NumUpDown_X2
            Case cControlBox.eControlBoxSize.x3
                Me.Size = cControlBox.DefaultSize_NumUpDown_X3
            Case cControlBox.eControlBoxSize.x4
                Me.Size = cControlBox.DefaultSize_NumUpDown_X4
            Case Else
                Me.Size = cControlBox.DefaultSize_NumUpDown
        End Select
        Me.Dock = DockState
    End Sub

    Private Sub InitNumUpDown(mDefaultValue As Integer, mMinValue As Integer, mMaxValue As Integer, mSmallChange As Integer, mLargeChange As Integer)
        _DefaultValue = mDefaultValue
        _CurrentValue = DefaultValue
        _MinValue = mMinValue
        _MaxValue = mMaxValue

        ' Step sizes below 1 are raised to 1, so every step moves by at least one. For example, a
        ' SmallChange of 0 or -5 becomes 1.
        If mSmallChange < 1 Then mSmallChange = 1
        _SmallChange = mSmallChange

        If mLargeChange < 1 Then mLargeChange = 1
        _LargeChange = mLargeChange

        ' Setup repeat timers
        RepeatTimer1.Tag = 0
        ' The Tag is the timer's slot index. RepeatTimer_Tick reads it to find its own state and
        ' adds 1 to get the region ID.
        RepeatTimer2.Tag = 1
        AddHandler RepeatTimer1.Tick, AddressOf RepeatTimer_Tick
        AddHandler RepeatTimer2.Tick, AddressOf RepeatTimer_Tick
    End Sub

    Private Sub InitTextBox(Value As Integer)
        Me.txtValueDisplay.Dock = DockStyle.None
        Me.txtValueDisplay.AutoSize = False
        Me.txtValueDisplay.BorderStyle = BorderStyle.None
        Me.txtValueDisplay.Size = CST_DefaultSizeTextBox
        Me.txtValueDisplay.Location = CST_DefaultLocationTextBox

        Me.txtValueDisplay.Font = ControlFont
        Me.txtValueDisplay.ForeColor = ControlFontColorWhiteTextBox
        Me.txtValueDisplay.BackColor = ControlBackColorWhiteTextBox
        Me.txtValueDisplay.TextAlign = HorizontalAlignment.Left
        Me.txtValueDisplay.Text = Value.ToString

        Me.Controls.Add(txtValueDisplay)
    End Sub

    ''' <summary>
    ''' Returns without touching the text when NewValue already equals CurrentValue. Otherwise the
    ''' text is rewritten even if clamping leaves the value unchanged, which reverts an out-of-range
    ''' entry. With Min 0 and Max 100, typing 250 when the value is 100 restores "100" and raises no
    ''' event.
    ''' </summary>
    Public Sub UpdateValue(NewValue As Integer, Optional SelectAll As Boolean = True)
        Dim mOldValue As Integer = Me.CurrentValue
        If mOldValue <> NewValue Then
            ' range bound new value
            NewValue = Math.Min(Math.Max(NewValue, Me.MinValue), Me.MaxValue)

            _CurrentValue = NewValue
            Me.txtValueDisplay.Text = Me.CurrentValue.ToString
            ' Callers pass False while the user is typing so the caret is not moved by a
            ' select-all.
            If SelectAll = True Then GiveLocalFocus()

            ' A value already at the bound it was clamped to has not changed, so nothing is raised.
            If mOldValue <> Me.CurrentValue Then RaiseEvent eExNumUpDown_ValueChange(Me, New ExNumUpDownValueChangeEventArgs(mOldValue, Me.CurrentValue))
        End If
    End Sub

    Public Overrides Sub UpdateEnable(IsEnabled As Boolean)
        MyBase.UpdateEnable(IsEnabled)

        ' The text box is hidden while disabled so it does not cover the disabled image.
        Me.txtValueDisplay.Visible = IsEnabled
    End Sub

    Public Overrides Sub UpdateStatus(NewStatus As ImageGroup)
        ' Only status values 0 to 2 are handled; any other value is ignored before the base class
        ' sees it.
        If NewStatus < 0 OrElse NewStatus >= 3 Then Return
        MyBase.UpdateStatus(NewStatus)

        Select Case NewStatus
            Case ImageGroup.Standard
                Me.txtValueDisplay.ForeColor = ControlFontColorWhiteTextBox
                Me.txtValueDisplay.BackColor = RColorTextBg_Standard
            Case ImageGroup.Changed
                Me.txtValueDisplay.ForeColor = ControlFontColorWhiteTextBox
                Me.txtValueDisplay.BackColor = RColorTextBg_Changed
            Case ImageGroup.ResetNeeded
                Me.txtValueDisplay.ForeColor = ControlFontColor
                Me.txtValueDisplay.BackColor = RColorTextBg_ResetNeeded
        End Select
    End Sub


    Protected Overrides Sub GiveLocalFocus()
        Me.txtValueDisplay.Focus()
        Me.txtValueDisplay.SelectAll()
    End Sub

    ''' <summary>
    ''' Selecting everything on focus lets the next keystroke replace the whole value.
    ''' </summary>
    Private Sub txtValueDisplay_GotFocus(sender As Object, e As EventArgs) Handles txtValueDisplay.GotFocus
        Me.txtValueDisplay.SelectAll()
    End Sub

    Private Sub RepeatTimer_Tick(sender As Object, e As EventArgs)
        ' Tag holds a boxed Integer (0 or 1), set in InitNumUpDown.
        Dim mRegion As Integer = sender.Tag
        ' The first-tick flag stays set until MouseUp, so ticks after the initial delay run at
        ' RepeatDelay_Held. With the defaults, the first step comes after 500 ms and later steps
        ' every 100 ms.
        If RepeatRegions_First(mRegion) = True Then
            RepeatTimers(mRegion).Interval = RepeatDelay_Held
            RepeatTimers(mRegion).Start()
        End If

        ' The count is reset to 0 on MouseDown. Ticks 1 to 9 step by SmallChange, and from tick 10
        ' on (the count is no longer below 10) each tick steps by LargeChange.
        RepeatRegions_Count(mRegion) += 1
        If RepeatRegions_Count(mRegion) < RepeatCount_HeldFast Then
            ' Slot 0 becomes region 1 (up) and slot 1 becomes region 2 (down). A Nothing sender is
            ' fine because the handler does not read sender.
            cExtendedNumUpDown_eExtendedPanel_Click(Nothing, New ExPanelMouseEventArgs(New MouseEventArgs(MouseButtons.Left, 0, IncrementSmall, 0, 0), mRegion + 1, Nothing))
        Else
            cExtendedNumUpDown_eExtendedPanel_Click(Nothing, New ExPanelMouseEventArgs(New MouseEventArgs(MouseButtons.Left, 0, IncrementLarge, 0, 0), mRegion + 1, Nothing))
        End If
    End Sub


    ''' <summary>
    ''' A left press on either half only arms its repeat timer. The single step for a normal click
    ''' comes through the Click handler.
    ''' </summary>
    Private Sub cExtendedNumUpDown_eExtendedPanel_MouseDown(sender As Object, e As ExPanelMouseEventArgs) Handles MyBase.eExtendedPanel_MouseDown
        Select Case e.Button
            Case MouseButtons.Left
                Select Case e.RegionID
                    Case 1
                        If RepeatActive Then
                            RepeatRegions_Active(0) = True
                            RepeatRegions_First(0) = True
                            RepeatRegions_Count(0) = 0
                            RepeatTimers(0).Interval = RepeatDelay_Initial
                            RepeatTimers(0).Start()
                        End If
                    Case 2
                        If RepeatActive Then
                            RepeatRegions_Active(1) = True
                            RepeatRegions_First(1) = True
                            RepeatRegions_Count(1) = 0
                            RepeatTimers(1).Interval = RepeatDelay_Initial
                            RepeatTimers(1).Start()
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The timer is stopped only if this half armed it, and both flags are cleared so the next
    ''' press starts again at the initial delay.
    ''' </summary>
    Private Sub cExtendedNumUpDown_eExtendedPanel_MouseUp(sender As Object, e As ExPanelMouseEventArgs) Handles MyBase.eExtendedPanel_MouseUp
        Select Case e.Button
            Case MouseButtons.Left
                Select Case e.RegionID
                    Case 1
                        If RepeatRegions_Active(0) Then
                            RepeatTimers(0).Stop()
                            RepeatRegions_Active(0) = False
                            RepeatRegions_First(0) = False
                        End If
                    Case 2
                        If RepeatRegions_Active(1) Then
                            RepeatTimers(1).Stop()
                            RepeatRegions_Active(1) = False
                            RepeatRegions_First(1) = False
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Real clicks and timer repeats both come through here. The subscriber's event fires before
    ''' any step and can cancel it through Handled.
    ''' </summary>
    Private Sub cExtendedNumUpDown_eExtendedPanel_Click(sender As Object, e As ExPanelMouseEventArgs) Handles MyBase.eExtendedPanel_Click
        Select Case e.Button
            Case MouseButtons.Left
                Select Case e.RegionID
                    Case 1
                        Dim eUp As New ExNumUpDownClickUpDownEventArgs(e)
                        RaiseEvent eExNumUpDown_ClickUp(Me, eUp)
                        If eUp.Handled Then Return
                        ' Only the large sentinel is matched, so a real click and a small repeat
                        ' both add SmallChange.
                        Select Case e.X
                            Case IncrementLarge
                                ' GetTypedCurrentValue is used instead of CurrentValue so that
                                ' stepping from an empty or "-" box starts at DefaultValue.
                                UpdateValue(GetTypedCurrentValue() + Me.LargeChange, True)
                            Case Else
                                UpdateValue(GetTypedCurrentValue() + Me.SmallChange, True)
                        End Select

                    Case 2
                        Dim eDown As New ExNumUpDownClickUpDownEventArgs(e)
                        RaiseEvent eExNumUpDown_ClickDown(Me, eDown)
                        If eDown.Handled Then Return
                        Select Case e.X
                            Case IncrementLarge
                                UpdateValue(GetTypedCurrentValue() - Me.LargeChange, True)
                            Case IncrementSmall
                                UpdateValue(GetTypedCurrentValue() - Me.SmallChange, True)
                            Case Else
                                UpdateValue(GetTypedCurrentValue() - Me.SmallChange, True)
                        End Select
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The corrected delta is a signed count of wheel notches. One notch steps by SmallChange, two
    ''' or more by LargeChange per notch. For example, a corrected delta of -3 with LargeChange 5
    ''' subtracts 15.
    ''' </summary>
    Private Sub UpdateValueWheelDeltas(CorrectedDelta As Integer)
        If Math.Abs(CorrectedDelta) > 1 Then
            UpdateValue(GetTypedCurrentValue() + (CorrectedDelta * Me.LargeChange), True)
        Else
            UpdateValue(GetTypedCurrentValue() + (CorrectedDelta * Me.SmallChange), True)
        End If
    End Sub

    Private Sub cExtendedNumUpDown_eExtendedPanel_Scroll(sender As Object, delta As Integer) Handles MyBase.eExtendedPanel_Scroll
        ' A standard wheel notch reports 120. CInt rounds half to even, so 60 gives 0 (no change),
        ' 120 gives 1 and 180 gives 2.
        UpdateValueWheelDeltas(CInt(delta / 120))
    End Sub

    Private Sub cExtendedNumUpDown_eExtendedPanel_Scroll(sender As Object, e As MouseEventArgs) Handles txtValueDisplay.MouseWheel
        UpdateValueWheelDeltas(CInt(e.Delta / 120))
    End Sub


    ''' <summary>
    ''' Blocks every typed character except digits, '-' and backspace. Pasted text skips this
    ''' filter, so TextChanged validates again.
    ''' </summary>
    Private Sub txtValueDisplay_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtValueDisplay.KeyPress
        If Not Char.IsDigit(e.KeyChar) AndAlso Not (e.KeyChar) = "-" Then
            If Not e.KeyChar = CST_CharBackspace Then e.Handled = True
        End If
    End Sub

    Private Sub txtValueDisplay_KeyDown(sender As Object, e As KeyEventArgs) Handles txtValueDisplay.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                e.Handled = True
                UpdateValue(GetTypedCurrentValue() + Me.SmallChange, True)
            Case Keys.Down
                e.Handled = True
                UpdateValue(GetTypedCurrentValue() - Me.SmallChange, True)
            Case Keys.PageUp
                e.Handled = True
                ' With any modifier key held, Page Up and Page Down jump straight to MaxValue or
                ' MinValue.
                If e.Shift OrElse e.Control OrElse e.Alt Then
                    UpdateValue(Me.MaxValue, True)
                Else
                    UpdateValue(GetTypedCurrentValue() + Me.LargeChange, True)
                End If
            Case Keys.PageDown
                e.Handled = True
                If e.Shift OrElse e.Control OrElse e.Alt Then
                    UpdateValue(Me.MinValue, True)
                Else
                    UpdateValue(GetTypedCurrentValue() - Me.LargeChange, True)
                End If
        End Select
    End Sub

    Private Sub txtValueDisplay_KeyUp(sender As Object, e As KeyEventArgs) Handles txtValueDisplay.KeyUp
        Select Case e.KeyCode
            ' Raised on key release so the Enter press itself has already been handled by the text
            ' box.
            Case Keys.Enter
                e.Handled = True
                RaiseEvent eExNumUpDown_Enter(Me)
        End Select
    End Sub

    ''' <summary>
    ''' Runs again for each Text assignment below. The early comparison stops the loop once the text
    ''' equals CurrentValue.
    ''' </summary>
    Private Sub txtValueDisplay_TextChanged(sender As Object, e As EventArgs) Handles txtValueDisplay.TextChanged
        If Not String.Equals(Me.CurrentValue.ToString, Me.txtValueDisplay.Text) Then
            ' An empty box or a lone "-" is left alone so the user can finish typing.
            ' GetTypedCurrentValue then treats it as DefaultValue.
            If Not String.IsNullOrEmpty(Me.txtValueDisplay.Text) AndAlso Me.txtValueDisplay.Text <> "-" Then
                ' Handle any extra minus signs, allow only one; minus can only be the first char
                Dim extraMinuses As MatchCollection = CST_RegEx_ExtraMinusSigns.Matches(Me.txtValueDisplay.Text)
                If extraMinuses.Count > 0 Then
                    If Me.txtValueDisplay.Text.Substring(0, 1) = "-" Then
                        If extraMinuses.Count > 1 Then
                            ' A leading minus with more signs after it: the text is rebuilt with
                            ' one leading minus and the method returns. The resulting TextChanged
                            ' call parses the cleaned text, for example "-1-2" becoming "-12".
                            Me.txtValueDisplay.Text = "-" & Me.txtValueDisplay.Text.Replace("-", "")
                            Return
                        End If
                    Else
                        ' A minus that is not first: all minus signs are removed. For example,
                        ' "12-" becomes "12" and is parsed on the re-entered call.
                        Me.txtValueDisplay.Text = Me.txtValueDisplay.Text.Replace("-", "")
                        Return
                    End If
                End If

                ' Text that is not a plain optional-minus integer, such as pasted "12a", is left
                ' as it is and the value does not change.
                Dim possibleValue As Match = CST_RegEx_ValidateInteger.Match(Me.txtValueDisplay.Text)
                If possibleValue.Success Then
                    Dim sValue As Integer
                    ' TryParse fails on digits beyond the Integer range, for example
                    ' "99999999999", and the text reverts to the current value.
                    If Integer.TryParse(possibleValue.Value, sValue) Then
                        If Not sValue = Me.CurrentValue Then
                            UpdateValue(sValue, False)
                        End If
                    Else
                        Me.txtValueDisplay.Text = Me.CurrentValue.ToString
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns DefaultValue only when the box is empty or holds just "-", because CurrentValue then
    ''' no longer matches what is shown. With default 10 and current 50, clearing the box and
    ''' pressing Up gives 11 when SmallChange is 1.
    ''' </summary>
    Private Function GetTypedCurrentValue() As Integer
        If String.IsNullOrEmpty(Me.txtValueDisplay.Text) OrElse Me.txtValueDisplay.Text = "-" Then
            Return Me.DefaultValue
        Else
            Return Me.CurrentValue
        End If
    End Function


    ''' <summary>
    ''' Produces text such as "Disp :: Size :: 0 &lt;= 42[10] &lt;= 100; small=1; large=5;". The
    ''' first field is the text of the lblDisplayText label.
    ''' </summary>
    Public Function ToString() As String
        Return String.Format("Disp :: {0} :: {1} <= {2}[{3}] <= {4}; small={5}; large={6};",
                             Me.lblDisplayText.Text, Me.MinValue, Me.CurrentValue, Me.DefaultValue, Me.MaxValue, Me.SmallChange, Me.LargeChange)
    End Function
End Class
