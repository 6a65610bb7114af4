Imports QuataNex
Imports Xunit

''' <summary>
''' Each test hosts its boxes on a form and drives them through the inner skinned panel, or through
''' its label when the box has one.
''' </summary>
Public Class ControlBoxTests

    ''' <summary>The skinned control inside a box, and the surface that takes its mouse input.</summary>
    Private Shared Function Inner(Box As cControlBox) As cExtendedPanel
        Return Box.Controls.OfType(Of cExtendedPanel)().First()
    End Function
    Private Shared Function Surface(Box As cControlBox) As Control
        Dim Panel = Inner(Box)
        If Panel.HasLabel Then Return Panel.Controls.OfType(Of Label)().First()
        Return Panel
    End Function

    <Fact>
    Public Sub ButtonClicksAndTextUpdates()
        Dim Plain As New cControlBox("Go")
        Dim Labelled As New cControlBox("Run", "Motor")
        Using Host(Plain, Labelled)
            For Each Box In {Plain, Labelled}
                Dim Clicks As New List(Of cExtendedPanel.ExPanelMouseEventArgs)
                Dim Senders As New List(Of Object)
                AddHandler Box.eMainControl_Click, Sub(s, e)
                                                       Clicks.Add(e)
                                                       Senders.Add(s)
                                                   End Sub
                Click(Surface(Box))
                Assert.Single(Clicks)
                ' A real click on the surface reports region 1.
                Assert.Equal(1, Clicks(0).RegionID)

                ' UpdateGenerateClick raises the same event from code: left button, no region, and
                ' the inner panel rather than the box as sender.
                Box.UpdateGenerateClick()
                Assert.Equal(2, Clicks.Count)
                Assert.Equal(MouseButtons.Left, Clicks(1).Button)
                Assert.Equal(cExtendedPanel.CST_NoRegionSelected.ID, Clicks(1).RegionID)
                Assert.Same(Inner(Box), Senders(1))

                Box.UpdateText("Stop")
                Assert.Equal("Stop", Box.DisplayText())
                ' A button has no value: the Integer reading is the no-value marker.
                Assert.Equal(Integer.MinValue, Box.CurrentValueINT())
            Next
            Labelled.UpdateOptionalLabel("Pump")
            Assert.Equal("Pump", Labelled.OptionalLabelText)
        End Using
    End Sub

    Private Shared Function Rows() As LinkedList(Of cExtendedComboBox.sDataRow)
        ' Two rows carry a number, and the third carries only its text, which serves the no-number
        ' cases below.
        Return New LinkedList(Of cExtendedComboBox.sDataRow)({
            New cExtendedComboBox.sDataRow("Ten", 10),
            New cExtendedComboBox.sDataRow("Twenty", 20),
            New cExtendedComboBox.sDataRow("Plain")})
    End Function

    <Fact>
    Public Sub ComboSelectsByTextValueIndexAndMenu()
        Dim Plain As New cControlBox(Rows(), DefaultIndex:=1)
        Dim White As New cControlBox(Rows(), WhiteTextBox:=True)
        Dim Labelled As New cControlBox(Rows(), "Range", DefaultIndex:=2)
        Using Host(Plain, White, Labelled)
            ' DefaultIndex 1 selects Twenty, and CurrentValue gives its number as text. Without
            ' DefaultIndex the first row is selected.
            Assert.Equal(1, Plain.CurrentIndex())
            Assert.Equal("20", Plain.CurrentValue())
            Assert.Equal("Twenty", Plain.DisplayText())
            Assert.Equal(0, White.CurrentIndex())
            ' For the row with no number, CurrentValue falls back to the row's text and
            ' CurrentValueINT to the no-value marker.
            Assert.Equal("Plain", Labelled.CurrentValue())
            Assert.Equal(Integer.MinValue, Labelled.CurrentValueINT())

            Dim Changes As New List(Of cExtendedComboBox.SelectionChangeEventArgs)
            AddHandler Plain.eMainControl_SelectionChange, Sub(s, e) Changes.Add(e)
            ' UpdateSelection finds a row by text when given a String, by number when given an
            ' Integer, and by position when DirectIndex is True.
            Assert.True(Plain.UpdateSelection("Ten"))
            Assert.Equal(10, Plain.CurrentValueINT())
            Assert.True(Plain.UpdateSelection(20))
            Assert.Equal(1, Plain.CurrentIndex())
            Assert.True(Plain.UpdateSelection(2, DirectIndex:=True))
            Assert.Equal("Plain", Plain.DisplayText())
            ' An unknown text returns False and leaves the selection on row 2.
            Assert.False(Plain.UpdateSelection("Missing"))
            Assert.Equal(2, Plain.CurrentIndex())
            Assert.Equal(4, Changes.Count)

            ' A click on a menu item selects its row.
            Dim Menu As ContextMenuStrip = GetField(Inner(Plain), "_cmnuList")
            Changes.Clear()
            Raise(Menu, "OnItemClicked", New ToolStripItemClickedEventArgs(Menu.Items(0)))
            Assert.Equal(0, Plain.CurrentIndex())
            Assert.Equal("10", Plain.CurrentValue())
            ' The menu click raises exactly one selection change, carrying the new index.
            Assert.Single(Changes)
            Assert.Equal(0, Changes(0).Index)

            ' UpdateContextMenu replaces the rows with text-only ones and selects the first,
            ' unless a text to select is passed.
            White.UpdateContextMenu(New LinkedList(Of String)({"a", "b", "c"}))
            Assert.Equal(3, White.CurrentCountItems())
            Assert.Equal("a", White.DisplayText())
            White.UpdateContextMenu(New LinkedList(Of String)({"x", "y"}), "y")
            Assert.Equal(1, White.CurrentIndex())
            ' As with Plain's third row, a text-only row's value is its own text.
            Assert.Equal("y", White.CurrentValue())
        End Using
    End Sub

    <Fact>
    Public Sub ComboOpeningCanBeCancelledAndDisablingBlanksText()
        Dim Box As New cControlBox(Rows())
        Dim Keeps As New cControlBox(Rows(), nvComboKeepText:=True)
        Using Host(Box, Keeps)
            Dim Menu As ContextMenuStrip = GetField(Inner(Box), "_cmnuList")
            Dim Asked As Integer = 0
            AddHandler Box.eMainControl_ListBeforeOpen, Sub(s, e)
                                                            Asked += 1
                                                            e.Cancel = True
                                                        End Sub
            ' The click asks before opening the list. The handler cancels, so the menu stays
            ' hidden.
            Click(Surface(Box))
            ' DoEvents first runs any queued window messages, so a menu opened through them would
            ' already be visible.
            Application.DoEvents()
            Assert.Equal(1, Asked)
            Assert.False(Menu.Visible)

            Box.UpdateEnable(False)
            Assert.False(Box.IsEnabled())
            ' Disabling blanks the shown text, and enabling brings back the selected row's text.
            Assert.Equal("", Box.DisplayText())
            Box.UpdateEnable(True)
            Assert.Equal("Ten", Box.DisplayText())
            Keeps.UpdateEnable(False)
            ' With nvComboKeepText the text stays while the box is disabled.
            Assert.Equal("Ten", Keeps.DisplayText())
        End Using
    End Sub

    <Fact>
    Public Sub CheckboxTogglesOnLeftClickOnly()
        Dim Box As New cControlBox(True, "Record")
        Dim Unchecked As New cControlBox(False, "Off", "Label")
        Using Host(Box, Unchecked)
            Assert.True(Box.CurrentValueBool())
            Assert.False(Unchecked.CurrentValueBool())
            Dim Changes As New List(Of cExtendedCheckbox.ExCheckboxValueChangeEventArgs)
            AddHandler Box.eMainControl_CheckChange, Sub(s, e) Changes.Add(e)

            ' A left click unchecks the box and raises one change from True to False. The inner
            ' panel shows the Standard images when unchecked and AlternateStandard when checked.
            Click(Surface(Box))
            Assert.False(Box.CurrentValueBool())
            Assert.Single(Changes)
            Assert.True(Changes(0).OldValue)
            Assert.False(Changes(0).NewValue)
            Assert.Equal(cExtendedPanel.ImageGroup.Standard, Inner(Box).CurrentStatus)

            ' A right click neither toggles the box nor raises an event.
            Click(Surface(Box), MouseButtons.Right)
            Assert.False(Box.CurrentValueBool())
            Assert.Single(Changes)

            Click(Surface(Box))
            Assert.True(Box.CurrentValueBool())
            Assert.Equal(cExtendedPanel.ImageGroup.AlternateStandard, Inner(Box).CurrentStatus)
        End Using
    End Sub

End Class
