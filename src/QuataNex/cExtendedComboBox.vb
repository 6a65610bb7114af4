' Implements a drop-down selector on top of the extended panel: a left click on the display label
' shows a context menu whose items mirror ListItems, and each item's Tag holds its sDataRow. The
' selection lives in _CurrentValue and _CurrentIndex. Menu clicks, both
' UpdateContextMenu_Selection overloads and UpdateContextMenu set these, call UpdateText, and in
' most paths raise eExCombo_SelectionChange. UpdateContextMenu rebuilds the menu and must run
' before any index-based selection, because those paths read the Tag of the menu item at that
' index. Opening and closing the menu are forwarded as a cancellable before-open event and an
' after-close event that carry the current selection.
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>Class for handling all ComboBox entires.</summary>
Public Class cExtendedComboBox
    Inherits cExtendedPanel

#Region "Constants"

    ''' <summary>
    ''' Placeholder text and index used when nothing valid is selected; -1 is the lower bound that
    ''' every index check compares against.
    ''' </summary>
    Public Const CST_ComboInvalidSelection As String = "N/A"
    Public Const CST_ComboInvalidIndex As Integer = -1

#End Region

#Region "Events"
    Public Event eExCombo_SelectionChange(sender As Object, e As SelectionChangeEventArgs)
    Public Event eExCombo_ListBeforeOpen(sender As Object, e As OpenEventArgs)
    Public Event eExCombo_ListAfterClose(sender As Object, e As CloseEventArgs)
#End Region

#Region "Structures and Enums"
    ''' <summary>
    ''' One list entry: display text plus an integer key, an object, or neither. InternalValueType
    ''' records which constructor ran, so consumers know which field holds meaning.
    ''' </summary>
    Public Structure sDataRow

        Public Enum eInternalValueType As Integer
            TypeNone = 0
            TypeInteger = 1
            TypeObject = 2
        End Enum

        Public Sub New(mValueDisplay As String)
            ' The parameterless call first sets every field to its default, so here ValueInternal
            ' is 0 and ValueData is Nothing.
            Me.New()

            ValueDisplay = ValidateString(mValueDisplay)
            _InternalValueType = eInternalValueType.TypeNone
        End Sub

        Public Sub New(mValueDisplay As String, mValueInternal As Integer)
            Me.New()

            ValueDisplay = ValidateString(mValueDisplay)
            ValueInternal = mValueInternal
            _InternalValueType = eInternalValueType.TypeInteger
        End Sub

        ''' <summary>
        ''' Although mValueData is ByRef, it is only read; the row keeps the same object reference,
        ''' so later changes to that object show through the row.
        ''' </summary>
        Public Sub New(mValueDisplay As String, ByRef mValueData As Object)
            Me.New()

            ValueDisplay = ValidateString(mValueDisplay)
            ValueData = mValueData
            _InternalValueType = eInternalValueType.TypeObject
        End Sub

        Public ValueDisplay As String
        Public ValueInternal As Integer
        Public ValueData As Object

        Private _InternalValueType As eInternalValueType
        Public ReadOnly Property InternalValueType As eInternalValueType
            Get
                Return _InternalValueType
            End Get
        End Property

        ''' <summary>
        ''' Object rows print only the runtime type of ValueData, or nothing in that slot when it is
        ''' Nothing; e.g. display "Apple" with an integer of 4 gives "Val :: Apple; 4;".
        ''' </summary>
        Public Overrides Function ToString() As String

            If InternalValueType = eInternalValueType.TypeInteger Then
                Return String.Format("Val :: {0}; {1};", ValueDisplay, ValueInternal)
            ElseIf InternalValueType = eInternalValueType.TypeObject Then
                Return String.Format("Val :: {0}; {1};", ValueDisplay, ValueData?.GetType)
            End If

            Return String.Format("Val :: {0};", ValueDisplay)
        End Function

        ''' <summary>
        ''' Null, empty or whitespace-only text becomes "[Undefined]", so a row's display text is
        ''' never blank; e.g. "  " yields "[Undefined]".
        ''' </summary>
        Private Shared Function ValidateString(Value As String) As String

            If String.IsNullOrWhiteSpace(Value) Then
                Return "[Undefined]"
            End If

            Return Value

        End Function

    End Structure

#End Region

#Region "Argument Classes"
    Public Class SelectionChangeEventArgs
        Inherits EventArgs

        Public ReadOnly Property Value As sDataRow
        Public ReadOnly Property Index As Integer

        Public Sub New(mValue As sDataRow, mIndex As Integer)
            Value = mValue
            Index = mIndex
        End Sub

    End Class


    Public Class OpenEventArgs
        Inherits CancelEventArgs

        ''' <summary>
        ''' Shared argument holding the N/A row and index -1, for callers that need an open argument
        ''' with no selection.
        ''' </summary>
        Private Shared _OpenEventArgs_Emtpy As New OpenEventArgs(New sDataRow(CST_ComboInvalidSelection), CST_ComboInvalidIndex)
        Public Shared ReadOnly Property OpenEventArgs_Emtpy As OpenEventArgs
            Get
                Return _OpenEventArgs_Emtpy
            End Get
        End Property

        Public ReadOnly Property Value As sDataRow
        Public ReadOnly Property Index As Integer

        Public Sub New(mValue As sDataRow, mIndex As Integer)
            Value = mValue
            Index = mIndex
        End Sub

        ''' <summary>
        ''' For callers that have no index; Index is set to -1.
        ''' </summary>
        Public Sub New(ComboValue As sDataRow)
            Value = ComboValue
            Index = CST_ComboInvalidIndex
        End Sub

    End Class

    ''' <summary>
    ''' Carries the menu's close reason together with the selection as it stands when the menu
    ''' closes.
    ''' </summary>
    Public Class CloseEventArgs
        Inherits ToolStripDropDownClosedEventArgs

        Public ReadOnly Property Value As sDataRow
        Public ReadOnly Property Index As Integer

        Public Sub New(mValue As sDataRow, mIndex As Integer, mReason As ToolStripDropDownCloseReason)
            MyBase.New(mReason)

            Value = mValue
            Index = mIndex
        End Sub

    End Class
#End Region

    ''' <summary>
    ''' Rows the menu was last built from. UpdateContextMenu replaces the whole list, so position N
    ''' here matches menu item N.
    ''' </summary>
    Public ReadOnly Property ListItems As New LinkedList(Of sDataRow)
    Private WithEvents cmnuList As New ContextMenuStrip ' context menu delcared separaterly in order to sync up subs with WithEvents

    ''' <summary>
    ''' Index selected when the control is built; only the constructor assigns it.
    ''' </summary>
    Public ReadOnly Property DefaultIndex As Integer = 0
    Private _CurrentValue As New sDataRow
    Public ReadOnly Property CurrentValue As sDataRow
        Get
            Return _CurrentValue
        End Get
    End Property
    ''' <summary>
    ''' -1 until the constructor's UpdateContextMenu call picks an entry.
    ''' </summary>
    Private _CurrentIndex As Integer = -1
    Public ReadOnly Property CurrentIndex As Integer
        Get
            Return _CurrentIndex
        End Get
    End Property

    ''' <summary>
    ''' Matches UpdateContextMenu's signature so that the call can be marshalled through Invoke to
    ''' the thread that owns the menu.
    ''' </summary>
    Public Delegate Sub DELEGATE_UpdateContextMenu(mListItems As LinkedList(Of cExtendedComboBox.sDataRow), SelectFirst As Boolean, SelectionText As String, SelectionIndex As Integer)

    ' Context menu will be displayed at the location defined by the ContextMenuLocation variable
    Private ContextMenuLocation As Point

    ''' <summary>
    ''' The base panel gets empty text; the visible text comes from the default selection made at
    ''' the end of the constructor.
    ''' </summary>
    Public Sub New(ByVal mListItems As LinkedList(Of sDataRow), ByVal mImageAtRest As Image, ByVal mImageHighlight As Image, ByVal mImageRegionPressedPair As LinkedList(Of cImageRegionPair), ByVal mImageDisabled As Image, ByVal mHighlight As Color, Optional ByVal mShadowOpacity As Integer = CST_Default_Shadow_Opacity, Optional ByVal WhiteTextBox As Boolean = False,
                   Optional ByVal mDefaultIndex As Integer = 0,
                   Optional ByRef mOwner As cControlBox = Nothing,
                   Optional ByVal mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard)
        MyBase.New(mImageAtRest, mImageHighlight, mImageRegionPressedPair, mImageDisabled, mHighlight, mShadowOpacity, "", WhiteTextBox, mOwner, Nothing, Nothing, Nothing, Nothing, mSize, cControlBox.eTextSize.Normal, ContentAlignment.MiddleLeft)

        ' By default the size is Standard (but we should not assume this will always be the case, so we set this manually)
        Select Case mSize
            Case cControlBox.eControlBoxSize.Standard
                MyBase.Size = cControlBox.DefaultSize_ComboBox
            Case cControlBox.eControlBoxSize.x2
                MyBase.Size = cControlBox.DefaultSize_ComboBox_X2
            Case cControlBox.eControlBoxSize.x3
                MyBase.Size = cControlBox.DefaultSize_ComboBox_X3
            Case cControlBox.eControlBoxSize.x4
                MyBase.Size = cControlBox.DefaultSize_ComboBox_X4
            Case Else
                MyBase.Size = cControlBox.DefaultSize_ComboBox
        End Select


        _DefaultIndex = mDefaultIndex

        ' Setting the Context Menu Options
        cmnuList.BackColor = MenuBackColor
        cmnuList.ForeColor = ControlFontColor
        cmnuList.Font = ControlFont
        cmnuList.ShowImageMargin = False

        ' Offset from lblDisplayText's top-left corner, so the menu opens two pixels above the
        ' label's bottom edge.
        ContextMenuLocation = New Point(0, lblDisplayText.Height - 2)

        ' Builds the menu with no selection text, so DefaultIndex decides the selection. A value
        ' of 0 or more is clamped to the last entry and selected without an event. A negative
        ' value falls through to the first entry and raises the selection-change event.
        UpdateContextMenu(mListItems, True, "", DefaultIndex)
    End Sub

    Private Sub cExtendedComboBox_eExtendedPanel_Click(sender As Object, e As ExPanelMouseEventArgs) Handles Me.eExtendedPanel_Click
        ' Only the left button opens the menu; other buttons do nothing.
        Select Case e.Button()
            Case MouseButtons.Left
                If cmnuList IsNot Nothing Then
                    cmnuList.Show(lblDisplayText, ContextMenuLocation)
                End If
        End Select
    End Sub

#Region "Context Menu Events"

    Private Sub cmnuList_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles cmnuList.ItemClicked
        ' The check compares text, so picking a different row that shows the same text as the
        ' current one raises nothing. When text differs, the row comes from the item's Tag and the
        ' index from its menu position, which follows ListItems order.
        If Not Equals(e.ClickedItem.Text, CurrentValue.ValueDisplay) Then
            _CurrentValue = DirectCast(e.ClickedItem.Tag, sDataRow)
            _CurrentIndex = cmnuList.Items.IndexOf(e.ClickedItem)
            UpdateText(CurrentValue.ValueDisplay)
            RaiseEvent eExCombo_SelectionChange(Me, New SelectionChangeEventArgs(CurrentValue, CurrentIndex))
        End If
    End Sub

    Private Sub cmnuList_Opening(sender As Object, e As CancelEventArgs) Handles cmnuList.Opening
        Dim OpenEventArgs As New OpenEventArgs(CurrentValue, CurrentIndex)

        ' Subscribers cancel opening by setting Cancel on the forwarded argument; that flag is
        ' copied back to the menu's own argument after the event returns.
        RaiseEvent eExCombo_ListBeforeOpen(Me, OpenEventArgs)

        e.Cancel = OpenEventArgs.Cancel
    End Sub

    Private Sub cmnuList_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles cmnuList.Closed
        RaiseEvent eExCombo_ListAfterClose(Me, New CloseEventArgs(CurrentValue, CurrentIndex, e.CloseReason))
    End Sub

#End Region

    ''' <summary>
    ''' Selects by index when SelectionIndex is 0 or more. Otherwise it selects by exact,
    ''' case-sensitive display text, taking the first matching row. An out-of-range index or
    ''' unmatched text leaves the selection unchanged and returns False. The selection-change event
    ''' is still raised in every case with the current values. E.g. with three items, index 5 fails,
    ''' while index -1 with text "B" searches by text.
    ''' </summary>
    Public Function UpdateContextMenu_Selection(SelectionText As String, Optional SelectionIndex As Integer = CST_ComboInvalidIndex) As Boolean

        Dim Success As Boolean = False

        If SelectionIndex > CST_ComboInvalidIndex Then
            ' The outer test already excludes negatives, so only the upper bound matters here.
            If SelectionIndex >= 0 AndAlso SelectionIndex <= (ListItems.Count - 1) Then
                ' If the Selection Index is Valid (Zero or greater and within bounds of the Combobox)
                _CurrentIndex = SelectionIndex
                ' The row is read from the menu item's Tag, which relies on the menu having been
                ' built from the current ListItems.
                _CurrentValue = DirectCast(cmnuList.Items(CurrentIndex).Tag, sDataRow)
                UpdateText(CurrentValue.ValueDisplay)
                Success = True
            End If
        Else

            Dim cItem As Integer = 0

            For Each mItem In ListItems
                ' If the Selection Text is provided, loop through entries until a match is uncovered.
                If String.Equals(mItem.ValueDisplay, SelectionText) Then
                    _CurrentValue = mItem
                    _CurrentIndex = cItem
                    UpdateText(CurrentValue.ValueDisplay)
                    Success = True
                    Exit For
                End If
                cItem += 1
            Next

        End If

        RaiseEvent eExCombo_SelectionChange(Me, New SelectionChangeEventArgs(CurrentValue, CurrentIndex))

        Return Success

    End Function

    ''' <summary>
    ''' With DirectIndex the value is a zero-based position in ListItems; otherwise it is matched
    ''' against ValueInternal, taking the first row with that key. Rows built without an integer
    ''' hold ValueInternal 0, so a search for 0 can land on them. As in the text overload, the event
    ''' fires even when nothing matched.
    ''' </summary>
    Public Function UpdateContextMenu_Selection(SelectionValue As Integer, Optional DirectIndex As Boolean = False) As Boolean

        Dim Success As Boolean = False

        Dim cItem As Integer = 0
        If DirectIndex Then
            For Each mItem In ListItems
                If cItem = SelectionValue Then
                    _CurrentValue = mItem
                    _CurrentIndex = cItem
                    UpdateText(CurrentValue.ValueDisplay)
                    Success = True
                    Exit For
                End If
                cItem += 1
            Next
        Else
            For Each mItem In ListItems
                ' Loop through entries until an entry with a matching internal value is uncovered.
                If mItem.ValueInternal = SelectionValue Then
                    _CurrentValue = mItem
                    _CurrentIndex = cItem
                    UpdateText(CurrentValue.ValueDisplay)
                    Success = True
                    Exit For
                End If
                cItem += 1
            Next

        End If

        RaiseEvent eExCombo_SelectionChange(Me, New SelectionChangeEventArgs(CurrentValue, CurrentIndex))

        Return Success

    End Function

    ''' <summary>
    ''' Rewrites the text and Tag of the menu item at mIndex, which must be a valid menu position;
    ''' ListItems keeps the old row. When that item is the current selection, the stored value
    ''' follows it. The label keeps its text until the next UpdateText call, and no event is raised.
    ''' </summary>
    Public Sub UpdateContextMenu_SingleItem(mIndex As Integer, mListItem As sDataRow)

        Dim mTempListItem As ToolStripItem = Nothing
        mTempListItem = cmnuList.Items(mIndex)

        ' Updating Text of the Item
        mTempListItem.Text = mListItem.ValueDisplay

        ' Adding the Data into the field for use in the future
        mTempListItem.Tag = mListItem

        If CurrentIndex = mIndex Then
            _CurrentValue = CType(mTempListItem.Tag, sDataRow)
        End If

    End Sub

    ''' <summary>Updates the Context Menu Options based on the provided linked list of Context Menu Items</summary>
    ''' <param name="mListItems">Linked list of context menu items</param>
    ''' <param name="SelectFirst">Defines if the first item in the list should be selected upon update.</param>
    Public Sub UpdateContextMenu(ByVal mListItems As LinkedList(Of sDataRow), Optional SelectFirst As Boolean = True, Optional SelectionText As String = "", Optional SelectionIndex As Integer = CST_ComboInvalidIndex)
        ' Called from another thread, the same call is re-run on the menu's thread with the same
        ' arguments, and this call returns at once.
        If cmnuList.InvokeRequired Then
            cmnuList.Invoke(New DELEGATE_UpdateContextMenu(AddressOf UpdateContextMenu), mListItems, SelectFirst, SelectionText, SelectionIndex)
            Return
        End If

        Dim ItemFound As Boolean = False
        Dim TempListItem As ToolStripItem = Nothing

        ' The caller's list object is kept as ListItems. A Nothing list is replaced with a new
        ' one, and an empty list gets one N/A row, so the menu always has at least one entry.
        _ListItems = mListItems

        If ListItems Is Nothing Then
            _ListItems = New LinkedList(Of sDataRow)
        End If

        If ListItems.Count <= 0 Then
            _ListItems.AddFirst(New sDataRow(cExtendedComboBox.CST_ComboInvalidSelection))
        End If

        ' Clamps only the upper end; e.g. 7 on a three-item list becomes 2, while negative values
        ' pass through unchanged.
        SelectionIndex = Math.Min(SelectionIndex, ListItems.Count - 1)

        ' The menu is emptied before refilling, so item positions restart at 0 and line up with
        ' ListItems.
        cmnuList.Items.Clear()

        If String.IsNullOrEmpty(SelectionText) Then

            For Each mItem In ListItems
                ' If the Selection Text is not provided, simply add items to the context menu.
                ' Setting the Tag of the Object equivalent to the item data. This data will be extracted upon a selection to retreive the item data information for later use.
                cmnuList.Items.Add(mItem.ValueDisplay).Tag = mItem
            Next

        Else

            ' Every row is added in both branches; this loop also remembers the menu item of a row
            ' whose text equals SelectionText, and a later equal row replaces an earlier one.
            For Each mItem In ListItems
                ' If the Selection Text is provided, loop through entries until a match is uncovered.
                If String.Equals(mItem.ValueDisplay, SelectionText) Then
                    ' If Selection exists in the combo list
                    ItemFound = True
                    TempListItem = cmnuList.Items.Add(mItem.ValueDisplay)
                    TempListItem.Tag = mItem
                Else
                    cmnuList.Items.Add(mItem.ValueDisplay).Tag = mItem
                End If
            Next

        End If

        ' Order of choice: a text match first, then an index of 0 or more, then the first row when
        ' SelectFirst is set. If none applies, the earlier selection values are kept although the
        ' menu was rebuilt. Only the SelectFirst path raises the selection-change event.
        If ItemFound Then
            _CurrentValue = DirectCast(TempListItem.Tag, sDataRow)
            _CurrentIndex = cmnuList.Items.IndexOf(TempListItem)
            UpdateText(CurrentValue.ValueDisplay)
        Else
            ' If Selection does not exist in the combo list
            If SelectionIndex > CST_ComboInvalidIndex Then
                _CurrentIndex = SelectionIndex
                _CurrentValue = DirectCast(cmnuList.Items(CurrentIndex).Tag, sDataRow)
                UpdateText(CurrentValue.ValueDisplay)
            ElseIf SelectFirst AndAlso Not ItemFound Then
                _CurrentIndex = 0
                _CurrentValue = ListItems.First.Value
                UpdateText(CurrentValue.ValueDisplay)
                RaiseEvent eExCombo_SelectionChange(Me, New SelectionChangeEventArgs(CurrentValue, CurrentIndex))
            End If
        End If

    End Sub

    Public Overloads Function ToString() As String
        Return "ExCombo :: " & CurrentValue.ToString
    End Function

End Class
