''' <summary>
''' Shows a modal message dialog with one of four button sets and returns the answer the user chose.
''' The shared MessageBoxShow builds the form, whose constructor clamps and applies the size, title
''' and message and stores the button set. The Load handler then creates the buttons for that set
''' and adjusts the painting styles. Each button click, or a mapped key in KeyDown, writes Result
''' and closes the form, which ends ShowDialog so that MessageBoxShow can read Result before it
''' disposes the form. Result stays DialogClosed when the window is closed any other way.
''' </summary>
Public Class frmMessageBox

    Dim WithEvents btnOK As cControlBox
    Dim WithEvents btnCancel As cControlBox
    Dim WithEvents btnYes As cControlBox
    Dim WithEvents btnNo As cControlBox

    Enum eButtons
        OK
        CancelOK
        NoYes
        CancelNoYes
    End Enum

    Public Enum eResult
        DialogClosed
        OK
        Cancel
        Yes
        No
        UnknownError
    End Enum

    ''' <summary>
    ''' Returns UnknownError only when building, showing or reading the form throws; otherwise it
    ''' returns whatever Result held when the dialog closed. nvWidth and nvHeight pass straight to
    ''' the constructor, which raises them to their minimums.
    ''' </summary>
    Public Shared Function MessageBoxShow(ByVal nvTitle As String, ByVal nvMessage As String, ByVal nvButtons As eButtons, Optional ByVal nvWidth As Integer = CST_BaseWidth, Optional ByVal nvHeight As Integer = CST_MinHeight_Message) As eResult
        Dim lvMessageBox As eResult = eResult.UnknownError

        Try
            Dim lvForm As New frmMessageBox(nvTitle, nvMessage, nvButtons, nvWidth, nvHeight)
            lvForm.ShowDialog()
            ' Result must be read before Dispose. ShowDialog returns only once a handler or the
            ' user has closed the form.
            lvMessageBox = lvForm.Result
            lvForm.Dispose()

        Catch ex As Exception
            Return lvMessageBox
        End Try

        Return lvMessageBox
    End Function

    ''' <summary>
    ''' OR'd into the extended window style in CreateParams when the window handle is created.
    ''' </summary>
    Const CST_WINDOWS_UI_STYLE_COMPOSITE As Integer = 33554432

    ''' <summary>
    ''' Floors applied by the constructor. CST_MinHeight equals CST_BaseHeight plus
    ''' CST_MinHeight_Message (211 + 64 = 275), which is the smallest height the constructor can
    ''' produce.
    ''' </summary>
    Const CST_MinWidth As Integer = 316
    Const CST_MinHeight As Integer = 275
    Const CST_BaseControlHeight As Integer = 32

    Const CST_MinHeight_Message As Integer = 64

    ' Base width
    Const CST_BaseWidth As Integer = 400
    Const CST_BaseWidth_ThreeButtons As Integer = 400

    ''' <summary>
    ''' Height of the form outside the message area; the final form height is this plus the clamped
    ''' message height.
    ''' </summary>
    Const CST_BaseHeight As Integer = 211

    Public ReadOnly Property Buttons As eButtons
    ''' <summary>
    ''' Stays DialogClosed unless a button handler overwrites it, so closing the window from its
    ''' frame reports DialogClosed.
    ''' </summary>
    Public ReadOnly Property Result As eResult = eResult.DialogClosed

    ''' <summary>
    ''' Example: a width of 200 and a message height of 30 are raised to 316 and 64. The form
    ''' becomes 316 by 275 (211 + 64), and the header panel becomes 96 high (64 + 32).
    ''' </summary>
    Private Sub New(ByVal nvTitle As String, ByVal nvMessage As String, ByVal nvButtons As eButtons, Optional ByVal nvWidth As Integer = 400, Optional nvHeightMessage As Integer = CST_MinHeight_Message)
        InitializeComponent()

        If nvWidth < CST_MinWidth Then nvWidth = CST_MinWidth
        If nvHeightMessage < CST_MinHeight_Message Then nvHeightMessage = CST_MinHeight_Message

        Size = New Size(nvWidth, CST_BaseHeight + nvHeightMessage)
        panHeader_Controls.Height = nvHeightMessage + CST_BaseControlHeight

        Text = nvTitle
        lblHeaderMessage.Text = nvMessage
        ' Only stored here. Load reads it to build the buttons, and KeyDown reads it to map keys.
        _Buttons = nvButtons
    End Sub

    Private Sub frmMessageBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        Select Case Buttons
            Case eButtons.OK
                GenerateInterface_OK()
            Case eButtons.CancelOK
                GenerateInterface_CancelOK()
            Case eButtons.NoYes
                GenerateInterface_NoYes()
            Case eButtons.CancelNoYes
                GenerateInterface_CancelNoYes()
            ' Values outside the enum, such as an integer cast to eButtons, fall back to a single
            ' OK button.
            Case Else
                GenerateInterface_OK()
        End Select

        ChangeBufferingStyle()
    End Sub

    ''' <summary>
    ''' BringToFront moves OK ahead of anything already in panDescription. Right-docked controls are
    ''' laid out from the back of the z-order to the front, so OK ends up innermost.
    ''' </summary>
    Private Sub GenerateInterface_OK()
        btnOK = New cControlBox("OK", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnOK.Dock = DockStyle.Right
        panDescription.Controls.Add(btnOK)
        btnOK.BringToFront()
    End Sub

    ''' <summary>
    ''' Cancel is brought to front last, so it is docked last and sits left of OK. Left to right,
    ''' the row reads Cancel, OK.
    ''' </summary>
    Private Sub GenerateInterface_CancelOK()
        btnCancel = New cControlBox("Cancel", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnCancel.Dock = DockStyle.Right
        panDescription.Controls.Add(btnCancel)

        btnOK = New cControlBox("OK", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnOK.Dock = DockStyle.Right
        panDescription.Controls.Add(btnOK)

        btnOK.BringToFront()
        btnCancel.BringToFront()
    End Sub

    ''' <summary>
    ''' Same z-order rule as above: No ends up left of Yes.
    ''' </summary>
    Private Sub GenerateInterface_NoYes()
        btnNo = New cControlBox("No", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnNo.Dock = DockStyle.Right
        panDescription.Controls.Add(btnNo)

        btnYes = New cControlBox("Yes", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnYes.Dock = DockStyle.Right
        panDescription.Controls.Add(btnYes)

        btnYes.BringToFront()
        btnNo.BringToFront()
    End Sub

    ''' <summary>
    ''' Bringing Yes, then No, then Cancel to front gives the row, left to right, Cancel, No, Yes.
    ''' </summary>
    Private Sub GenerateInterface_CancelNoYes()
        btnCancel = New cControlBox("Cancel", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnCancel.Dock = DockStyle.Right
        panDescription.Controls.Add(btnCancel)

        btnNo = New cControlBox("No", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnNo.Dock = DockStyle.Right
        panDescription.Controls.Add(btnNo)

        btnYes = New cControlBox("Yes", True, Nothing, DockStyle.Right, cControlBox.eTextSize.Normal, ContentAlignment.MiddleCenter, cControlBox.eControlBoxSize.Standard)
        btnYes.Dock = DockStyle.Right
        panDescription.Controls.Add(btnYes)

        btnYes.BringToFront()
        btnNo.BringToFront()
        btnCancel.BringToFront()
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Starting from the base params keeps every style the form already sets and only adds
            ' the composite flag.
            Dim lvCreateParams As CreateParams = MyBase.CreateParams
            lvCreateParams.ExStyle = lvCreateParams.ExStyle Or CST_WINDOWS_UI_STYLE_COMPOSITE
            Return lvCreateParams
        End Get
    End Property

    ''' <summary>
    ''' Called from Load after the buttons are added. UpdateStyles makes the new flags take effect
    ''' on the existing window.
    ''' </summary>
    Sub ChangeBufferingStyle()
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.Opaque, False)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.UserPaint, True)
        UpdateStyles()
    End Sub

    Private Sub btnOK_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnOK.eMainControl_Click
        ' _Result has to be set before Close, because Close ends ShowDialog and MessageBoxShow
        ' reads Result right after.
        _Result = eResult.OK
        Close()
    End Sub

    Private Sub btnCancel_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnCancel.eMainControl_Click
        _Result = eResult.Cancel
        Close()
    End Sub

    Private Sub btnNo_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnNo.eMainControl_Click
        _Result = eResult.No
        Close()
    End Sub

    Private Sub btnYes_eMainControl_Click(sender As Object, e As cExtendedPanel.ExPanelMouseEventArgs) Handles btnYes.eMainControl_Click
        _Result = eResult.Yes
        Close()
    End Sub

    ''' <summary>
    ''' KeyPreview lets the form see keys before the buttons do. Keys answer when pressed, so the
    ''' release of a key that was pressed in the calling form answers nothing. The handlers are
    ''' called with Nothing, so they must not use sender or e.
    ''' </summary>
    Private Sub frmMessageBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Mapping: with OK alone, both Enter and Escape answer OK. With CancelOK, Escape answers
        ' Cancel. With NoYes, Escape and N answer No, while Enter and Y answer Yes. With
        ' CancelNoYes, Escape answers Cancel instead of No.
        Select Case Buttons
            Case eButtons.OK
                ' Active: RETURN, ESC
                ' If ENTER or ESC is pressed
                Select Case e.KeyCode
                    Case Keys.Enter
                        btnOK_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Escape
                        btnOK_eMainControl_Click(Nothing, Nothing)
                End Select
            Case eButtons.CancelOK
                ' Active: RETURN, ESC
                Select Case e.KeyCode
                    Case Keys.Enter
                        btnOK_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Escape
                        btnCancel_eMainControl_Click(Nothing, Nothing)
                End Select
            Case eButtons.NoYes
                ' Active: Y, N, RETURN, ESC
                Select Case e.KeyCode
                    Case Keys.Escape
                        btnNo_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Y
                        btnYes_eMainControl_Click(Nothing, Nothing)
                    Case Keys.N
                        btnNo_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Enter
                        btnYes_eMainControl_Click(Nothing, Nothing)
                End Select
            Case eButtons.CancelNoYes
                ' Active: Y, N, RETURN, ESC
                Select Case e.KeyCode
                    Case Keys.Escape
                        btnCancel_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Y
                        btnYes_eMainControl_Click(Nothing, Nothing)
                    Case Keys.N
                        btnNo_eMainControl_Click(Nothing, Nothing)
                    Case Keys.Enter
                        btnYes_eMainControl_Click(Nothing, Nothing)
                End Select
        End Select
        ' Every key is marked handled, including keys with no mapping, so none is passed on to the
        ' focused button.
        e.Handled = True
    End Sub

End Class
