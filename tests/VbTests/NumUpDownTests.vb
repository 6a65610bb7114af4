Imports QuataNex
Imports Xunit

Public Class NumUpDownTests

    ''' <summary>
    ''' Tests reach the inner numeric control as the first cExtendedNumUpDown child of the box, and
    ''' reach its text box the same way; First() throws if there is none.
    ''' </summary>
    Private Shared Function Inner(Box As cControlBox) As cExtendedNumUpDown
        Return Box.Controls.OfType(Of cExtendedNumUpDown)().First()
    End Function
    Private Shared Function Text(Box As cControlBox) As TextBox
        Return Inner(Box).Controls.OfType(Of TextBox)().First()
    End Function
    ''' <summary>
    ''' KeyData may carry modifiers, so Shift combinations go through the same OnKeyDown call as
    ''' plain keys.
    ''' </summary>
    Private Shared Sub Key(Box As cControlBox, KeyData As Keys)
        Raise(Text(Box), "OnKeyDown", New KeyEventArgs(KeyData))
    End Sub

    <Fact>
    Public Sub RegionsStepAndHostCanHandleTheClick()
        ' As the assertions below bear out, the arguments act as start value 50, range 0 to 100,
        ' small step 1 and large step 10.
        Dim Box As New cControlBox(50, 0, 100, 1, 10)
        Using Host(Box)
            Dim Changes As New List(Of cExtendedNumUpDown.ExNumUpDownValueChangeEventArgs)
            AddHandler Box.eMainControl_ValueChange, Sub(s, e) Changes.Add(e)
            ' A click near the top (Y 5) steps up by the small step, from 50 to 51; a click at Y
            ' 25 steps down, so two such clicks give 50 and then 49.
            Click(Inner(Box), Y:=5)
            Assert.Equal(51, Box.CurrentValueINT())
            Click(Inner(Box), Y:=25)
            Click(Inner(Box), Y:=25)
            Assert.Equal(49, Box.CurrentValueINT())
            ' Each click raises one change, and the third one records the step from 50 to 49.
            Assert.Equal(3, Changes.Count)
            Assert.Equal(50, Changes(2).OldValue)
            Assert.Equal(49, Changes(2).NewValue)

            ' Setting Handled in the ClickUp handler cancels the step itself, so the upper click
            ' leaves the value at 49.
            AddHandler Box.eMainControl_ClickUp, Sub(s, e) e.Handled = True
            Click(Inner(Box), Y:=5)
            Assert.Equal(49, Box.CurrentValueINT())

            ' UpdateNumValue clamps rather than rejects: 500 becomes the maximum 100 and -5
            ' becomes the minimum 0, and the text box shows the clamped value.
            Box.UpdateNumValue(500)
            Assert.Equal(100, Box.CurrentValueINT())
            Box.UpdateNumValue(-5)
            Assert.Equal(0, Box.CurrentValueINT())
            Assert.Equal("0", Text(Box).Text)
        End Using
    End Sub

    <Fact>
    Public Sub TypedTextKeysAndWheel()
        Dim Box As New cControlBox(0, -100, 100, 1, 10)
        Using Host(Box)
            ' Here the start is 0, the range is -100 to 100 and the steps are 1 and 10; typing
            ' past the maximum rewrites the text to 100.
            Text(Box).Text = "150"
            Assert.Equal("100", Text(Box).Text)
            Assert.Equal(100, Box.CurrentValueINT())
            ' A minus sign survives only in front: the inner one of -1-2 is dropped to give -12,
            ' and the trailing one of 12- is dropped as well.
            Text(Box).Text = "-1-2"
            Assert.Equal("-12", Text(Box).Text)
            Assert.Equal(-12, Box.CurrentValueINT())
            Text(Box).Text = "12-"
            Assert.Equal("12", Text(Box).Text)
            Assert.Equal(12, Box.CurrentValueINT())

            ' Up and Down step by 1 (12, 13, 12, 11), PageUp and PageDown by 10 (21, 11), and with
            ' Shift they jump to the bounds 100 and -100.
            Key(Box, Keys.Up)
            Assert.Equal(13, Box.CurrentValueINT())
            Key(Box, Keys.Down)
            Key(Box, Keys.Down)
            Assert.Equal(11, Box.CurrentValueINT())
            Key(Box, Keys.PageUp)
            Assert.Equal(21, Box.CurrentValueINT())
            Key(Box, Keys.PageDown)
            Assert.Equal(11, Box.CurrentValueINT())
            Key(Box, Keys.PageUp Or Keys.Shift)
            Assert.Equal(100, Box.CurrentValueINT())
            Key(Box, Keys.PageDown Or Keys.Shift)
            Assert.Equal(-100, Box.CurrentValueINT())

            ' Mono hands one notch to the focused text box and to the panel as well: it steps once.
            Assert.True(Text(Box).Focused)
            ' With the text box focused, the two 240-delta events together move the value by 20,
            ' from -100 to -80.
            Raise(Text(Box), "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 240))
            Raise(Inner(Box), "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 240))
            Assert.Equal(-80, Box.CurrentValueINT())
            ' Focusing another text box on the same form takes focus away from the box's own text
            ' box; a single 120 notch on the panel then moves the value by 1, to -79.
            Dim Other As New TextBox
            Box.FindForm().Controls.Add(Other)
            Assert.True(Other.Focus())
            Raise(Inner(Box), "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 120))
            Assert.Equal(-79, Box.CurrentValueINT())
        End Using
    End Sub

    <Fact>
    Public Sub HoldingUpRepeatsSmallThenLargeUntilRelease()
        Dim Box As New cControlBox(0, 0, 1000, 1, 10)
        Using Host(Box)
            ' Pressing at Y 5 without releasing holds the upper region down, which starts the
            ' repeat.
            Press(Inner(Box), Y:=5)
            ' Ticks 1 to 9 step by SmallChange, tick 10 by LargeChange.
            Assert.True(PumpUntil(Function() Box.CurrentValueINT() >= 19))
            ' 19 is nine small steps plus one large step; the Mod 10 check would fail for 20, a
            ' value that small steps alone would reach.
            Assert.Equal(9, Box.CurrentValueINT() Mod 10)
            Release(Inner(Box), Y:=5)
            Dim Released As Integer = Box.CurrentValueINT()
            ' The condition is never true, so this call only pumps messages for 400 ms; any repeat
            ' tick still running after the release would change the value.
            PumpUntil(Function() False, 400)
            Assert.Equal(Released, Box.CurrentValueINT())
        End Using
    End Sub

    <Fact>
    Public Sub StatusChangesColoursAndDisablingHidesTheText()
        Dim Box As New cControlBox(5, 0, 10, 1, 2)
        Using Host(Box)
            ' Each status sets the inner panel's CurrentStatus and paints the text box background
            ' in that status's colour from cExtendedPanel, while the text colour stays
            ' ControlFontColor.
            Box.UpdateStatus(cExtendedPanel.ImageGroup.Changed)
            Assert.Equal(cExtendedPanel.ImageGroup.Changed, Inner(Box).CurrentStatus)
            Assert.Equal(cExtendedPanel.RColorTextBg_Changed, Text(Box).BackColor)
            Box.UpdateStatus(cExtendedPanel.ImageGroup.ResetNeeded)
            Assert.Equal(cExtendedPanel.ImageGroup.ResetNeeded, Inner(Box).CurrentStatus)
            Assert.Equal(cExtendedPanel.RColorTextBg_ResetNeeded, Text(Box).BackColor)
            Assert.Equal(cExtendedPanel.ControlFontColor, Text(Box).ForeColor)

            ' Disabling is reported through IsEnabled and also hides the text box.
            Box.UpdateEnable(False)
            Assert.False(Box.IsEnabled())
            Assert.False(Text(Box).Visible)
        End Using
    End Sub

End Class

Public Class MessageBoxTests

    ''' <summary>
    ''' AnswerWhenShown gets the same title that MessageBoxShow then shows, and the result is
    ''' returned while its Using scope is still open.
    ''' </summary>
    Private Shared Function Answer(Buttons As frmMessageBox.eButtons, Act As Action(Of Form)) As frmMessageBox.eResult
        Using AnswerWhenShown("Title", Act)
            Return frmMessageBox.MessageBoxShow("Title", "Message", Buttons)
        End Using
    End Function

    ''' <summary>Presses KeyCode in the box; a box the key did not answer is closed unanswered.</summary>
    Private Shared Function KeyDown(KeyCode As Keys) As Action(Of Form)
        Return Sub(f)
                   Raise(f, "OnKeyDown", New KeyEventArgs(KeyCode))
                   If f.Visible Then f.Close()
               End Sub
    End Function

    <Fact>
    Public Sub EachLayoutAnswersItsButtonsAndKeys()
        ' Each case is a button layout, an action on the shown box and the expected result. Escape
        ' answers OK in the OK-only layout but Cancel in CancelNoYes, Enter answers OK in
        ' CancelOK, and Y and N pick Yes and No.
        Dim Cases = {
            Tuple.Create(frmMessageBox.eButtons.OK, ClickOn("OK"), frmMessageBox.eResult.OK),
            Tuple.Create(frmMessageBox.eButtons.OK, KeyDown(Keys.Escape), frmMessageBox.eResult.OK),
            Tuple.Create(frmMessageBox.eButtons.CancelOK, ClickOn("Cancel"), frmMessageBox.eResult.Cancel),
            Tuple.Create(frmMessageBox.eButtons.CancelOK, KeyDown(Keys.Enter), frmMessageBox.eResult.OK),
            Tuple.Create(frmMessageBox.eButtons.NoYes, ClickOn("No"), frmMessageBox.eResult.No),
            Tuple.Create(frmMessageBox.eButtons.NoYes, KeyDown(Keys.Y), frmMessageBox.eResult.Yes),
            Tuple.Create(frmMessageBox.eButtons.CancelNoYes, ClickOn("Yes"), frmMessageBox.eResult.Yes),
            Tuple.Create(frmMessageBox.eButtons.CancelNoYes, KeyDown(Keys.N), frmMessageBox.eResult.No),
            Tuple.Create(frmMessageBox.eButtons.CancelNoYes, KeyDown(Keys.Escape), frmMessageBox.eResult.Cancel),
            Tuple.Create(frmMessageBox.eButtons.CancelNoYes, CType(Sub(f As Form) f.Close(), Action(Of Form)), frmMessageBox.eResult.DialogClosed),
            Tuple.Create(frmMessageBox.eButtons.CancelNoYes, CType(Sub(f As Form)
                                                                       ' The release of the Enter that opened the box answers nothing.
                                                                       Raise(f, "OnKeyUp", New KeyEventArgs(Keys.Enter))
                                                                       ' The Enter release leaves the box open, so this
                                                                       ' Close gives DialogClosed, the same as a plain
                                                                       ' close.
                                                                       f.Close()
                                                                   End Sub, Action(Of Form)), frmMessageBox.eResult.DialogClosed)}
        For Each c In Cases
            Assert.Equal(c.Item3, Answer(c.Item1, c.Item2))
        Next
    End Sub

End Class

Public Class SkinImageTests

    <Fact>
    Public Sub ReplaceColorMapsKeysAndKeysOutTransparent()
        ' The three pixels are two key colours to be mapped and one pixel in the transparent
        ' colour that is passed last.
        Dim Source As New Bitmap(3, 1)
        Source.SetPixel(0, 0, cExtendedPanel.ColorShadow)
        Source.SetPixel(1, 0, cExtendedPanel.ColorTextBg)
        Source.SetPixel(2, 0, Color.FromArgb(254, 0, 254))

        Dim Result As Bitmap = cExtendedPanel.ReplaceColor(Source, {cExtendedPanel.ColorShadow, cExtendedPanel.ColorTextBg}, {Color.Red, Color.Blue}, Color.FromArgb(254, 0, 254))

        ' Colours map by index, the first key to Red and the second to Blue, and the transparent
        ' colour comes out with alpha 0.
        Assert.Equal(Color.Red.ToArgb(), Result.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Result.GetPixel(1, 0).ToArgb())
        Assert.Equal(0, Result.GetPixel(2, 0).A)
    End Sub

    <Fact>
    Public Sub ReformImageKeepsCornersUnscaled()
        Dim Source As New Bitmap(20, 10)
        Using g = Graphics.FromImage(Source)
            g.Clear(Color.Gray)
        End Using
        Source.SetPixel(0, 0, Color.Red)
        Source.SetPixel(19, 9, Color.Blue)
        Source.SetPixel(3, 3, Color.Green)

        ' A 20 by 10 image is stretched to 60 by 30 with 4 by 4 corners: (0,0) and (3,3) lie in
        ' the top-left corner and keep their place, (19,9) moves to (59,29) at the same offset
        ' from the bottom-right, and (30,15) falls in the stretched gray middle.
        Dim Result As Bitmap = cExtendedPanel.ReformImage(Source, New Size(60, 30), New Size(4, 4), New Size(4, 4))

        Assert.Equal(New Size(60, 30), Result.Size)
        Assert.Equal(Color.Red.ToArgb(), Result.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.Green.ToArgb(), Result.GetPixel(3, 3).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Result.GetPixel(59, 29).ToArgb())
        Assert.Equal(Color.Gray.ToArgb(), Result.GetPixel(30, 15).ToArgb())
    End Sub

End Class
