' Paints three protractor images centred on a fixed point, then draws the registered rings and
' carets over them. The user can drag a caret with the left mouse button to set its value from the
' pointer's angle around that point. AddRing must come before AddCaret for that ring. Rings and
' carets each keep a linked list for paint order and a name table for lookup and duplicate checks.
' _Active gates painting and all mouse handling, _Playing gates caret drawing and dragging, and
' Play refuses until ShowDisplay has set Active. The mouse handlers and Paint share the selected
' caret and pointer positions.
Imports RenvoVio.cCaret

Public Class cCaretDisplay
    Inherits QuataNex.BufferedPanel


    ''' <summary>
    ''' Event data for eCaretSelection_End: UserCancelled is True when the drag was dropped by a
    ''' right press or by HideDisplay, Pause or Clear, and False when a left release applied the new
    ''' value.
    ''' </summary>
    Public Class cEventArgsSelectionEnd
        Inherits EventArgs
        Private _UserCancelled As Boolean
        Public ReadOnly Property UserCancelled() As Boolean
            Get
                UserCancelled = _UserCancelled
            End Get
        End Property
        Public Sub New(Optional mUserCancelled As Boolean = False)
            _UserCancelled = mUserCancelled
        End Sub
    End Class

    ''' <summary>
    ''' 1800 tenths is 180 degrees, the size of the "± 180" label and of the half-turn that
    ''' GetAngleFromClicks returns on each side of the top.
    ''' </summary>
    Public Const CST_InnerRing_MaxValue_DegreesTenths As Double = 1800.0
    ''' <summary>
    ''' Matches the "± 120" mark at the bottom of the RPM labels.
    ''' </summary>
    Public Const CST_InnerRing_MaxValue_RPM As Double = 120.0
    Private Const CST_SafetyMargin As Integer = 20
    ''' <summary>
    ''' Paint order is list order, so later carets are drawn over earlier ones; the hit test in
    ''' MouseDown also walks this list.
    ''' </summary>
    Private Carets As New LinkedList(Of cCaret)
    Private Rings As New LinkedList(Of cRing)
    ''' <summary>
    ''' Keyed by caret name across all rings, so a caret name can be used only once per display,
    ''' even on different rings.
    ''' </summary>
    Private CaretByName As New Hashtable
    ''' <summary>
    ''' Keyed by ring name; AddCaret looks rings up here.
    ''' </summary>
    Private RingByName As New Hashtable
    Private _CenterPos As Point
    ''' <summary>
    ''' Diameters are in pixels; each _Half value is set once in the constructor and used in Paint
    ''' to centre its image on CenterPos.
    ''' </summary>
    Private _ProtractorDegrees_Diameter As Integer
    Private _ProtractorDegrees_Diameter_Half As Integer
    Private _ProtractorRPM_Diameter As Integer
    Private _ProtractorRPM_Diameter_Half As Integer
    Private _ProtractorLabels_Diameter As Integer
    Private _ProtractorLabels_Diameter_Half As Integer
    ''' <summary>
    ''' Set by ShowDisplay and cleared by HideDisplay and Clear; while False, Paint draws nothing
    ''' and every mouse handler returns at once.
    ''' </summary>
    Private _Active As Boolean = False
    ''' <summary>
    ''' Set by Play and cleared by Pause and Clear; HideDisplay leaves it alone, so ShowDisplay
    ''' after HideDisplay resumes in the playing state.
    ''' </summary>
    Private _Playing As Boolean = False
    Public Enum eSelectionGroupMode
        None
        SameDirection
        OppositeDirection
    End Enum
    ''' <summary>
    ''' The caret being dragged, or Nothing; a left press sets it only while it is Nothing, and a
    ''' left release or a right press clears it.
    ''' </summary>
    Private _Selection_Caret As cCaret = Nothing
    Private _Selection_CaretPos_Start As Point
    ''' <summary>
    ''' Follows the pointer during a drag; Paint turns it into the preview angle and MouseUp turns
    ''' it into the new value.
    ''' </summary>
    Private _Selection_CaretPos_End As Point
    ''' <summary>
    ''' Built once in the constructor at their final size, so Paint only copies them.
    ''' </summary>
    Private ImageProtractorDegrees As Image
    Private ImageProtractorRPM As Image
    Private ImageProtractorLabels As Image


#Region " EVENTS PUBLISHED "
    Public ReadOnly Property CenterPos As Point
        Get
            CenterPos = _CenterPos
        End Get
    End Property
    Public ReadOnly Property ProtractorDegrees_Diameter As Integer
        Get
            ProtractorDegrees_Diameter = _ProtractorDegrees_Diameter
        End Get
    End Property
    Private ReadOnly Property ProtractorDegrees_Diameter_Half As Integer
        Get
            ProtractorDegrees_Diameter_Half = _ProtractorDegrees_Diameter_Half
        End Get
    End Property
    Public ReadOnly Property ProtractorRPM_Diameter As Integer
        Get
            ProtractorRPM_Diameter = _ProtractorRPM_Diameter
        End Get
    End Property
    Private ReadOnly Property ProtractorRPM_Diameter_Half As Integer
        Get
            ProtractorRPM_Diameter_Half = _ProtractorRPM_Diameter_Half
        End Get
    End Property
    Private ReadOnly Property ProtractorLabels_Diameter As Integer
        Get
            ProtractorLabels_Diameter = _ProtractorLabels_Diameter
        End Get
    End Property
    Private ReadOnly Property ProtractorLabels_Diameter_Half As Integer
        Get
            ProtractorLabels_Diameter_Half = _ProtractorLabels_Diameter_Half
        End Get
    End Property
    Public ReadOnly Property Active As Boolean
        Get
            Active = _Active
        End Get
    End Property
    Public ReadOnly Property Playing As Boolean
        Get
            Playing = _Playing
        End Get
    End Property
    Public ReadOnly Property Selection_Caret As cCaret
        Get
            Selection_Caret = _Selection_Caret
        End Get
    End Property
    Public ReadOnly Property Selection_CaretPos_Start As Point
        Get
            Selection_CaretPos_Start = _Selection_CaretPos_Start
        End Get
    End Property
    Public ReadOnly Property Selection_CaretPos_End As Point
        Get
            Selection_CaretPos_End = _Selection_CaretPos_End
        End Get
    End Property

    Public Event eCaretSelection_Start(caret As cCaret, e As EventArgs)
    Public Event eCaretSelection_End(caret As cCaret, e As cEventArgsSelectionEnd)
    Public Event eCaretChange_Position(caret As cCaret, e As EventArgs)
    Public Event eDebugText(text As String)

#End Region

    ''' <summary>
    ''' Turns a point into degrees around CenterPos, with 0 straight up, positive values on the
    ''' right and negative values on the left. Atan2 works in screen coordinates where Y grows
    ''' downward, giving 0 to the right, π/2 below, π to the left and −π/2 above; each branch shifts
    ''' that by a quarter turn. Examples: right gives 90, above gives 0, left gives −90 and straight
    ''' below gives −180. A point just right of straight below gives just under 180, so results lie
    ''' in [−180, 180). Returns NaN if anything throws.
    ''' </summary>
    Public Shared Function GetAngleFromClicks(EndPos As Point, CenterPos As Point) As Double
        Dim AngleRadians As Double, AngleCorrected As Double
        Try
            ' Atan2(0, 0) is 0, so a point exactly on the centre reads as 90 degrees.
            AngleRadians = Math.Atan2(EndPos.Y - CenterPos.Y, EndPos.X - CenterPos.X)
            If AngleRadians >= 0 AndAlso AngleRadians < Math.PI / 2 Then
                AngleCorrected = AngleRadians + Math.PI / 2
            ElseIf AngleRadians >= Math.PI / 2 AndAlso AngleRadians <= Math.PI Then
                ' Lower-left quadrant: the angle minus 3π/2, so π/2 (below) maps to −π and π
                ' (left) maps to −π/2, continuing the negative side down from the top.
                AngleCorrected = -(Math.PI - AngleRadians + Math.PI / 2)
            ElseIf AngleRadians < 0 AndAlso AngleRadians >= -Math.PI / 2 Then
                AngleCorrected = AngleRadians + Math.PI / 2
            ElseIf AngleRadians < -Math.PI / 2 AndAlso AngleRadians >= -Math.PI Then
                ' Upper-left quadrant: −3π/4 becomes −π/4, that is −45 degrees, where the "- 45"
                ' label sits.
                AngleCorrected = AngleRadians + Math.PI / 2
            End If
            Return AngleCorrected * (180.0 / Math.PI)
        Catch ex As Exception
            Return Double.NaN
        End Try
    End Function

    ''' <summary>
    ''' Stores the geometry and pre-renders the three protractor bitmaps, so painting never rescales
    ''' images or redraws text. Each half diameter comes from "/", which yields a Double that is
    ''' then rounded to Integer half-to-even; for example, 301 gives 150.5, stored as 150. The
    ''' labels bitmap is 70 pixels wider than the degree protractor, leaving 35 pixels per side for
    ''' text outside the outer ring.
    ''' </summary>
    Public Sub New(mCenterPos As Point,
                   mProtractorDegrees_Diameter As Integer,
                   mProtractorRPM_Diameter As Integer)
        Me.Dock = DockStyle.Fill
        _CenterPos = mCenterPos
        _ProtractorDegrees_Diameter = mProtractorDegrees_Diameter
        _ProtractorDegrees_Diameter_Half = ProtractorDegrees_Diameter / 2
        _ProtractorRPM_Diameter = mProtractorRPM_Diameter
        _ProtractorRPM_Diameter_Half = ProtractorRPM_Diameter / 2
        _ProtractorLabels_Diameter = ProtractorDegrees_Diameter + 70
        _ProtractorLabels_Diameter_Half = ProtractorLabels_Diameter / 2

        'Prepare the photos
        '... protractor: degrees
        ImageProtractorDegrees = New Bitmap(ProtractorDegrees_Diameter + 2, ProtractorDegrees_Diameter + 2, Imaging.PixelFormat.Format32bppArgb)
        ' The bitmap is two pixels larger than the diameter, and the resource photo is stretched
        ' over all of it.
        Dim ImagePhoto As Image = My.Resources.CaretControl_ProtractorDegrees
        With Graphics.FromImage(ImageProtractorDegrees)
            .Clear(Color.Transparent)
            .DrawImage(ImagePhoto, New Rectangle(0, 0, ImageProtractorDegrees.Width, ImageProtractorDegrees.Height), 0, 0, ImagePhoto.Width, ImagePhoto.Height, GraphicsUnit.Pixel)
            .Dispose()
        End With
        '... protractor: rpm
        ImageProtractorRPM = New Bitmap(ProtractorRPM_Diameter + 2, ProtractorRPM_Diameter + 2, Imaging.PixelFormat.Format32bppArgb)
        ImagePhoto = My.Resources.CaretControl_ProtractorRPM
        With Graphics.FromImage(ImageProtractorRPM)
            .Clear(Color.Transparent)
            .DrawImage(ImagePhoto, New Rectangle(1, 1, ImageProtractorRPM.Width, ImageProtractorRPM.Height), 0, 0, ImagePhoto.Width, ImagePhoto.Height, GraphicsUnit.Pixel)
            .Dispose()
        End With
        '... protractor: labels, pre-drawn
        ImageProtractorLabels = New Bitmap(ProtractorLabels_Diameter, ProtractorLabels_Diameter, Imaging.PixelFormat.Format32bppArgb)
        Dim LabelPosX As Single, LabelPosY As Single
        ' These offsets pull each text origin up and to the left, since DrawString places the
        ' text's top-left corner at the given point.
        Dim PosXOffset As Single = 5.0, PosYOffset As Single = 7.0
        With Graphics.FromImage(ImageProtractorLabels)
            Dim Labels_Font As New Font("Arial", 12, GraphicsUnit.Point)
            .Clear(Color.Transparent)
            'RPM
            Dim Labels_RPM() As Tuple(Of Single, String, Single, Single) = {
                New Tuple(Of Single, String, Single, Single)(0.0, "0", 0.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(45.0, "- 30", -16.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(90.0, "- 60", -16.0, -2.0),
                New Tuple(Of Single, String, Single, Single)(135.0, "- 90", -16.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(180.0, "± 120", -20.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(-45.0, "30", 0.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(-90.0, "60", 0.0, -2.0),
                New Tuple(Of Single, String, Single, Single)(-135.0, "90", 0.0, 0.0)
                }
            ' Each tuple holds an angle in degrees, the text, then extra X and Y pixel nudges. X
            ' uses cos(θ+90°) and Y uses sin(θ−90°) at 16 pixels beyond the ring's radius, so θ=0
            ' lands at the top, θ=90 on the left (cos 180° = −1, sin 0° = 0) and θ=−90 on the
            ' right. That is why positive angles carry the "- " text, matching the negative left
            ' side of GetAngleFromClicks. Left-side labels get negative X nudges that push their
            ' wider text away from the ring.
            For Each Label As Tuple(Of Single, String, Single, Single) In Labels_RPM
                LabelPosX = ProtractorLabels_Diameter_Half - PosXOffset + Math.Cos((Label.Item1 + 90.0) * Math.PI / 180.0) * (ProtractorRPM_Diameter_Half + 16) + Label.Item3
                LabelPosY = ProtractorLabels_Diameter_Half - PosYOffset + Math.Sin((Label.Item1 - 90.0) * Math.PI / 180.0) * (ProtractorRPM_Diameter_Half + 16) + Label.Item4
                .DrawString(Label.Item2, Labels_Font, Brushes.Black, LabelPosX, LabelPosY)
            Next
            'Tenth Degrees
            Dim Labels_TenthDeg() As Tuple(Of Single, String, Single, Single) = {
                New Tuple(Of Single, String, Single, Single)(0.0, "0", 0.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(45.0, "- 45", -18.0, -4.0),
                New Tuple(Of Single, String, Single, Single)(90.0, "- 90", -16.0, -2.0),
                New Tuple(Of Single, String, Single, Single)(135.0, "- 135", -28.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(180.0, "± 180", -22.0, 0.0),
                New Tuple(Of Single, String, Single, Single)(-45.0, "45", 0.0, -4.0),
                New Tuple(Of Single, String, Single, Single)(-90.0, "90", 0.0, -2.0),
                New Tuple(Of Single, String, Single, Single)(-135.0, "135", 0.0, 0.0)
                }
            ' Same placement at the degree protractor's radius; the text shows whole degrees,
            ' while caret values are kept in tenths.
            For Each Label As Tuple(Of Single, String, Single, Single) In Labels_TenthDeg
                LabelPosX = ProtractorLabels_Diameter_Half - PosXOffset + Math.Cos((Label.Item1 + 90.0) * Math.PI / 180.0) * (ProtractorDegrees_Diameter_Half + 16) + Label.Item3
                LabelPosY = ProtractorLabels_Diameter_Half - PosYOffset + Math.Sin((Label.Item1 - 90.0) * Math.PI / 180.0) * (ProtractorDegrees_Diameter_Half + 16) + Label.Item4
                .DrawString(Label.Item2, Labels_Font, Brushes.Black, LabelPosX, LabelPosY)
            Next
            Labels_Font.Dispose()
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' A left press starts a drag on the caret under the pointer; a right press, or left and right
    ''' together, cancels a drag in progress. Because of the guards, a left press during a drag and
    ''' a right press with nothing selected do nothing. Clear, HideDisplay and Pause call this with
    ''' a synthetic right press, so the cancel path needs only a selected caret.
    ''' </summary>
    Private Sub cCaretDisplay_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Active = False Then Exit Sub
        If Playing = False Then Exit Sub
        If (e.Button = MouseButtons.Left) AndAlso (Selection_Caret Is Nothing = False) Then Exit Sub
        If (e.Button = MouseButtons.Right) AndAlso (Selection_Caret Is Nothing) Then Exit Sub
        Dim caret As cCaret = Nothing
        Select Case e.Button
            Case MouseButtons.Left
                'Check if we have a caret under the mouse cursor
                For Each cCaretLoop As cCaret In Carets
                    If cCaretLoop.Active = False Then Continue For
                    If cCaretLoop.IsCollision(e.Location) = False Then Continue For
                    If cCaretLoop.Selectable = False Then Continue For
                    ' The loop does not stop at the first hit, so when carets overlap, the last
                    ' one in the list wins, which is the one Paint draws on top.
                    caret = cCaretLoop
                Next
                ' Set even when nothing was hit; Selection_Caret then stays Nothing and no event
                ' is raised.
                _Selection_Caret = caret
                If Selection_Caret Is Nothing Then Exit Sub
                ' Start and end both begin at the press point, so the first preview shows the
                ' caret at the pressed angle.
                _Selection_CaretPos_Start = e.Location
                _Selection_CaretPos_End = e.Location
                RaiseEvent eCaretSelection_Start(caret, New EventArgs())
                Me.Invalidate(True)
            Case MouseButtons.Right, MouseButtons.Left Or MouseButtons.Right
                If Selection_Caret Is Nothing Then Exit Sub
                ' The selection is cleared before the event is raised, so handlers already see
                ' Selection_Caret as Nothing.
                caret = _Selection_Caret
                _Selection_Caret = Nothing
                ' True marks the drag as cancelled; the caret's value is left unchanged.
                RaiseEvent eCaretSelection_End(caret, New cEventArgsSelectionEnd(True))
                Me.Invalidate(True)
        End Select
    End Sub

    ''' <summary>
    ''' Only records the pointer; Paint uses Selection_CaretPos_End to draw the preview angle.
    ''' </summary>
    Private Sub cCaretDisplay_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Active = False Then Exit Sub
        If Playing = False Then Exit Sub
        If Selection_Caret Is Nothing Then Exit Sub
        _Selection_CaretPos_End = e.Location
        Me.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Only a left release applies a drag; a right release is ignored because the right press
    ''' already cancelled it.
    ''' </summary>
    Private Sub cCaretDisplay_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If Active = False Then Exit Sub
        If Playing = False Then Exit Sub
        If Selection_Caret Is Nothing Then Exit Sub
        If (e.Button <> MouseButtons.Left) Then Exit Sub
        Dim caret As cCaret = Selection_Caret
        _Selection_CaretPos_End = e.Location
        ' *** DEBUG
        Dim AngleDegs As Integer = 10 * CInt(GetAngleFromClicks(Selection_CaretPos_End, CenterPos))
        Dim DiffPosDegs As Integer = AngleDegs - caret.Value
        ' eCaretChange_Position is raised only when UpdateValue returns True.
        If caret.UpdateValue(AngleDegs, False) Then RaiseEvent eCaretChange_Position(caret, New EventArgs())
        ' *** END DEBUG
        _Selection_Caret = Nothing
        ' Positions are reset to the origin once the drag is over, so later reads of the
        ' properties show no stale points.
        _Selection_CaretPos_Start = New Point(0, 0)
        _Selection_CaretPos_End = New Point(0, 0)
        ' Raised after the selection is cleared, with UserCancelled False.
        RaiseEvent eCaretSelection_End(caret, New cEventArgsSelectionEnd(False))
        Me.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Draws nothing unless Active. Each protractor image is centred on CenterPos by moving the
    ''' origin back by half its size, drawing near (0, 0) and moving forward again, so after the
    ''' three images the origin sits exactly on CenterPos for rings and carets. Rings go first so
    ''' carets paint over them, and carets are drawn only while Playing.
    ''' </summary>
    Private Sub cCaretDisplay_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If Active Then
            'Backup image so that we can redraw when we change a caret position and do not need to redraw the whole screen
            Dim gr As Graphics = e.Graphics
            ' Static locals live as long as the instance, so this bitmap is made once, at the
            ' control's size on the first active paint; later resizes do not change it.
            Static bMp As New Bitmap(Me.Size.Width, Me.Size.Height, Imaging.PixelFormat.Format32bppArgb)
            Static grDoubleBuffer As Graphics = Graphics.FromImage(bMp)
            grDoubleBuffer.Clear(Color.Transparent)
            gr.DrawImageUnscaled(bMp, 0, 0, Me.Size.Width, Me.Size.Height)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            gr.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            'Move the origin of our drawing base to the center and the top left corner of the bitmap to the center (center of the protractors)
            gr.TranslateTransform(CenterPos.X, CenterPos.Y)
            'Move the top corner half the width and the height to the top; this is because we want to pivot and rotate the caret base on its center.
            gr.TranslateTransform(0 - ProtractorDegrees_Diameter_Half, 0 - ProtractorDegrees_Diameter_Half)
            'Draw the protractor degrees
            gr.DrawImageUnscaled(ImageProtractorDegrees, 1, 0, ImageProtractorDegrees.Width, ImageProtractorDegrees.Height)
            'End movement of top corner half the width and the height to the top; Move back so that the new origin of our drawing base is the center
            gr.TranslateTransform(ProtractorDegrees_Diameter_Half, ProtractorDegrees_Diameter_Half)
            'Move the top corner to the center
            gr.TranslateTransform(0 - ProtractorRPM_Diameter_Half, 0 - ProtractorRPM_Diameter_Half)
            'Draw the protractor rpm
            gr.DrawImageUnscaled(ImageProtractorRPM, 0, 0, ImageProtractorRPM.Width, ImageProtractorRPM.Height)
            'End movement of top corner; Move back so that the new origin of our drawing base is the center
            gr.TranslateTransform(ProtractorRPM_Diameter_Half, ProtractorRPM_Diameter_Half)
            'Move the top corner to the center
            gr.TranslateTransform(0 - ProtractorLabels_Diameter_Half, 0 - ProtractorLabels_Diameter_Half)
            'Draw the protractor labels
            gr.DrawImageUnscaled(ImageProtractorLabels, 0, 0, ImageProtractorLabels.Width, ImageProtractorLabels.Height)
            'End movement of top corner; Move back so that the new origin of our drawing base is the center
            gr.TranslateTransform(ProtractorLabels_Diameter_Half, ProtractorLabels_Diameter_Half)
            'Draw Caret Rings
            For Each Ring As cRing In Rings
                Ring.Draw(gr)
            Next
            'Draw Carets
            If Playing Then
                For Each caret As cCaret In Carets
                    ' Every caret is drawn at its own value first; the selected one is then drawn
                    ' again with True and the pointer's angle, as a drag preview on top.
                    caret.Draw(gr,
                           False,
                           Double.NaN)
                    If caret Is Selection_Caret Then
                        caret.Draw(gr,
                               True,
                               GetAngleFromClicks(Selection_CaretPos_End, CenterPos)
                              )
                    End If
                Next
            End If
            'Move the origin of our drawing base back
            gr.TranslateTransform(0 - CenterPos.X, 0 - CenterPos.Y)
        End If
    End Sub

    ''' <summary>
    ''' Invoke runs the call on the control's thread and waits for it, and its Object result is
    ''' converted back to Boolean. Playing is left as it was.
    ''' </summary>
    Public Function ShowDisplay() As Boolean
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_ShowDisplay(AddressOf ShowDisplay))
        End If
        Try
            _Active = True
            Me.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_ShowDisplay() As Boolean

    ''' <summary>
    ''' Order matters: the synthetic right press must run while Active and Playing are still True,
    ''' because MouseDown returns early otherwise and the drag would not be cancelled. After Clear
    ''' the display is hidden and stopped with no rings or carets, so it needs ShowDisplay, Play and
    ''' new AddRing and AddCaret calls.
    ''' </summary>
    Public Function Clear() As Boolean
        ' This is a synchronous execution
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_Clear(AddressOf Clear))
        End If
        Try
            ' A caret being dragged is let go first, as a right press does.
            cCaretDisplay_MouseDown(Me, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
            _Active = False
            _Playing = False
            Me.Invalidate(True)
            Rings.Clear()
            RingByName.Clear()
            Carets.Clear()
            CaretByName.Clear()
            ' Blocks until the finalizer queue has run.
            GC.WaitForPendingFinalizers()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_Clear() As Boolean

    ''' <summary>
    ''' Unlike Clear, keeps rings, carets and Playing, so ShowDisplay brings the same picture back.
    ''' </summary>
    Public Function HideDisplay() As Boolean
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_HideDisplay(AddressOf HideDisplay))
        End If
        Try
            ' A caret being dragged is let go first, as a right press does.
            cCaretDisplay_MouseDown(Me, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
            _Active = False
            Me.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_HideDisplay() As Boolean

    ''' <summary>
    ''' Keeps Active, so the protractors and rings still paint, but carets are hidden and dragging
    ''' is off until Play.
    ''' </summary>
    Public Function Pause() As Boolean
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_Pause(AddressOf Pause))
        End If
        Try
            ' A caret being dragged is let go first, as a right press does.
            cCaretDisplay_MouseDown(Me, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
            _Playing = False
            Me.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_Pause() As Boolean

    ''' <summary>
    ''' Returns True at once if already playing; otherwise hands over to Play(Telemetry) with
    ''' Nothing.
    ''' </summary>
    Public Function Play() As Boolean
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_Play(AddressOf Play))
        End If
        Try
            If Playing Then Return True
            Return Play(Nothing)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_Play() As Boolean

    Public Function Play(Telemetry As Object) As Boolean
        ' Fails with False while the display is not Active; this check runs on the calling thread,
        ' before any Invoke.
        If Active = False Then Return False
        If Me.InvokeRequired = True Then
            Return Me.Invoke(New DELEGATE_PlayTelem(AddressOf Play), Telemetry)
        End If
        Try
            _Playing = True
            Me.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Delegate Function DELEGATE_PlayTelem(Telemetry As Object) As Boolean

    ''' <summary>
    ''' Rejects a duplicate ring name with False; a Nothing name makes the Hashtable throw, which
    ''' the Catch turns into False. The new ring joins the end of the paint order. Neither this
    ''' method nor AddCaret invalidates, so new items appear at the next repaint.
    ''' </summary>
    Public Function AddRing(Name As String, Radius As Integer, Width As Integer, Color As Color, BorderPen As Pen) As Boolean
        ' This is a synchronous execution
        Try
            If RingByName.Contains(Name) Then Return False
            Dim cRingNew As New cRing(Me,
                                      Name,
                                      Radius,
                                      Width,
                                      Color,
                                      BorderPen,
                                      True)
            RingByName.Add(cRingNew.Name, cRingNew)
            Rings.AddLast(cRingNew)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the new caret, or Nothing when the ring is unknown, the caret name is already used
    ''' on any ring, or the ring's AddCaret refuses it. In that last case nothing is registered in
    ''' this display's list or table.
    ''' </summary>
    Public Function AddCaret(RingName As String, CaretName As String, CaretType As eCaretType, CaretStyle As eCaretStyle, Color As Color, Optional ByVal InitialValue As Integer = 0) As cCaret
        ' This is a synchronous execution
        Try
            If RingByName.Contains(RingName) = False Then Return Nothing
            If CaretByName.Contains(CaretName) Then Return Nothing
            Dim CaretNew As cCaret
            Dim RingCurrent As cRing = RingByName.Item(RingName)
            CaretNew = New cCaret(RingCurrent,
                                  CaretName,
                                  CaretType,
                                  CaretStyle,
                                  Color,
                                  InitialValue)
            If RingCurrent.AddCaret(CaretNew) = False Then Return Nothing
            CaretByName.Add(CaretNew.Name, CaretNew)
            Carets.AddLast(CaretNew)
            Return CaretNew
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the name is known, whatever UpdateValue reports, and never raises
    ''' eCaretChange_Position, which only a user drag does. Repaints the whole control.
    ''' </summary>
    Public Function UpdateCaret(CaretName As String, Value As Integer) As Boolean
        ' This is a synchronous execution
        Try
            If CaretByName.Contains(CaretName) = False Then Return False
            Dim caret As cCaret = CaretByName.Item(CaretName)
            caret.UpdateValue(Value, False)
            Me.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
