' Pre-renders a coloured ring into a small transparent bitmap once, in the constructor, and Draw
' then stamps that bitmap centred on whatever origin the caller's Graphics currently has. Carets
' are kept both in a hashtable keyed by name, for lookup, and in a linked list that preserves the
' order they were added. White is keyed out at draw time, so the ring's inner disc lets the
' background show through.
Imports System.Drawing.Imaging

Public Class cRing
    Public Shared ReadOnly Property CST_RingPen_Border As Pen = Pens.Black

    Public ReadOnly Property Display As cCaretDisplay

    Public ReadOnly Property Name As String
    Public ReadOnly Property Radius As Integer
    Public ReadOnly Property Width As Integer

    Public ReadOnly Property RingColor As Color

    Public ReadOnly Property RingBrush As Brush

    Public ReadOnly Property RingBorderPen As Pen

    Public ReadOnly Property RingDrawing As Bitmap
    Public ReadOnly Property RingDestRect As Rectangle
    Public ReadOnly Property RingAttribs As New ImageAttributes()

    Public ReadOnly Property RingHalfRadius As Double

    Private ReadOnly Property CaretByName As New Hashtable

    Public ReadOnly Property Carets As New LinkedList(Of cCaret)

    Public ReadOnly Property Active As Boolean = True

    Public Sub New(mDisplay As cCaretDisplay, mName As String, mRadius As Integer, mWidth As Integer, mColor As Color,
                   mBorderPen As Pen, Optional DrawBorder As Boolean = True)

        Display = mDisplay
        Name = mName
        Radius = mRadius
        Width = mWidth
        RingColor = mColor
        RingBrush = New SolidBrush(RingColor)
        RingBorderPen = mBorderPen
        ' Radius is used as the ellipse diameter; the extra 2 pixels leave a one-pixel margin on
        ' each side, e.g. Radius 40 gives a 42x42 bitmap with the ellipse spanning pixels 1 to 41.
        RingDrawing = New Bitmap(Radius + 2, Radius + 2, Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(RingDrawing)
        g.Clear(Color.Transparent)
        g.FillEllipse(RingBrush, 1, 1, Radius, Radius)
        ' The inner disc is inset by Width on every side, e.g. Radius 40 and Width 5 give a
        ' 30-pixel disc at offset 6, and it is painted white so the colour key removes it.
        g.FillEllipse(Brushes.White, Width + 1, Width + 1, Radius - Width - Width, Radius - Width - Width)
        If DrawBorder Then
            g.DrawEllipse(RingBorderPen, 1, 1, Radius, Radius)
            g.DrawEllipse(RingBorderPen, Width + 1, Width + 1, Radius - Width - Width, Radius - Width - Width)
        End If
        g.Dispose()
        _RingDestRect = New Rectangle(0, 0, RingDrawing.Size.Width, RingDrawing.Size.Height)
        ' Only pixels exactly equal to white become transparent when the bitmap is drawn.
        RingAttribs.SetColorKey(Color.White, Color.White)
        _RingHalfRadius = Radius / 2
    End Sub

    Public Function AddCaret(ByRef Caret As cCaret) As Boolean
        Try
            ' A duplicate name returns False before either collection changes, so the hashtable
            ' and list stay in step.
            If CaretByName.Contains(Caret.Name) Then Return False

            CaretByName.Add(Caret.Name, Caret)
            Carets.AddLast(Caret)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetCaret(Name As String) As cCaret
        Try
            Dim OutCaret As cCaret = Nothing
            If CaretByName.Contains(Name) Then
                OutCaret = CType(CaretByName.Item(Name), cCaret)
            End If
            Return OutCaret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Draw(ByRef g As Graphics) As Boolean
        Try
            ' Shifts back by half plus the one-pixel margin so the ring is centred on the current
            ' origin.
            g.TranslateTransform(-RingHalfRadius - 1, -RingHalfRadius - 1)
            g.DrawImage(RingDrawing, RingDestRect, 0, 0, RingDrawing.Size.Width, RingDrawing.Size.Height, GraphicsUnit.Pixel, RingAttribs)
            ' Reverses the earlier shift so the caller's origin is restored for later drawing.
            g.TranslateTransform(RingHalfRadius + 1, RingHalfRadius + 1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
