''' <summary>
''' Draws and hit-tests markers that sit on a ring, each at an angle taken from its integer value in
''' tenths of a degree. All instances share eight marker shapes, each held as an outline path and a
''' fill region indexed by style; the first constructor call builds them. Draw rotates the caller's
''' graphics about its current origin and then moves out by the ring's half radius. IsCollision
''' builds the same rotation and offset from the display's centre point. UpdateValue and UpdateStyle
''' re-run themselves on the display's thread through Invoke when called from another thread.
''' </summary>
Public Class cCaret
    ''' <summary>
    ''' UpdateValue raises the event before it assigns the new value, so OldValue here equals the
    ''' caret's Value as seen by handlers.
    ''' </summary>
    Public Class cEventArgsCaretUpdate
        Inherits System.EventArgs

        Private _NewValue As Integer
        Private _OldValue As Integer

        Public ReadOnly Property NewValue As Integer
            Get
                Return _NewValue
            End Get
        End Property

        Public ReadOnly Property OldValue As Integer
            Get
                Return _OldValue
            End Get
        End Property


        Public Sub New(ByVal nvNewValue As Integer, ByVal nvOldValue As Integer)
            _NewValue = nvNewValue
            _OldValue = nvOldValue
        End Sub
    End Class

    ''' <summary>
    ''' The constructor derives Selectable from this: Action and Configuration carets are
    ''' selectable, Telemetry carets are not.
    ''' </summary>
    Enum eCaretType
        Action
        Configuration
        Telemetry
    End Enum

    Enum eCaretStyle
        Chevron
        Shield
        SquareBracket
        SquareBracket_Reversed
        RoundBullet
        ArcArrowCCW
        ArcArrowCW
        ArcArrowZero

        ''' <summary>
        ''' Last is a sentinel with no shape; the arrays get upper bound Last - 1 = 7, one slot per
        ''' style from Chevron (0) to ArcArrowZero (7), so a caret with style Last fails every array
        ''' lookup.
        ''' </summary>
        Last
    End Enum

    ''' <summary>
    ''' Indexed by eCaretStyle and shared by every instance; Draw strokes the path and fills the
    ''' region built from the same path.
    ''' </summary>
    Private Shared _CaretPaths As System.Drawing.Drawing2D.GraphicsPath()
    Private Shared _CaretRegions As System.Drawing.Region()
    Private Shared _CaretPen_Border As System.Drawing.Pen = Drawing.Pens.Black
    Private Shared _CaretPen_Ghost As System.Drawing.Pen = Drawing.Pens.Black
    Private Shared _CaretColor_Ghost As System.Drawing.Color = Drawing.Color.LightGray
    ''' <summary>
    ''' Shared initializers run in declaration order, so the ghost colour above is already set when
    ''' this brush is created.
    ''' </summary>
    Private Shared _CaretBrush_Ghost As System.Drawing.Brush = New Drawing.SolidBrush(CaretColor_Ghost)
    Private Shared _InitCaretPathAndRegionsCompleted As Boolean = False


    ''' <summary>
    ''' Builds each shape with its anchor at the origin and the body toward negative y, then shifts
    ''' it along y so that the ring line falls at a chosen height across the shape. Returns True on
    ''' success or when already built; the done flag is set only after all eight are built, so a
    ''' failure partway leaves it False and the next constructor rebuilds every slot.
    ''' </summary>
    Private Shared Function InitCaretPathAndRegions() As Boolean
        Try
            If Not InitCaretPathAndRegionsCompleted Then
                ReDim _CaretPaths(eCaretStyle.Last - 1)
                ReDim _CaretRegions(eCaretStyle.Last - 1)

                CaretPaths(eCaretStyle.Chevron) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.Chevron)
                    .AddLine(0, 0, -20, -40)
                    .AddLine(-20, -40, 0, -35)
                    .AddLine(0, -35, 20, -40)
                    .AddLine(20, -40, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    ' Chevron spans y -40..0 before this shift and -16..24 after it, so its tip
                    ' sits 24 units toward the ring centre and its wings reach 16 units outward.
                    CaretMatrix.Translate(0, 24)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.Chevron) = New System.Drawing.Region(CaretPaths(eCaretStyle.Chevron))

                CaretPaths(eCaretStyle.Shield) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.Shield)
                    .AddLine(0, 0, -20, -20)
                    .AddLine(-20, -20, -20, -40)
                    .AddLine(-20, -40, 20, -40)
                    .AddLine(20, -40, 20, -20)
                    .AddLine(20, -20, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    ' The shield spans y -40..0 and is moved to -13..27.
                    CaretMatrix.Translate(0, 27)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.Shield) = New System.Drawing.Region(CaretPaths(eCaretStyle.Shield))

                CaretPaths(eCaretStyle.SquareBracket) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.SquareBracket)
                    .AddLine(0, 0, -1, -5)
                    .AddLine(-1, -5, -10, -5)
                    .AddLine(-10, -5, -10, -45)
                    .AddLine(-10, -45, -1, -45)
                    .AddLine(-1, -45, 0, -50)
                    .AddLine(0, -50, 1, -45)
                    .AddLine(1, -45, 10, -45)
                    ' The right side is a Bezier bowed inward toward x = -5, while the left side
                    ' stays a straight edge at x = -10.
                    .AddBezier(New System.Drawing.Point(10, -45), New System.Drawing.Point(-5, -45), New System.Drawing.Point(-5, -5), New System.Drawing.Point(10, -5))
                    .AddLine(10, -5, 1, -5)
                    .AddLine(1, -5, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    ' The bracket spans y -50..0, with its peak at (0, -50); after the shift it
                    ' runs from -20 to 30.
                    CaretMatrix.Translate(0, 30)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.SquareBracket) = New System.Drawing.Region(CaretPaths(eCaretStyle.SquareBracket))

                CaretPaths(eCaretStyle.SquareBracket_Reversed) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.SquareBracket_Reversed)
                    .AddLine(0, 0, -1, -5)
                    .AddLine(-1, -5, -10, -5)
                    ' The mirror of SquareBracket: the curved side is on the left and the straight
                    ' side is on the right.
                    .AddBezier(New System.Drawing.Point(-10, -5), New System.Drawing.Point(5, -5), New System.Drawing.Point(5, -45), New System.Drawing.Point(-10, -45))
                    .AddLine(-10, -45, -1, -45)
                    .AddLine(-1, -45, 0, -50)
                    .AddLine(0, -50, 1, -45)
                    .AddLine(1, -45, 10, -45)
                    .AddLine(10, -45, 10, -5)
                    .AddLine(10, -5, 1, -5)
                    .AddLine(1, -5, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    CaretMatrix.Translate(0, 30)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.SquareBracket_Reversed) = New System.Drawing.Region(CaretPaths(eCaretStyle.SquareBracket_Reversed))

                CaretPaths(eCaretStyle.RoundBullet) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.RoundBullet)
                    .AddLine(0, 0, -20, 0)
                    .AddLine(-20, 0, -20, -10)
                    ' At t = 0.5 the curve reaches y = (-10 - 150 - 150 - 10) / 8 = -40, so the
                    ' dome spans -40..0 and, after the shift of 24, runs from -16 to 24, the same
                    ' span as the Chevron.
                    .AddBezier(New System.Drawing.Point(-20, -10), New System.Drawing.Point(-20, -50), New System.Drawing.Point(20, -50), New System.Drawing.Point(20, -10))
                    .AddLine(20, -10, 20, 0)
                    .AddLine(20, 0, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    CaretMatrix.Translate(0, 24)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.RoundBullet) = New System.Drawing.Region(CaretPaths(eCaretStyle.RoundBullet))

                CaretPaths(eCaretStyle.ArcArrowCCW) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.ArcArrowCCW)
                    ' The arrowhead points toward negative x, with a rectangular tail reaching to
                    ' x = 10.
                    .AddLine(0, 0, -15, -20)
                    .AddLine(-15, -20, 0, -40)
                    .AddLine(0, -40, 0, -30)
                    .AddLine(0, -30, 10, -30)
                    .AddLine(10, -30, 10, -10)
                    .AddLine(10, -10, 0, -10)
                    .AddLine(0, -10, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    ' A shift of 69 on y moves the shape to y 29..69, well inside the ring, and a
                    ' shift of 10 on x moves it to x -5..20.
                    CaretMatrix.Translate(10, 69)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.ArcArrowCCW) = New System.Drawing.Region(CaretPaths(eCaretStyle.ArcArrowCCW))

                CaretPaths(eCaretStyle.ArcArrowCW) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.ArcArrowCW)
                    ' The mirror of ArcArrowCCW: the head points toward positive x, and the x
                    ' shift of -10 also mirrors.
                    .AddLine(0, 0, 15, -20)
                    .AddLine(15, -20, 0, -40)
                    .AddLine(0, -40, 0, -30)
                    .AddLine(0, -30, -10, -30)
                    .AddLine(-10, -30, -10, -10)
                    .AddLine(-10, -10, 0, -10)
                    .AddLine(0, -10, 0, 0)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    CaretMatrix.Translate(-10, 69)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.ArcArrowCW) = New System.Drawing.Region(CaretPaths(eCaretStyle.ArcArrowCW))

                CaretPaths(eCaretStyle.ArcArrowZero) = New System.Drawing.Drawing2D.GraphicsPath
                With CaretPaths(eCaretStyle.ArcArrowZero)
                    ' A symmetric shape with notches at (0, -5) and (0, -15), spanning y -20..0;
                    ' after the shift it sits at 39..59.
                    .AddLine(0, -5, -10, 0)
                    .AddLine(-10, 0, -10, -20)
                    .AddLine(-10, -20, 0, -15)
                    .AddLine(0, -15, 10, -20)
                    .AddLine(10, -20, 10, 0)
                    .AddLine(10, 0, 0, -5)

                    Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
                    CaretMatrix.Translate(0, 59)
                    .Transform(CaretMatrix)
                End With
                CaretRegions(eCaretStyle.ArcArrowZero) = New System.Drawing.Region(CaretPaths(eCaretStyle.ArcArrowZero))

                _InitCaretPathAndRegionsCompleted = True
            End If
            Return True
        Catch ex As Exception
            ' The constructor ignores this result, so a caret can exist while some slots are still
            ' empty.
            Return False
        End Try
    End Function

    Public Shared ReadOnly Property CaretPen_Border As System.Drawing.Pen
        Get
            Return _CaretPen_Border
        End Get
    End Property

    Public Shared ReadOnly Property CaretPen_Ghost As System.Drawing.Pen
        Get
            Return _CaretPen_Ghost
        End Get
    End Property

    Public Shared ReadOnly Property CaretColor_Ghost As System.Drawing.Color
        Get
            Return _CaretColor_Ghost
        End Get
    End Property

    Public Shared ReadOnly Property CaretBrush_Ghost As System.Drawing.Brush
        Get
            Return _CaretBrush_Ghost
        End Get
    End Property


    ''' <summary>
    ''' Returns the shared array itself, not a copy, so any change made to an element through it
    ''' reaches every caret.
    ''' </summary>
    Public Shared ReadOnly Property CaretPaths As System.Drawing.Drawing2D.GraphicsPath()
        Get
            Return _CaretPaths
        End Get
    End Property

    Public Shared ReadOnly Property CaretRegions As System.Drawing.Region()
        Get
            Return _CaretRegions
        End Get
    End Property

    Private Shared ReadOnly Property InitCaretPathAndRegionsCompleted As Boolean
        Get
            Return _InitCaretPathAndRegionsCompleted
        End Get
    End Property

    ''' <summary>
    ''' Supplies Display, used for Invoke, Invalidate and CenterPos, and RingHalfRadius, the radial
    ''' offset used when drawing and hit-testing.
    ''' </summary>
    Private _Ring As cRing
    Public ReadOnly Property Ring As cRing
        Get
            Return _Ring
        End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Private _Type As eCaretType
    Public ReadOnly Property Type As eCaretType
        Get
            Return _Type
        End Get
    End Property

    Private _Style As eCaretStyle
    Public ReadOnly Property Style As eCaretStyle
        Get
            Return _Style
        End Get
    End Property

    Private _CaretColor As System.Drawing.Color
    Public ReadOnly Property CaretColor As System.Drawing.Color
        Get
            Return _CaretColor
        End Get
    End Property

    Private _CaretBrush As System.Drawing.Brush
    Public ReadOnly Property CaretBrush As System.Drawing.Brush
        Get
            Return _CaretBrush
        End Get
    End Property

    Private _Selectable As Boolean
    Public ReadOnly Property Selectable As Boolean
        Get
            Return _Selectable
        End Get
    End Property

    ''' <summary>
    ''' Tenths of a degree: Draw and IsCollision divide by 10, so 900 places the caret at 90
    ''' degrees.
    ''' </summary>
    Private _Value As Integer
    Public ReadOnly Property Value As Integer
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' Draw returns False without painting while this is False.
    ''' </summary>
    Private _Active As Boolean = True
    Public ReadOnly Property Active As Boolean
        Get
            Return _Active
        End Get
    End Property


    ''' <summary>
    ''' Builds the shared shapes first, so the arrays exist before Draw or IsCollision index them.
    ''' Each instance gets its own brush in the given colour.
    ''' </summary>
    Public Sub New(ByVal mRing As cRing, ByVal mName As String, ByVal mType As eCaretType, ByVal mStyle As eCaretStyle, ByVal mColor As System.Drawing.Color, ByVal mInitialValue As Integer)
        InitCaretPathAndRegions()
        _Ring = mRing
        _Name = mName
        _Type = mType
        Select Case Type
            Case Is = eCaretType.Action : _Selectable = True
            Case Is = eCaretType.Configuration : _Selectable = True
            Case Is = eCaretType.Telemetry : _Selectable = False
            ' Reached only by an eCaretType value outside the three named members.
            Case Else : _Selectable = False
        End Select
        _Style = mStyle
        _CaretColor = mColor
        _CaretBrush = New Drawing.SolidBrush(CaretColor)
        _Value = mInitialValue
    End Sub

    ''' <summary>
    ''' Matches UpdateValue's signature, so Invoke can call it back with both arguments boxed in
    ''' order.
    ''' </summary>
    Public Delegate Function DELEGATE_UpdateValue(ByVal NewValue As Integer, ByVal TriggerUpdateEvent As Boolean) As Boolean
    ''' <summary>
    ''' Returns True when the value is unchanged or was stored, and False when an event handler
    ''' throws, in which case the value stays as it was. The event fires only when
    ''' TriggerUpdateEvent is True.
    ''' </summary>
    Public Function UpdateValue(ByVal NewValue As Integer, Optional ByVal TriggerUpdateEvent As Boolean = False) As Boolean
        ' An unchanged value returns early on any thread, with no Invoke and no event.
        If NewValue = Value Then Return True
        If Ring IsNot Nothing AndAlso Ring.Display IsNot Nothing AndAlso Ring.Display.InvokeRequired Then
            ' Invoke blocks until the display's thread has run the call, then hands its Boolean
            ' result back to this caller.
            Return CBool(Ring.Display.Invoke(New DELEGATE_UpdateValue(AddressOf UpdateValue), New Object() {NewValue, TriggerUpdateEvent}))
        End If
        Try
            If TriggerUpdateEvent Then
                RaiseEvent eUpdated(Me, New cCaret.cEventArgsCaretUpdate(NewValue, Value))
            End If
            ' Assigned after the event, so handlers that read Value still see the old value.
            _Value = NewValue
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Delegate Function DELEGATE_UpdateStyle(ByVal NewStyle As eCaretStyle) As Boolean
    ''' <summary>
    ''' Uses the same thread marshalling as UpdateValue, then repaints the display and its child
    ''' controls so the new shape shows at once.
    ''' </summary>
    Public Function UpdateStyle(ByVal NewStyle As eCaretStyle) As Boolean
        If NewStyle = Style Then Return True
        If Ring IsNot Nothing AndAlso Ring.Display IsNot Nothing AndAlso Ring.Display.InvokeRequired Then
            Return CBool(Ring.Display.Invoke(New DELEGATE_UpdateStyle(AddressOf UpdateStyle), New Object() {NewStyle}))
        End If
        Try
            ' The style is stored before the repaint call, so a False result from a failed repaint
            ' still leaves the new style in place.
            _Style = NewStyle
            Ring.Display.Invalidate(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the state actually flips, and False when it already matches; the
    ''' Update methods above instead return True for an unchanged value.
    ''' </summary>
    Public Function UpdateActive(Optional ByVal NewState As Boolean = True) As Boolean
        Try
            If Active = NewState Then Return False
            _Active = NewState
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Event eUpdated(ByVal sender As cCaret, ByVal e As cEventArgsCaretUpdate)

    ''' <summary>
    ''' Places the style's region where Draw would paint it, measured from the display's CenterPos
    ''' rather than from a graphics origin, and tests whether the point lies inside it.
    ''' </summary>
    Public Function IsCollision(ByVal Location As System.Drawing.Point) As Boolean
        Try
            ' A clone is used because Transform alters the region in place, and the shared region
            ' must stay in its base position for the next caret.
            Dim CaretRegion As System.Drawing.Region = CaretRegions(Style).Clone
            Dim CaretMatrix As New System.Drawing.Drawing2D.Matrix
            CaretMatrix.Translate(Ring.Display.CenterPos.X, Ring.Display.CenterPos.Y)
            ' The translate and rotate calls default to prepend order, so a point is moved out by
            ' the radius first, then rotated, then moved to the centre. For Value 900 the anchor
            ' (0, -R) rotates to (R, 0), to the right of the centre. The / operator divides as
            ' floating point, so 905 gives 90.5 degrees.
            CaretMatrix.Rotate(Value / 10)
            CaretMatrix.Translate(0, -Ring.RingHalfRadius)
            CaretRegion.Transform(CaretMatrix)
            Dim Hit As Boolean = CaretRegion.IsVisible(Location)
            CaretRegion.Dispose()
            CaretMatrix.Dispose()
            Return Hit
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rotates about the graphics object's current origin, so a caller that wants the drawing to
    ''' match IsCollision has to have moved that origin to the display's CenterPos. A ghost is drawn
    ''' in the ghost colours, at AlternativeAngle when one is given; that angle is in plain degrees,
    ''' not tenths.
    ''' </summary>
    Public Function Draw(ByRef g As System.Drawing.Graphics, Optional ByVal Ghost As Boolean = False, Optional ByVal AlternativeAngle As Double = Double.NaN) As Boolean
        Try
            If Not Active Then Return False
            Dim CaretAngle As Double = Value / 10
            If Ghost AndAlso Not Double.IsNaN(AlternativeAngle) Then
                g.RotateTransform(AlternativeAngle)
            Else
                g.RotateTransform(CaretAngle)
            End If
            g.TranslateTransform(0, -Ring.RingHalfRadius)
            If Ghost Then
                g.FillRegion(CaretBrush_Ghost, CaretRegions(Style))
                g.DrawPath(CaretPen_Ghost, CaretPaths(Style))
            Else
                g.FillRegion(CaretBrush, CaretRegions(Style))
                g.DrawPath(CaretPen_Border, CaretPaths(Style))
            End If
            ' The offset and then the rotation are undone in reverse order, so g returns to the
            ' transform it had and the next caret drawn starts from the same origin.
            g.TranslateTransform(0, Ring.RingHalfRadius)
            If Ghost AndAlso Not Double.IsNaN(AlternativeAngle) Then
                g.RotateTransform(-AlternativeAngle)
            Else
                g.RotateTransform(-CaretAngle)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
