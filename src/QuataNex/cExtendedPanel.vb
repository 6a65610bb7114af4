' Draws a panel that acts as an image-skinned button with pressable regions. The constructor takes
' at-rest, highlighted, disabled and region/image pressed-down sources. It widens them with
' ReformImage when a larger size is requested, then uses ReplaceColor and FixImageFormat to build
' one recolored copy per ImageGroup into DisplayImages and DisplayImageRegionPressedDownPairs.
' Focus, mouse-enter/leave and mouse button handlers then set the Highlighted and Pressed flags,
' and UpdateDisplay picks the background from the CurrentStatus row of those tables. A left press
' hit-tests the current group's regions, puts that region's image into the PressedDown cell and
' raises the custom events with the region ID, while UpdateStatus switches rows and recolors the
' label text.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms

''' <summary>
''' The handlers are attached inside the constructor, after DisplayImages and
''' DisplayImageRegionPressedDownPairs are filled, so UpdateDisplay and DetermineRegionPressed never
''' run against empty tables.
''' </summary>
Public Class cExtendedPanel
    Inherits BufferedPanel
    '============================================================================================================================'
    '============================================================================================================================'
    '*** METHODS'
    'SEND TO CLONE OBJECT for DISPLAY'
    'GIVE LOCAL FOCUS'
    'UPDATE DISPLAY'
    'UPDATE PRESSED'
    'WAS CLICKED'
    '*** RADIAL METHODS'
    'DETERMINE REGION WAS PRESSED (Point)'
    'DETERMINE REGION WAS PRESSED (X,Y)'
    '============================================================================================================================'
    '============================================================================================================================'
    '*** PROPERTIES'
    '--- PRIVATE'
    'S_NO REGION SELECTED'
    'NO SIZE SELECTED'
    'DEFAULT_SIZE_EXTENDEDBUTTONPANEL (BOTH AS CST AND AS a DEFAULT variable)'
    'DEFAULT PANEL FONT'
    '--- PROTECTED'
    '============================================================================================================================'
    '============================================================================================================================'
    '*** CHILDREN'
    '-- cControlBox'
    '============================================================================================================================'
    '============================================================================================================================'
    '*** EVENTS'
    'CLICKED'
    'PRESSED DOWN'
    'PRESSED UP'
    '============================================================================================================================'
    '============================================================================================================================'
    '*** DECLARATIONS'
    '-- SHARED AND CONSTANTS'
    Public Const CST_Default_Shadow_Opacity As Integer = 83
    ''' <summary>
    ''' Sentinel returned by DetermineRegionPressed when no region contains the point: ID -1 and no
    ''' image, with a region cloned from cImageRegionPair.CST_DefaultRegion by the two-argument
    ''' constructor. The property initializer runs once, so every caller gets the same instance, and
    ''' it is also the starting value of RegionPressed.
    ''' </summary>
    Public Shared ReadOnly Property CST_NoRegionSelected As cImageRegionPair = New cImageRegionPair(-1, Nothing)
    ''' <summary>
    ''' Never assigned, so it holds the default Size; FixImageFormat compares against it to detect
    ''' an omitted FinalSize, since an omitted optional Size is that same default.
    ''' </summary>
    Private Shared ReadOnly _CST_NoSize As Size
    Public Shared ReadOnly Property CST_NoSize As Size
        Get
            Return _CST_NoSize
        End Get
    End Property
    ''' <summary>
    ''' Base panel size. The constructor multiplies only the width for the larger cControlBox sizes
    ''' and keeps the height at this value, and ReformImage is called only when the width differs
    ''' from it.
    ''' </summary>
    Private Shared ReadOnly _DefaultSizeExtendedPanel As New Size(100, 32)
    Public Shared ReadOnly Property DefaultSizeExtendedPanel As Size
        Get
            Return _DefaultSizeExtendedPanel
        End Get
    End Property
    ''' <summary>
    ''' Shared font instances handed to every panel's label; the constructor picks one of the three
    ''' from the TextSize argument.
    ''' </summary>
    Private Shared ReadOnly _ControlFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
    Public Shared ReadOnly Property ControlFont As Font
        Get
            Return _ControlFont
        End Get
    End Property
    Private Shared ReadOnly _ControlFont_Small As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
    Public Shared ReadOnly Property ControlFont_Small As Font
        Get
            Return _ControlFont_Small
        End Get
    End Property
    Private Shared ReadOnly _ControlFont_Smaller As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
    Public Shared ReadOnly Property ControlFont_Smaller As Font
        Get
            Return _ControlFont_Smaller
        End Get
    End Property
    ''' <summary>
    ''' Label text color for the normal case, and for the white text box case while the status is
    ''' ResetNeeded.
    ''' </summary>
    Private Shared ReadOnly _ControlFontColor As Color = Color.White
    Public Shared ReadOnly Property ControlFontColor As Color
        Get
            Return _ControlFontColor
        End Get
    End Property
    Private Shared ReadOnly _ControlBackColor As Color = Color.FromArgb(59, 59, 59)
    Public Shared ReadOnly Property ControlBackColor As Color
        Get
            Return _ControlBackColor
        End Get
    End Property
    ''' <summary>
    ''' Label text color used in white text box mode for every status except ResetNeeded; see the
    ''' constructor and UpdateStatus.
    ''' </summary>
    Private Shared ReadOnly _ControlFontColorWhiteTextBox As Color = Color.FromArgb(59, 59, 59)
    Public Shared ReadOnly Property ControlFontColorWhiteTextBox As Color
        Get
            Return _ControlFontColorWhiteTextBox
        End Get
    End Property
    Private Shared ReadOnly _ControlBackColorWhiteTextBox As Color = Color.White
    Public Shared ReadOnly Property ControlBackColorWhiteTextBox As Color
        Get
            Return _ControlBackColorWhiteTextBox
        End Get
    End Property
    Private Shared ReadOnly _MenuBackColor As Color = Color.FromArgb(114, 114, 114)
    Public Shared ReadOnly Property MenuBackColor As Color
        Get
            Return _MenuBackColor
        End Get
    End Property

    ''' <summary>
    ''' This and the next five colors form the constructor's CST_CurrentStandardNeverChange array,
    ''' which is the list of source colors ReplaceColor looks for in the skin images. Position i in
    ''' that list is replaced by position i of the chosen group palette.
    ''' </summary>
    Private Shared ReadOnly _ColorHighlight As Color = Color.FromArgb(255, 0, 255)
    Public Shared ReadOnly Property ColorHighlight As Color
        Get
            Return _ColorHighlight
        End Get
    End Property
    Private Shared ReadOnly _ColorShadow As Color = Color.FromArgb(0, 255, 0)
    Public Shared ReadOnly Property ColorShadow As Color
        Get
            Return _ColorShadow
        End Get
    End Property
    Private Shared ReadOnly _ColorTextBg As Color = Color.FromArgb(255, 255, 0)
    Public Shared ReadOnly Property ColorTextBg As Color
        Get
            Return _ColorTextBg
        End Get
    End Property
    Private Shared ReadOnly _ColorControlsFg As Color = Color.FromArgb(0, 255, 255)
    Public Shared ReadOnly Property ColorControlsFg As Color
        Get
            Return _ColorControlsFg
        End Get
    End Property
    Private Shared ReadOnly _ColorTextBg_Disabled As Color = Color.FromArgb(124, 124, 0)
    Public Shared ReadOnly Property ColorTextBg_Disabled As Color
        Get
            Return _ColorTextBg_Disabled
        End Get
    End Property
    Private Shared ReadOnly _ColorControlsFg_Disabled As Color = Color.FromArgb(0, 124, 124)
    Public Shared ReadOnly Property ColorControlsFg_Disabled As Color
        Get
            Return _ColorControlsFg_Disabled
        End Get
    End Property

    Private Shared ReadOnly _RColorTextFg_ResetNeeded As Color = Color.White
    Public Shared ReadOnly Property RColorTextFg_ResetNeeded As Color
        Get
            Return _RColorTextFg_ResetNeeded
        End Get
    End Property
    ''' <summary>
    ''' These three backgrounds fill the third slot of the Standard, Changed and ResetNeeded
    ''' palettes. For example, a pixel equal to ColorTextBg in a source image becomes
    ''' RColorTextBg_Changed in the Changed group's images.
    ''' </summary>
    Private Shared ReadOnly _RColorTextBg_Standard As Color = Color.FromArgb(255, 255, 255)
    Public Shared ReadOnly Property RColorTextBg_Standard As Color
        Get
            Return _RColorTextBg_Standard
        End Get
    End Property
    Private Shared ReadOnly _RColorTextBg_Changed As Color = Color.FromArgb(240, 220, 120)
    Public Shared ReadOnly Property RColorTextBg_Changed As Color
        Get
            Return _RColorTextBg_Changed
        End Get
    End Property
    Private Shared ReadOnly _RColorTextBg_ResetNeeded As Color = Color.FromArgb(240, 160, 60)
    Public Shared ReadOnly Property RColorTextBg_ResetNeeded As Color
        Get
            Return _RColorTextBg_ResetNeeded
        End Get
    End Property

    ''' <summary>
    ''' Label offset while not pressed. UpdateDisplay switches between this and
    ''' LabelLocationPressed.
    ''' </summary>
    Private Shared ReadOnly _LabelLocationAtRest As Point = New Point(0, 0)
    Public Shared ReadOnly Property LabelLocationAtRest As Point
        Get
            Return _LabelLocationAtRest
        End Get
    End Property
    ''' <summary>
    ''' Offset used while pressed: moving the label 2 pixels right and down makes the text appear to
    ''' sink with the button image.
    ''' </summary>
    Private Shared ReadOnly _LabelLocationPressed As Point = New Point(2, 2)
    Public Shared ReadOnly Property LabelLocationPressed As Point
        Get
            Return _LabelLocationPressed
        End Get
    End Property

    ''' <summary>
    ''' Recolors an image by mapping OldColor(i) to NewColor(i) for every i, through a GDI+ ColorMap
    ''' remap table applied while the source is drawn onto a fresh bitmap of the same size. The
    ''' arrays must have equal counts; otherwise a message is written to the console and the same
    ''' SourceImage reference is returned unchanged. On success a new bitmap is returned, and
    ''' SourceImage itself is left for the caller to manage.
    ''' </summary>
    Public Shared Function ReplaceColor(ByVal SourceImage As Image, ByVal OldColor() As Color, ByVal NewColor() As Color, Optional ByVal TransparentColor As Color = Nothing) As Image
        ' The colors are matched by position, so a count mismatch cannot be mapped and falls to
        ' the Else branch.
        If OldColor.Count = NewColor.Count Then
            'Declarations'
            Dim colormapTable() As ColorMap = New ColorMap(OldColor.Count - 1) {}
            ' cm is rebuilt on each loop pass so every table entry is a separate ColorMap object.
            Dim cm As ColorMap
            Dim ia As New ImageAttributes
            Dim x As Integer
            'Build ColorMap'
            For x = OldColor.GetLowerBound(0) To OldColor.GetUpperBound(0)
                cm = New ColorMap
                cm.OldColor = OldColor(x)
                cm.NewColor = NewColor(x)
                colormapTable(x) = cm
            Next

            'Build ImageAttributes'
            ia.SetRemapTable(colormapTable, ColorAdjustType.Bitmap)
            ' A color key makes pixels of exactly TransparentColor fully transparent in the
            ' output; the key is skipped when the argument equals Color.Transparent. Every call in
            ' this file passes the same explicit key color.
            If TransparentColor <> Color.Transparent Then
                ia.SetColorKey(TransparentColor, TransparentColor)
            End If

            'Build Output'
            Dim SourceBitmap As Bitmap = SourceImage.Clone
            Dim NewBitmap As New Bitmap(SourceBitmap.Width, SourceBitmap.Height)
            Dim g As Graphics = Graphics.FromImage(NewBitmap)
            ' r covers the whole new bitmap and the source rectangle matches it, so the copy is
            ' pixel for pixel at the same size with only the remap and key applied.
            Dim r As Rectangle = Rectangle.Round(NewBitmap.GetBounds(GraphicsUnit.Pixel))
            ' The ImageAttributes argument is what applies the remap table and color key during
            ' this draw.
            g.DrawImage(SourceBitmap, r, 0, 0, NewBitmap.Width, NewBitmap.Height, GraphicsUnit.Pixel, ia)
            g.Dispose()
            ia.Dispose()
            SourceBitmap.Dispose()
            Return NewBitmap
        Else
            Console.WriteLine(String.Format("ERR :: Unable to process image, array counts are different ({0} <> {1}){2}Returning source image instead.", OldColor.Count.ToString, NewColor.Count.ToString, vbNewLine))
            Return SourceImage
        End If
    End Function
    ''' <summary>
    ''' Redraws SourceImage into a new 32bppPArgb bitmap, scaled to FinalSize when one is given and
    ''' at the source size otherwise. The constructor passes every display image through this, so
    ''' all stored images share one pixel format. For example, a 200x32 source with FinalSize
    ''' omitted yields a 200x32 premultiplied bitmap.
    ''' </summary>
    Public Shared Function FixImageFormat(ByVal SourceImage As Image, Optional ByVal FinalSize As Size = Nothing) As Image
        ' An omitted FinalSize equals CST_NoSize, since both are the default Size, and is replaced
        ' by the source size.
        If CST_NoSize.Equals(FinalSize) Then FinalSize = SourceImage.Size
        Dim NewImage As New Bitmap(FinalSize.Width, FinalSize.Height, PixelFormat.Format32bppPArgb)
        Dim ThisG As Graphics = Graphics.FromImage(NewImage)
        ' DrawImage with a width and height scales the whole source into the target rectangle.
        ThisG.DrawImage(SourceImage, 0, 0, FinalSize.Width, FinalSize.Height)
        ThisG.Dispose()
        Return NewImage
    End Function
    ''' <summary>
    ''' Indexes into ReformImage's RenderSection flags; a caller's Boolean array must list the nine
    ''' sections in this order.
    ''' </summary>
    Private Enum eRenderSections
        TopLeft = 0
        TopRight = 1
        BottomLeft = 2
        BottomRight = 3
        MiddleLeft = 4
        MiddleRight = 5
        MiddleTop = 6
        MiddleBottom = 7
        MiddleMiddle = 8
    End Enum
    ''' <summary>
    ''' Default strip thickness: edges and the center are sampled one pixel thick and tiled.
    ''' </summary>
    Private Shared ReadOnly Property CST_ReformImage_DefaultSlice As Size = New Size(1, 1)
    ''' <summary>
    ''' Default flags: all nine sections drawn. Arrays with fewer than nine entries also fall back
    ''' to this.
    ''' </summary>
    Private Shared ReadOnly Property CST_ReformImage_DefaultRender As Boolean() = {True, True, True, True, True, True, True, True, True}
    ''' <summary>
    ''' Stretches an image in nine-slice style. CutOff1 gives the size of the top-left corner, which
    ''' is the left column width and top row height, and CutOff2 gives the size of the bottom-right
    ''' corner. A SliceSize strip is sampled from the middle of each edge and from the center,
    ''' turned into a TextureBrush and tiled over the matching area of the destination, and then the
    ''' four corners are copied unscaled. On any exception a message is written to the console and
    ''' the same SrcImage reference is returned.
    ''' </summary>
    Public Shared Function ReformImage(ByVal SrcImage As Drawing.Image, ByVal NewSize As Size, _
                            ByVal CutOff1 As Size, ByVal CutOff2 As Size, _
                            Optional ByVal SliceSize As Size = Nothing, Optional ByVal RenderSection() As Boolean = Nothing)
        Try
            ' Comparing with Nothing tests for the default Size, so an omitted SliceSize becomes
            ' 1x1.
            If SliceSize = Nothing Then SliceSize = CST_ReformImage_DefaultSlice
            If RenderSection Is Nothing Then RenderSection = CST_ReformImage_DefaultRender
            ' A short flag array would be indexed past its end below, so it is swapped for the
            ' all-true default.
            If RenderSection.Count < 9 Then RenderSection = CST_ReformImage_DefaultRender

            ' DestImage is the result. The five scratch bitmaps below each hold one sampled strip:
            ' the left and right edge strips are a corner width wide and SliceSize high, the top
            ' and bottom strips are SliceSize wide and a corner height high, and the center is
            ' SliceSize.
            Dim DestImage As New Bitmap(NewSize.Width, NewSize.Height, PixelFormat.Format32bppPArgb)
            Dim HalfToRepeatLeftRight As New Bitmap(CutOff1.Width, SliceSize.Height, PixelFormat.Format32bppPArgb)
            Dim HalfToRepeatRightLeft As New Bitmap(CutOff2.Width, SliceSize.Height, PixelFormat.Format32bppPArgb)
            Dim HalfToRepeatUpDown As New Bitmap(SliceSize.Width, CutOff1.Height, PixelFormat.Format32bppPArgb)
            Dim HalfToRepeatDownUp As New Bitmap(SliceSize.Width, CutOff2.Height, PixelFormat.Format32bppPArgb)
            Dim MiddleImage As New Bitmap(SliceSize.Width, SliceSize.Height, PixelFormat.Format32bppPArgb)
            Dim g As Graphics = Graphics.FromImage(DestImage)
            Dim gHalfToRepeatLeftRight As Graphics = Graphics.FromImage(HalfToRepeatLeftRight)
            Dim gHalfToRepeatRightLeft As Graphics = Graphics.FromImage(HalfToRepeatRightLeft)
            Dim gHalfToRepeatUpDown As Graphics = Graphics.FromImage(HalfToRepeatUpDown)
            Dim gHalfToRepeatDownUp As Graphics = Graphics.FromImage(HalfToRepeatDownUp)
            Dim gMiddleImage As Graphics = Graphics.FromImage(MiddleImage)
            ' Samples the left edge strip from the vertical middle of the space between the
            ' corners. With a 100x32 source, 10x10 cutoffs and a 2x2 slice, y = ((32 - 10 - 10 -
            ' 2) / 2) + 10 = 15, so rows 15 to 16 of the left 10 columns are copied. When the flag
            ' is off, the strip stays blank, but the brush is still created so the disposal loop
            ' can treat every brush the same way.
            If RenderSection(eRenderSections.MiddleLeft) Then gHalfToRepeatLeftRight.DrawImage(SrcImage, _
                                        New Rectangle(0, 0, CutOff1.Width, SliceSize.Height), _
                        New Rectangle(0, ((SrcImage.Height - CutOff1.Height - CutOff2.Height - SliceSize.Height) / 2) + CutOff1.Height, _
                                            CutOff1.Width, SliceSize.Height), _
                        GraphicsUnit.Pixel)
            ' The brush is built after its strip has been drawn so the tile holds the sampled
            ' pixels.
            Dim HalfToRepeatLeftRightBrush As Brush = New TextureBrush(HalfToRepeatLeftRight)

            ' The right edge strip comes from the last CutOff2.Width columns at the same vertical
            ' middle as the left strip.
            If RenderSection(eRenderSections.MiddleRight) Then gHalfToRepeatRightLeft.DrawImage(SrcImage, _
                                        New Rectangle(0, 0, CutOff2.Width, SliceSize.Height), _
                        New Rectangle(SrcImage.Width - CutOff2.Width, ((SrcImage.Height - CutOff1.Height - CutOff2.Height - SliceSize.Height) / 2) + CutOff1.Height, _
                                            CutOff2.Width, SliceSize.Height), _
                        GraphicsUnit.Pixel)
            Dim HalfToRepeatRightLeftBrush As Brush = New TextureBrush(HalfToRepeatRightLeft)

            ' The top strip is taken from the horizontal middle between the corners. With a
            ' 100-wide source, 10-wide cutoffs and a 2-wide slice, x = ((100 - 10 - 10 - 2) / 2) +
            ' 10 = 49.
            If RenderSection(eRenderSections.MiddleTop) Then gHalfToRepeatUpDown.DrawImage(SrcImage, _
                                        New Rectangle(0, 0, SliceSize.Width, CutOff1.Height), _
                        New Rectangle(((SrcImage.Width - CutOff1.Width - CutOff2.Width - SliceSize.Width) / 2) + CutOff1.Width, 0, _
                                            SliceSize.Width, CutOff1.Height), _
                        GraphicsUnit.Pixel)
            Dim HalfToRepeatUpDownBrush As Brush = New TextureBrush(HalfToRepeatUpDown)

            ' The bottom strip uses the same horizontal middle, taken from the last CutOff2.Height
            ' rows.
            If RenderSection(eRenderSections.MiddleBottom) Then gHalfToRepeatDownUp.DrawImage(SrcImage, _
                                        New Rectangle(0, 0, SliceSize.Width, CutOff2.Height), _
                        New Rectangle(((SrcImage.Width - CutOff1.Width - CutOff2.Width - SliceSize.Width) / 2) + CutOff1.Width, SrcImage.Height - CutOff2.Height, _
                                            SliceSize.Width, CutOff2.Height), _
                        GraphicsUnit.Pixel)
            Dim HalfToRepeatDownUpBrush As Brush = New TextureBrush(HalfToRepeatDownUp)

            ' The center sample sits at the middle of both axes, which for the example above is
            ' the 2x2 block at (49, 15).
            If RenderSection(eRenderSections.MiddleMiddle) Then gMiddleImage.DrawImage(SrcImage, _
                                        New Rectangle(0, 0, SliceSize.Width, SliceSize.Height), _
                        New Rectangle(((SrcImage.Width - CutOff1.Width - CutOff2.Width - SliceSize.Width) / 2) + CutOff1.Width, ((SrcImage.Height - CutOff1.Height - CutOff2.Height - SliceSize.Height) / 2) + CutOff1.Height, _
                                            SliceSize.Width, SliceSize.Height), _
                        GraphicsUnit.Pixel)
            Dim MiddleImageBrush As Brush = New TextureBrush(MiddleImage)

            ' A TextureBrush tiles from the Graphics origin, so the origin is moved to the area's
            ' top-left before filling to line the tile up with the area. The transform is undone
            ' afterwards so later fills and the corner draws use plain destination coordinates.
            ' Stretching the example 100x32 source to 200x32 fills x 0 to 9, y 10 to 21 here.
            If RenderSection(eRenderSections.MiddleLeft) Then
                g.TranslateTransform(0, CutOff1.Height)
                g.FillRectangle(HalfToRepeatLeftRightBrush, New Rectangle(0, 0, CutOff1.Width, DestImage.Height - CutOff1.Height - CutOff2.Height))
                g.TranslateTransform(0, -CutOff1.Height)
            End If

            ' Right edge: the origin moves to x = DestImage.Width - CutOff2.Width, which is 190
            ' for a 200-wide result with 10-wide cutoffs.
            If RenderSection(eRenderSections.MiddleRight) Then
                g.TranslateTransform(DestImage.Width - CutOff2.Width, CutOff1.Height)
                g.FillRectangle(HalfToRepeatRightLeftBrush, New Rectangle(0, 0, CutOff2.Width, DestImage.Height - CutOff1.Height - CutOff2.Height))
                g.TranslateTransform(-(DestImage.Width - CutOff2.Width), -CutOff1.Height)
            End If

            ' Top edge: filled between the corners, 200 - 10 - 10 = 180 pixels wide in the
            ' example.
            If RenderSection(eRenderSections.MiddleTop) Then
                g.TranslateTransform(CutOff1.Width, 0)
                g.FillRectangle(HalfToRepeatUpDownBrush, New Rectangle(0, 0, DestImage.Width - CutOff1.Width - CutOff2.Width, CutOff1.Height))
                g.TranslateTransform(-CutOff1.Width, 0)
            End If

            ' Bottom edge: the origin moves to the first row of the bottom corner band.
            If RenderSection(eRenderSections.MiddleBottom) Then
                g.TranslateTransform(CutOff1.Width, DestImage.Height - CutOff2.Height)
                g.FillRectangle(HalfToRepeatDownUpBrush, New Rectangle(0, 0, DestImage.Width - CutOff1.Width - CutOff2.Width, CutOff2.Height))
                g.TranslateTransform(-CutOff1.Width, -(DestImage.Height - CutOff2.Height))
            End If

            ' The center area fills everything between the four corner bands, 180x12 in the
            ' example.
            If RenderSection(eRenderSections.MiddleMiddle) Then
                g.TranslateTransform(CutOff1.Width, CutOff1.Height)
                g.FillRectangle(MiddleImageBrush, New Rectangle(0, 0, DestImage.Width - CutOff1.Width - CutOff2.Width, DestImage.Height - CutOff1.Height - CutOff2.Height))
                g.TranslateTransform(-CutOff1.Width, -CutOff1.Height)
            End If

            ' The corners are drawn after the tiled areas, at their original size and from the
            ' matching source corners, so they sit on top of any tile overlap at the seams.
            If RenderSection(eRenderSections.TopLeft) Then
                g.DrawImage(SrcImage, _
                            New Rectangle(0, 0, CutOff1.Width, CutOff1.Height), _
                            New Rectangle(0, 0, CutOff1.Width, CutOff1.Height), _
                            GraphicsUnit.Pixel)
            End If

            If RenderSection(eRenderSections.TopRight) Then
                g.DrawImage(SrcImage, _
                            New Rectangle(DestImage.Width - CutOff2.Width, 0, CutOff2.Width, CutOff1.Height), _
                            New Rectangle(SrcImage.Width - CutOff2.Width, 0, CutOff2.Width, CutOff1.Height), _
                            GraphicsUnit.Pixel)
            End If

            If RenderSection(eRenderSections.BottomLeft) Then
                g.DrawImage(SrcImage, _
                            New Rectangle(0, DestImage.Height - CutOff2.Height, CutOff1.Width, CutOff2.Height), _
                            New Rectangle(0, SrcImage.Height - CutOff2.Height, CutOff1.Width, CutOff2.Height), _
                            GraphicsUnit.Pixel)
            End If

            If RenderSection(eRenderSections.BottomRight) Then
                g.DrawImage(SrcImage, _
                            New Rectangle(DestImage.Width - CutOff2.Width, DestImage.Height - CutOff2.Height, CutOff2.Width, CutOff2.Height), _
                            New Rectangle(SrcImage.Width - CutOff2.Width, SrcImage.Height - CutOff2.Height, CutOff2.Width, CutOff2.Height), _
                            GraphicsUnit.Pixel)
            End If

            ' Disposes every scratch Graphics, brush and strip bitmap; only DestImage outlives the
            ' call.
            For Each Temporary As IDisposable In {g, gHalfToRepeatLeftRight, gHalfToRepeatRightLeft, gHalfToRepeatUpDown, gHalfToRepeatDownUp, gMiddleImage,
                                                 HalfToRepeatLeftRightBrush, HalfToRepeatRightLeftBrush, HalfToRepeatUpDownBrush, HalfToRepeatDownUpBrush, MiddleImageBrush,
                                                 HalfToRepeatLeftRight, HalfToRepeatRightLeft, HalfToRepeatUpDown, HalfToRepeatDownUp, MiddleImage}
                Temporary.Dispose()
            Next
            Return DestImage
        Catch ex As Exception
            ' Returning SrcImage means a failed stretch leaves the caller with the unstretched
            ' original, not Nothing.
            Console.WriteLine("ERR :: Could not stretch image properly :: " & ex.Message)
            Return SrcImage
        End Try
    End Function

    '============================================================================================================================'
    '============================================================================================================================'
    '*** CUSTOM EVENTS'
    Public Event eExtendedPanel_Click(ByVal sender As Object, ByVal e As ExPanelMouseEventArgs)
    ''' <summary>
    ''' Raised by a left press after the region hit test; carries the region ID and a clone of its
    ''' region.
    ''' </summary>
    Public Event eExtendedPanel_MouseDown(ByVal sender As Object, ByVal e As ExPanelMouseEventArgs)
    ''' <summary>
    ''' Raised on the release of any button other than None, before any Click event.
    ''' </summary>
    Public Event eExtendedPanel_MouseUp(ByVal sender As Object, ByVal e As ExPanelMouseEventArgs)
    ''' <summary>
    ''' Raised with the wheel delta only while focus is outside this panel; see
    ''' cExtendedPanel_MouseWheel.
    ''' </summary>
    Public Event eExtendedPanel_Scroll(ByVal sender As Object, ByVal delta As Integer)
    'BASIC CLASSES FOR REGION/IMAGE SETS'
    Public Class ExPanelMouseEventArgs
        Inherits MouseEventArgs
        ''' <summary>
        ''' Copied from cImageRegionPair.ID of the pair found by DetermineRegionPressed, which is -1
        ''' when no region matched.
        ''' </summary>
        Private _RegionID As Integer ' ID Tag Assigned to Show which Region was Clicked'
        Private _Region As Region ' Pressed Area'
        Public ReadOnly Property RegionID As Integer
            Get
                Return _RegionID
            End Get
        End Property
        Public ReadOnly Property Region As Region
            Get
                Return _Region
            End Get
        End Property
        ''' <summary>
        ''' Copies the button, click count, position and wheel delta from the original arguments, so
        ''' handlers see the same mouse data plus the region.
        ''' </summary>
        Public Sub New(ByVal mMouseEventArgs As MouseEventArgs, ByVal mRegionID As Integer, ByVal mRegion As Region)
            MyBase.New(mMouseEventArgs.Button, mMouseEventArgs.Clicks, mMouseEventArgs.X, mMouseEventArgs.Y, mMouseEventArgs.Delta)
            _RegionID = mRegionID
            _Region = mRegion
        End Sub
    End Class
    ''' <summary>
    ''' Links a pressed-down image to the region of the panel that shows it, under an ID reported in
    ''' the mouse events. UpdateImage and UpdateRegion replace the references in place; the
    ''' constructor relies on this to recolor or resize pairs after they are already in a list.
    ''' </summary>
    Public Class cImageRegionPair
        Implements ICloneable
        ''' <summary>
        ''' A 100x32 rectangle, the same as DefaultSizeExtendedPanel, used when a pair is built
        ''' without a region.
        ''' </summary>
        Public Shared ReadOnly Property CST_DefaultRegion As Region = New Region(New Rectangle(0, 0, 100, 32))
        Private _ID As Integer
        Public ReadOnly Property ID As Integer
            Get
                Return _ID
            End Get
        End Property
        Private _Image As Image
        Public ReadOnly Property Image As Image
            Get
                Return _Image
            End Get
        End Property
        Private _Region As Region
        Public ReadOnly Property Region As Region
            Get
                Return _Region
            End Get
        End Property

        ''' <summary>
        ''' Two-argument form: each pair gets its own clone of the default region, so changing one
        ''' pair's region never touches another's.
        ''' </summary>
        Public Sub New(ByVal mID As Integer, ByRef mImage As Image)
            _ID = mID
            _Image = mImage
            _Region = CST_DefaultRegion.Clone
        End Sub
        ''' <summary>
        ''' Stores the given region reference as is; no copy is made here.
        ''' </summary>
        Public Sub New(ByVal mID As Integer, ByRef mImage As Image, ByRef mRegion As Region)
            _ID = mID
            _Image = mImage
            _Region = mRegion
        End Sub
        Public Sub UpdateImage(ByRef mImage As Image)
            _Image = mImage
        End Sub
        Public Sub UpdateRegion(ByRef mRegion As Region)
            _Region = mRegion
        End Sub
#Region "CLONE"
        Public Function Clone() As Object Implements ICloneable.Clone
            ' Clones the image and the region, so the per-group copies the constructor builds can
            ' be recolored independently of the source pairs.
            Return New cImageRegionPair(ID, CType(Image.Clone, Image), Region.Clone)
        End Function
#End Region
    End Class
    'EXCEPTION CLASS HANDLING'
    Public Class ClassInitializationException
        Inherits Exception
        ''' <summary>
        ''' Shared instance with an empty message, thrown by the constructor when a caught exception
        ''' has no message.
        ''' </summary>
        Private Shared ReadOnly _CST_ClassInitialization As ClassInitializationException = New ClassInitializationException("")
        Public Shared ReadOnly Property CST_ClassInitialization As ClassInitializationException
            Get
                Return _CST_ClassInitialization
            End Get
        End Property
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
    Public Class NoImageRegionPairsException
        Inherits ClassInitializationException
        ''' <summary>
        ''' Shared instance thrown by the constructor when the pressed-down pair list is missing or
        ''' empty.
        ''' </summary>
        Private Shared ReadOnly _CST_DefaultNoImageRegionPairs As NoImageRegionPairsException = New NoImageRegionPairsException("")
        Public Shared ReadOnly Property CST_DefaultNoImageRegionPairs As NoImageRegionPairsException
            Get
                Return _CST_DefaultNoImageRegionPairs
            End Get
        End Property
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
    '============================================================================================================================'
    '*** ORIGINAL DATA CONTROLS 
    Public Enum ImageType
        'AtRest Image is Rendered with no Information'
        AtRest = 0
        'Highlighted Image is Rendered when Mouse is Hovering Over IT'
        Highlighted = 1
        'PressedDown is NOT a singular image.  It is elemental.  When clicked the Image Assosciated with the Region Pressed is Rendered.  When there are no regions for pressing down, if it is not a blank image it will exhibit a "no clickers" visual'
        PressedDown = 2
        'Disabled image is Rendered whenever the entire object is then Rendered Disabled.  I.E. we've told the computer that this should not be clicked'
        Disabled = 3
        ''' <summary>
        ''' One past the last image type, matching the second dimension of DisplayImages, which runs
        ''' 0 to 3.
        ''' </summary>
        Last = 4
    End Enum
    ''' <summary>
    ''' Row index into DisplayImages and DisplayImageRegionPressedDownPairs. Standard, Changed and
    ''' ResetNeeded each get their own recolored images, while AlternateStandard uses the alternate
    ''' images when all four are supplied and copies of the Standard ones otherwise.
    ''' </summary>
    Public Enum ImageGroup
        Standard = 0
        Changed = 1
        ResetNeeded = 2
        AlternateStandard = 3
        ''' <summary>
        ''' One past the last group; UpdateStatus accepts only values below this.
        ''' </summary>
        Last = 4
    End Enum
    '============================================================================================================================'
    '============================================================================================================================'
    '*** PUBLIC PUBLICLY ACCESSIBLE VARIABLES (Technically Objects -- and these tend to hold data).'
    Protected lblDisplayText As New Label
    'DISPLAY IMAGES LINKS'
    Public ReadOnly DisplayImages(3, 3) As Image
    'DISPLAY IMAGES REGION PRESSED DOWN LINKS'
    Public ReadOnly DisplayImageRegionPressedDownPairs(3) As LinkedList(Of cImageRegionPair)
    '============================================================================================================================'
    '============================================================================================================================'
    '*** CONSTRUCTOR'
    Public Sub New(ByVal mImageAtRest As Image, ByVal mImageHighlighted As Image, ByVal mImageRegionPressedDownPairs As LinkedList(Of cImageRegionPair), ByVal mImageDisabled As Image, _
                   ByVal mHighlight As Color, ByVal mShadowOpacity As Integer,
                   Optional ByVal mText As String = "", Optional ByVal mWhiteTextBox As Boolean = False,
                   Optional ByRef mOwner As cControlBox = Nothing, _
                   Optional ByVal mImageAlternateAtRest As Image = Nothing, Optional ByVal mImageAlternateHighlighted As Image = Nothing, Optional ByVal mImageAlternateRegionPressedDownPairs As LinkedList(Of cImageRegionPair) = Nothing, Optional ByVal mImageAlternateDisabled As Image = Nothing, _
                   Optional ByVal mSize As cControlBox.eControlBoxSize = cControlBox.eControlBoxSize.Standard, _
                   Optional ByVal TextSize As cControlBox.eTextSize = cControlBox.eTextSize.Normal, _
                   Optional ByVal mTextAlignment As ContentAlignment = ContentAlignment.MiddleLeft)
        ' Builds all display tables, then wires the handlers. The steps are: clamp the shadow,
        ' build the palettes, check the pressed pairs, pick the width, stretch if needed, recolor
        ' groups 0 to 2, fill the alternate group, then set up the label and handlers.
        ' NoImageRegionPairsException is rethrown unchanged; any other failure is rethrown as
        ' ClassInitializationException.
        Try
            'Some Basic Error Correct'
            mShadowOpacity = Math.Min(Math.Max(mShadowOpacity, 0), 255)
            ' The opacity has just been clamped to 0..255 (for example 300 becomes 255 and -5
            ' becomes 0) and becomes the alpha of a black shadow color.
            Dim CST_Shadow As New Color
            CST_Shadow = Color.FromArgb(mShadowOpacity, Color.Black.R, Color.Black.G, Color.Black.B)
            '============================================================================================================================'
            '*** SET CONSTANT AND STANDARD COLOR SCHEMES'
            Dim CST_CurrentStandardNeverChange As Color() _
                = {ColorHighlight, ColorShadow, ColorTextBg, ColorControlsFg, ColorTextBg_Disabled, ColorControlsFg_Disabled}
            ' Palettes run parallel to CST_CurrentStandardNeverChange: slot 0 becomes mHighlight,
            ' slot 1 the shadow, slot 2 the group's text background, slot 3 white, and slots 4 and
            ' 5 a grey. The three group palettes differ only in slot 2.
            Dim CST_CurrentStandardOriginal As Color() _
                = {mHighlight, CST_Shadow, RColorTextBg_Standard, Color.White, Color.FromArgb(124, 124, 124), Color.FromArgb(124, 124, 124)}
            Dim CST_CurrentStandardChanged As Color() _
                = {mHighlight, CST_Shadow, RColorTextBg_Changed, Color.White, Color.FromArgb(124, 124, 124), Color.FromArgb(124, 124, 124)}
            Dim CST_CurrentStandardResetNeeded As Color() _
                = {mHighlight, CST_Shadow, RColorTextBg_ResetNeeded, Color.White, Color.FromArgb(124, 124, 124), Color.FromArgb(124, 124, 124)}
            ' Indexed by ImageGroup. The fourth entry repeats the Standard palette so
            ' AlternateStandard images are recolored like Standard ones.
            Dim CST_CurrentStandard As Color()() = _
                {CST_CurrentStandardOriginal, _
                 CST_CurrentStandardChanged, _
                 CST_CurrentStandardResetNeeded, _
                 CST_CurrentStandardOriginal} 'LAST ONE IS ONLY A DUMMY TO FIT THE MODEL DESIGNED'
            '============================================================================================================================'
            '*** DEFAULT VALUES'
            If mImageRegionPressedDownPairs IsNot Nothing AndAlso mImageRegionPressedDownPairs.Count > 0 Then ImageRegionPressedDownPairs = mImageRegionPressedDownPairs Else Throw NoImageRegionPairsException.CST_DefaultNoImageRegionPairs
            ' Stretch settings for ReformImage. The local DefaultMiddleImage size is passed as
            ' ReformImage's CutOff2, and this local DefaultSlice hides the shared property of the
            ' same name.
            Dim CST_ReformImage_DefaultCutOff As New Size(10, 10)
            Dim CST_ReformImage_DefaultMiddleImage As New Size(50, 32)
            Dim CST_ReformImage_DefaultSlice As New Size(1, 1)
            ' The height stays at the default for every size choice; only the width is scaled
            ' below.
            Dim NewSizeX As Integer = DefaultSizeExtendedPanel.Width
            Dim NewSizeY As Integer = DefaultSizeExtendedPanel.Height
            '============================================================================================================================'
            '*** IMAGE RE-SIZING "INDEX" DIMENSIONS'
            Select Case mSize
                ' Width is a whole multiple of the default: Standard gives 100, x2 gives 200, x3
                ' gives 300, x4 gives 400, and any other value falls back to 100.
                Case cControlBox.eControlBoxSize.Standard
                    NewSizeX = DefaultSizeExtendedPanel.Width
                Case cControlBox.eControlBoxSize.x2
                    NewSizeX = DefaultSizeExtendedPanel.Width + (DefaultSizeExtendedPanel.Width * 1)
                Case cControlBox.eControlBoxSize.x3
                    NewSizeX = DefaultSizeExtendedPanel.Width + (DefaultSizeExtendedPanel.Width * 2)
                Case cControlBox.eControlBoxSize.x4
                    NewSizeX = DefaultSizeExtendedPanel.Width + (DefaultSizeExtendedPanel.Width * 3)
                Case Else
                    NewSizeX = DefaultSizeExtendedPanel.Width
            End Select

            'Create a Standard New Size'
            Dim NewSize As New Size(NewSizeX, NewSizeY)
            '============================================================================================================================'
            '*** INPUT OR "SOURCE" IMAGES and RE-SIZING IMAGES'
            'Does the most basic test if the image sizes are EQUAL TO ANOTHER (indicating that no size adjustment is necessary.'
            If NewSizeX <> DefaultSizeExtendedPanel.Width Then
                ' Stretching happens only when the width changed; at the default size the source
                ' images are used as given.
                mImageAtRest = ReformImage(mImageAtRest, NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                mImageHighlighted = ReformImage(mImageHighlighted, NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                ' ImageRegionPressedDownPairs holds the caller's own list, so these pairs are
                ' changed in place. Each gets a stretched image and a full-panel rectangle region,
                ' which replaces whatever region the caller gave it.
                For Each iImageRegionPair In ImageRegionPressedDownPairs
                    Dim NewImage As Image = ReformImage(iImageRegionPair.Image, NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                    iImageRegionPair.UpdateImage(NewImage)
                    Dim NewRegion As New Region(New Rectangle(0, 0, NewSize.Width, NewSize.Height))
                    iImageRegionPair.UpdateRegion(NewRegion)
                Next
                ' The disabled image goes through the same stretch so all four image types match
                ' the new size.
                mImageDisabled = ReformImage(mImageDisabled, NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
            End If
            '============================================================================================================================'
            '*** OTHER VARIABLES INITIALIZING'
            _HasLabel = mText IsNot Nothing
            '============================================================================================================================'
            '*** REGULAR IMAGES ADJUSTMENTS -- REPLACE DEFAULT COLORS WITH STANDARD FORMATTED ONES'
            'Regular Images (both Standard Sets) Color Adjustment'
            'Also, this moves member "DisplayImages(i, 2), DisplayImagesRegionPressedDown(i)" data so that they become pointing to the STANDARD images'
            For iImageGroup = 0 To 2 'Does not include Alternate Standard -- See Below for Alternate Standard Options'
                ' Recolors the same source images once per group (Standard, Changed, ResetNeeded)
                ' with that group's palette, then converts them to 32bppPArgb. The three rows
                ' therefore differ only in the colors that the palettes change.
                DisplayImages(iImageGroup, ImageType.AtRest) _
                    = FixImageFormat(ReplaceColor(mImageAtRest, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroup), Color.FromArgb(254, 0, 254)))
                DisplayImages(iImageGroup, ImageType.Highlighted) _
                    = FixImageFormat(ReplaceColor(mImageHighlighted, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroup), Color.FromArgb(254, 0, 254)))
                DisplayImages(iImageGroup, ImageType.Disabled) _
                    = FixImageFormat(ReplaceColor(mImageDisabled, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroup), Color.FromArgb(254, 0, 254)))
                'SPECIAL CASE: PressedDown, we want to duplicate our ImageRegionPairSet BEFORE changing the records'
                DisplayImageRegionPressedDownPairs(iImageGroup) = New LinkedList(Of cImageRegionPair)
                ' Each group gets its own clones of the pairs, so recoloring one group's pressed
                ' images leaves the other groups and the caller's list unchanged.
                For Each iCurrentPair In ImageRegionPressedDownPairs
                    ' The clone is added first and then read back through Last.Value, so the
                    ' recolored image is stored on the list's copy.
                    DisplayImageRegionPressedDownPairs(iImageGroup).AddLast(iCurrentPair.Clone)
                    With DisplayImageRegionPressedDownPairs(iImageGroup).Last.Value
                        'Will later assign it onto the DisplayImages(iImageGroup, ImageType.PressedDown) global'
                        Dim NewImage As Image = FixImageFormat( _
                            ReplaceColor(DisplayImageRegionPressedDownPairs(iImageGroup).Last.Value.Image, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroup), Color.FromArgb(254, 0, 254)))
                        ' Only the image is replaced; the cloned region keeps the hit area for
                        ' this group.
                        .UpdateImage(NewImage)
                    End With
                Next
                ' The PressedDown cell starts as the first pair's image; UpdatePressed overwrites
                ' it on each left press. First is never empty here because the list was checked
                ' for Count > 0 above.
                DisplayImages(iImageGroup, ImageType.PressedDown) = DisplayImageRegionPressedDownPairs(iImageGroup).First.Value.Image
            Next
            '============================================================================================================================'
            '*** ALTERNATE STANDARD GROUP EXTENDS STANDARD GROUP AND ADDS NO NEW DATA'
            'Alternate Standard Images extend point to the same images as ALL Standard Images Color Adjustment'
            Dim iImageGroupAlt As Integer = ImageGroup.AlternateStandard
            ' The alternate set is used only when all four alternate inputs are supplied; if any
            ' one is Nothing, the alternate group is built from the Standard sources instead.
            If mImageAlternateAtRest IsNot Nothing AndAlso mImageAlternateHighlighted IsNot Nothing AndAlso mImageAlternateRegionPressedDownPairs IsNot Nothing AndAlso mImageAlternateDisabled IsNot Nothing Then
                ' Alternate images are stored as given and then stretched and recolored below.
                ' Their pressed pairs are cloned from the caller's alternate list and keep its
                ' regions unless the width changes.
                DisplayImages(iImageGroupAlt, ImageType.AtRest) = mImageAlternateAtRest
                DisplayImages(iImageGroupAlt, ImageType.Highlighted) = mImageAlternateHighlighted
                DisplayImages(iImageGroupAlt, ImageType.Disabled) = mImageAlternateDisabled
                'SPECIAL CASE: PressedDown is a LinkedList DESCRIBING A SET OF REGIONS.  We want to define the region array before assigning either a NEW or DEFAULT ImageGroup.AlternateStandard object'
                DisplayImageRegionPressedDownPairs(ImageGroup.AlternateStandard) = New LinkedList(Of cImageRegionPair)
                For Each iCurrentPair As cImageRegionPair In mImageAlternateRegionPressedDownPairs
                    DisplayImageRegionPressedDownPairs(iImageGroupAlt).AddLast(iCurrentPair.Clone)
                Next
                'There's an alteration needed to the objects only IF the size is NOT the same as the default size, but THEY ARE ALIASED, so alterations HERE are equal to alterations ABOVE'
                If NewSizeX <> DefaultSizeExtendedPanel.Width Then
                    ' The same stretch as the standard sources, applied here after assignment
                    ' because the alternate images were not part of the earlier resize step.
                    DisplayImages(iImageGroupAlt, ImageType.AtRest) = ReformImage(DisplayImages(iImageGroupAlt, ImageType.AtRest), NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                    DisplayImages(iImageGroupAlt, ImageType.Highlighted) = ReformImage(DisplayImages(iImageGroupAlt, ImageType.Highlighted), NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                    DisplayImages(iImageGroupAlt, ImageType.Disabled) = ReformImage(DisplayImages(iImageGroupAlt, ImageType.Disabled), NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                    For Each iImageRegionPair In DisplayImageRegionPressedDownPairs(ImageGroup.AlternateStandard)
                        Dim NewImage As Image = ReformImage(iImageRegionPair.Image, NewSize, CST_ReformImage_DefaultCutOff, CST_ReformImage_DefaultMiddleImage, CST_ReformImage_DefaultSlice)
                        iImageRegionPair.UpdateImage(NewImage)
                        Dim NewRegion As New Region(New Rectangle(0, 0, NewSize.Width, NewSize.Height))
                        ' As with the standard pairs, a resize replaces each alternate region with
                        ' a full-panel rectangle.
                        iImageRegionPair.UpdateRegion(NewRegion)
                    Next
                End If
                'CORRECTS COLOR AFTER RESIZING (IF NECESSARY)'
                DisplayImages(iImageGroupAlt, ImageType.AtRest) = FixImageFormat(ReplaceColor(DisplayImages(iImageGroupAlt, ImageType.AtRest), CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroupAlt), Color.FromArgb(254, 0, 254)))
                ' Recolors with palette index 3, the duplicate of the Standard palette, then
                ' converts to 32bppPArgb.
                DisplayImages(iImageGroupAlt, ImageType.Highlighted) = FixImageFormat(ReplaceColor(DisplayImages(iImageGroupAlt, ImageType.Highlighted), CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroupAlt), Color.FromArgb(254, 0, 254)))
                DisplayImages(iImageGroupAlt, ImageType.Disabled) = FixImageFormat(ReplaceColor(DisplayImages(iImageGroupAlt, ImageType.Disabled), CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroupAlt), Color.FromArgb(254, 0, 254)))
                ' The alternate pairs are already clones, so their images are replaced in place
                ' without touching the caller's alternate list.
                For Each iImageRegionPair As cImageRegionPair In DisplayImageRegionPressedDownPairs(iImageGroupAlt)
                    Dim NewImage As Image = FixImageFormat(ReplaceColor(iImageRegionPair.Image, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroupAlt), Color.FromArgb(254, 0, 254)))
                    iImageRegionPair.UpdateImage(NewImage)
                Next
                ' As for the other groups, the first alternate pair supplies the initial pressed
                ' image.
                DisplayImages(iImageGroupAlt, ImageType.PressedDown) = DisplayImageRegionPressedDownPairs(iImageGroupAlt).First.Value.Image
            Else
                ' In this branch the alternate row's at-rest, highlighted and disabled cells point
                ' to the same Image objects as the Standard row, so the two groups show identical
                ' bitmaps for those types.
                Dim RefImageGroup As Integer = ImageGroup.Standard
                'ALIAS All Alternate Standard Data to the Standard Group Data'
                DisplayImages(iImageGroupAlt, ImageType.AtRest) = DisplayImages(RefImageGroup, ImageType.AtRest)
                DisplayImages(iImageGroupAlt, ImageType.Highlighted) = DisplayImages(RefImageGroup, ImageType.Highlighted)
                DisplayImages(iImageGroupAlt, ImageType.Disabled) = DisplayImages(RefImageGroup, ImageType.Disabled)
                'SPECIAL CASE: PressedDown is a LinkedList, we want to define the region array before assigning either a NEW or DEFAULT ImageGroup.AlternateStandard object'
                'Even though the construct of DisplayImages is linked to ImageRegionPressedDownPairs, it's defining a UNIQUE OBJECT CLASS.  DO NOT MISTAKE FOR A DUPLICATE OF DATA -- A REFERENCE TO THE ALIASING VIRTUALIZATION IS BETTER'
                DisplayImageRegionPressedDownPairs(ImageGroup.AlternateStandard) = New LinkedList(Of cImageRegionPair)
                ' The pressed pairs are cloned again from the (possibly stretched) source list and
                ' recolored with palette 3. This gives the alternate group its own pair list and
                ' its own PressedDown cell, so UpdatePressed in one group does not alter the
                ' other.
                For Each iCurrentPair As cImageRegionPair In ImageRegionPressedDownPairs
                    DisplayImageRegionPressedDownPairs(iImageGroupAlt).AddLast(iCurrentPair.Clone)
                    With DisplayImageRegionPressedDownPairs(iImageGroupAlt).Last.Value
                        Dim NewImage As Image = _
                            ReplaceColor(DisplayImageRegionPressedDownPairs(iImageGroupAlt).Last.Value.Image, CST_CurrentStandardNeverChange, CST_CurrentStandard(iImageGroupAlt), Color.FromArgb(254, 0, 254))
                        .UpdateImage(NewImage)
                    End With
                Next
                'SPECIAL CASE: PressedDown in the Alternate Standard category is a new object'
                DisplayImages(ImageGroup.AlternateStandard, ImageType.PressedDown) = DisplayImageRegionPressedDownPairs(iImageGroupAlt).First.Value.Image
            End If
            '============================================================================================================================'
            '*** FINAL INITIALIZATIONS'
            '============================================================================================================================'
            _CurrentStatus = ImageGroup.Standard
            ' The status starts at Standard; the label color rule below depends on this.
            _WhiteTextBox = mWhiteTextBox
            ' BackgroundImageLayout None draws the background unscaled from the top-left, which
            ' suits images already built at the panel's size.
            Me.Dock = DockStyle.Right
            Me.BackColor = Color.Transparent
            Me.BackgroundImageLayout = ImageLayout.None
            'Borders are Further Adjusted GUI-Side During.  The border color is adjusted when the program deems it appropriate, for various reasons.'
            _Owner = mOwner
            ' HasLabel was set from mText IsNot Nothing, so the default empty string still creates
            ' a label; only an explicit Nothing skips it.
            If HasLabel Then
                _DisplayText = mText
                If WhiteTextBox Then
                    ' Same color rule as UpdateStatus. At this point the status is Standard, so a
                    ' white text box panel starts with ControlFontColorWhiteTextBox.
                    If CurrentStatus <> ImageGroup.ResetNeeded Then
                        lblDisplayText.ForeColor = ControlFontColorWhiteTextBox
                    Else
                        lblDisplayText.ForeColor = ControlFontColor
                    End If
                    lblDisplayText.BackColor = Color.Transparent
                Else
                    lblDisplayText.ForeColor = ControlFontColor
                    lblDisplayText.BackColor = Color.Transparent
                End If
                lblDisplayText.Dock = DockStyle.None
                lblDisplayText.AutoSize = False
                ' The label covers the whole panel area, which is why it, not the panel, receives
                ' mouse input when present.
                lblDisplayText.Size = New Point(NewSizeX, NewSizeY)
                lblDisplayText.Location = LabelLocationAtRest
                ' A TextSize outside these three cases leaves the label's default font.
                Select Case TextSize
                    Case cControlBox.eTextSize.Normal
                        lblDisplayText.Font = ControlFont
                    Case cControlBox.eTextSize.Small
                        lblDisplayText.Font = ControlFont_Small
                    Case cControlBox.eTextSize.Smaller
                        lblDisplayText.Font = ControlFont_Smaller
                End Select
                lblDisplayText.TextAlign = mTextAlignment
                lblDisplayText.Text = DisplayText
                Me.Controls.Add(lblDisplayText)
                'Handle the Click Events (Object Mimicry) for the displayed text space, but forward the rest to ME'
                AddHandler lblDisplayText.GotFocus, AddressOf cExtendedButton_FocusOrEnter
                ' The label covers the panel, so focus, enter, leave, button and wheel events are
                ' taken from the label; gaining focus and mouse enter both count as highlight.
                AddHandler lblDisplayText.MouseEnter, AddressOf cExtendedButton_FocusOrEnter
                AddHandler lblDisplayText.LostFocus, AddressOf cExtendedButton_NoFocusOrLeave
                AddHandler lblDisplayText.MouseLeave, AddressOf cExtendedButton_NoFocusOrLeave
                AddHandler lblDisplayText.MouseDown, AddressOf cExtendedPanel_MouseDown
                AddHandler lblDisplayText.MouseUp, AddressOf cExtendedPanel_MouseUp
                AddHandler lblDisplayText.MouseWheel, AddressOf cExtendedPanel_MouseWheel
            Else
                'When no label is used, use Me for ALL cases.'
                AddHandler GotFocus, AddressOf cExtendedButton_FocusOrEnter
                ' Without a label, the same handlers listen on the panel itself.
                AddHandler MouseEnter, AddressOf cExtendedButton_FocusOrEnter
                AddHandler LostFocus, AddressOf cExtendedButton_NoFocusOrLeave
                AddHandler MouseLeave, AddressOf cExtendedButton_NoFocusOrLeave
                AddHandler MouseDown, AddressOf cExtendedPanel_MouseDown
                AddHandler MouseUp, AddressOf cExtendedPanel_MouseUp
                AddHandler MouseWheel, AddressOf cExtendedPanel_MouseWheel
            End If
            '============================================================================================================================'
            '============================================================================================================================'
            '*** UPDATE THE BACKGROUND IMAGE WITH THE STANDARD "AT REST"'
            Me.BackgroundImage = DisplayImages(CurrentStatus, ImageType.AtRest)
        Catch ex As NoImageRegionPairsException
            ' Rethrown without wrapping so callers can tell a missing pair list apart from other
            ' construction failures.
            Throw ex
        Catch ex As Exception
            ' Other failures keep their message inside ClassInitializationException; the shared
            ' empty-message instance is used when no message exists.
            If ex IsNot Nothing AndAlso ex.Message IsNot Nothing Then
                Throw New ClassInitializationException(ex.Message)
            Else
                Throw ClassInitializationException.CST_ClassInitialization
            End If
        End Try
    End Sub
    '============================================================================================================================'
    '============================================================================================================================'
    '*** PUBLICLY ACCESSIBLE PROPERTIES (IE PROPERTIES ARE THE IN-BETWEEN STATE IE THOSE THAT ARE DEFINED BUT MAY CHANGE)'
    'The Parent Object '
    Private _Owner As cControlBox
    Public ReadOnly Property Owner As cControlBox
        Get
            Return _Owner
        End Get
    End Property

    'CURRENT STATUS IMAGEGROUP CALL "LOCAL" - LEGACY VARIABLE NAMING'
    Private _CurrentStatus As ImageGroup
    ''' <summary>
    ''' Selects the row of DisplayImages and DisplayImageRegionPressedDownPairs used for drawing and
    ''' hit testing; after construction only UpdateStatus changes it.
    ''' </summary>
    Public ReadOnly Property CurrentStatus As ImageGroup
        Get
            Return _CurrentStatus
        End Get
    End Property

    'IS HIGHLIGHTED '
    Private _Highlighted As Boolean = False
    ''' <summary>
    ''' Set by focus or mouse enter and cleared by lost focus or mouse leave; a release raises Click
    ''' only while this is True.
    ''' </summary>
    Public ReadOnly Property Highlighted As Boolean
        Get
            Return _Highlighted
        End Get
    End Property

    'IS PRESSED '
    Private _Pressed As Boolean = False
    ''' <summary>
    ''' Set by a left press and cleared by a left release; UpdateDisplay uses it to show the pressed
    ''' image.
    ''' </summary>
    Public ReadOnly Property Pressed As Boolean
        Get
            Return _Pressed
        End Get
    End Property

    'TEXT (IF ANY) ON PANEL'
    Private _DisplayText As String
    Public ReadOnly Property DisplayText As String
        Get
            Return _DisplayText
        End Get
    End Property
    ''' <summary>
    ''' Replaced in the constructor by whether a text was given.
    ''' </summary>
    Private _HasLabel As Boolean = True
    Public ReadOnly Property HasLabel As Boolean
        Get
            Return _HasLabel
        End Get
    End Property
    Private _WhiteTextBox As Boolean = False
    ''' <summary>
    ''' Chooses the label color rule in the constructor and in UpdateStatus.
    ''' </summary>
    Public ReadOnly Property WhiteTextBox As Boolean
        Get
            Return _WhiteTextBox
        End Get
    End Property

    '============================================================================================================================'
    '============================================================================================================================'
    '*** LOCAL PRIVATE VARIABLES'
    Private RegionPressed As cImageRegionPair = CST_NoRegionSelected
    ''' <summary>
    ''' Holds the caller's pressed-pair list as passed in; in this file it is read only by the
    ''' constructor, as the source for the per-group clones.
    ''' </summary>
    Private ImageRegionPressedDownPairs As LinkedList(Of cImageRegionPair)
    ''' <summary>
    ''' Lets UpdateText marshal itself onto the label's UI thread.
    ''' </summary>
    Public Delegate Sub DELEGATE_UpdateText(ByVal mText As String)
    ''' <summary>
    ''' When called from a thread other than the label's, the call is re-invoked on the label's
    ''' thread with the same text and Invoke waits for it to finish; on the UI thread both the
    ''' stored text and the label are updated.
    ''' </summary>
    Public Sub UpdateText(ByVal mText As String)
        If lblDisplayText.InvokeRequired Then
            lblDisplayText.Invoke(New DELEGATE_UpdateText(AddressOf UpdateText), New Object() {mText})
        Else
            _DisplayText = mText
            lblDisplayText.Text = DisplayText
        End If
    End Sub

    ''' <summary>
    ''' Picks the background from the CurrentStatus row with this priority: disabled first, then
    ''' pressed, then highlighted, then at rest. For example, an enabled panel that is both
    ''' highlighted and pressed shows the PressedDown image with the label moved to (2, 2). The
    ''' label returns to (0, 0) in every other case.
    ''' </summary>
    Private Sub UpdateDisplay(ByVal IsHighlighted As Boolean, ByVal IsPressed As Boolean)
        If Me.Enabled Then
            If IsPressed Then
                Me.BackgroundImage = DisplayImages(CurrentStatus, ImageType.PressedDown)
                lblDisplayText.Location = LabelLocationPressed
            Else
                lblDisplayText.Location = LabelLocationAtRest
                If IsHighlighted Then
                    Me.BackgroundImage = DisplayImages(CurrentStatus, ImageType.Highlighted)
                Else
                    Me.BackgroundImage = DisplayImages(CurrentStatus, ImageType.AtRest)
                End If
            End If
        Else
            Me.BackgroundImage = DisplayImages(CurrentStatus, ImageType.Disabled)
            lblDisplayText.Location = LabelLocationAtRest
        End If
    End Sub

    'I.E. mExtendedButton.UpdateEnable(True), etc.'
    Public Overridable Sub UpdateEnable(ByVal IsEnabled As Boolean)
        ' Enabled is set before the redraw because UpdateDisplay reads it to choose the disabled
        ' image.
        Me.Enabled = IsEnabled
        UpdateDisplay(Highlighted, Pressed)
    End Sub

    ''' <summary>
    ''' Writes into the current group's PressedDown cell only. With CST_NoRegionSelected the cell
    ''' receives that pair's empty image, so the pressed background is empty until a later press
    ''' hits a region.
    ''' </summary>
    Private Sub UpdatePressed(ByVal SelectedRegion As cImageRegionPair)
        DisplayImages(CurrentStatus, ImageType.PressedDown) = SelectedRegion.Image
    End Sub

    ''' <summary>
    ''' Values outside 0 to Last - 1 are ignored without error. A valid status switches the row,
    ''' reapplies the label color rule and redraws with the current flags.
    ''' </summary>
    Public Overridable Sub UpdateStatus(ByVal NewStatus As ImageGroup)
        If NewStatus >= 0 AndAlso NewStatus < ImageGroup.Last Then
            _CurrentStatus = NewStatus
            If WhiteTextBox Then
                ' In white text box mode ResetNeeded uses ControlFontColor; every other status
                ' uses ControlFontColorWhiteTextBox.
                If CurrentStatus <> ImageGroup.ResetNeeded Then
                    lblDisplayText.ForeColor = ControlFontColorWhiteTextBox
                Else
                    lblDisplayText.ForeColor = ControlFontColor
                End If
            Else
                lblDisplayText.ForeColor = ControlFontColor
            End If
            UpdateDisplay(Highlighted, Pressed)
        End If
    End Sub

    'FOCUS/ENTER EVENTS'
    Private Sub cExtendedButton_FocusOrEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Gaining focus and mouse enter share this handler, so either one shows the highlighted
        ' image.
        _Highlighted = True
        UpdateDisplay(Highlighted, Pressed)
    End Sub
    Private Sub cExtendedButton_NoFocusOrLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' Losing focus or the mouse leaving clears the highlight, which also stops the next
        ' release from raising Click.
        _Highlighted = False
        UpdateDisplay(Highlighted, Pressed)
    End Sub

    ''' <summary>
    ''' Convenience overload that wraps the coordinates in a Point.
    ''' </summary>
    Private Function DetermineRegionPressed(ByVal X As Integer, ByVal Y As Integer) As cImageRegionPair
        Return DetermineRegionPressed(New Point(X, Y))
    End Function
    ''' <summary>
    ''' Returns the first pair in the current group's list whose region contains the point, so list
    ''' order decides overlaps. After a resize every region is the full panel, so the first pair
    ''' matches any point on it. When nothing matches, the sentinel with ID -1 is returned.
    ''' </summary>
    Private Function DetermineRegionPressed(ByVal Pos As Point) As cImageRegionPair
        For Each i In DisplayImageRegionPressedDownPairs(CurrentStatus)
            If i.Region.IsVisible(Pos) Then Return i
        Next
        Return CST_NoRegionSelected
    End Function

    'MOUSE CLICK EVENTS'
    Private Sub cExtendedPanel_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only the left button presses the panel. Other buttons change nothing here, so
        ' RegionPressed keeps the value from the last left press.
        Select Case e.Button
            Case MouseButtons.Left '1'
                _Pressed = True
                ' The hit test runs before UpdatePressed and UpdateDisplay so the image shown
                ' matches the region reported in the event.
                RegionPressed = DetermineRegionPressed(e.Location)
                UpdatePressed(RegionPressed)
                UpdateDisplay(Highlighted, Pressed)
                ' A region clone is sent so handlers cannot change the region stored in the pair.
                RaiseEvent eExtendedPanel_MouseDown(Me, New ExPanelMouseEventArgs(e, RegionPressed.ID, RegionPressed.Region.Clone))
        End Select
    End Sub
    'Handle calling focus for this button so KeyPress events can occur'
    Protected Overridable Sub GiveLocalFocus()
        ' Focus goes to the label so key events reach it after a click.
        lblDisplayText.Focus()
    End Sub
    Private Sub cExtendedPanel_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.None
                'DO NOTHING'
            Case MouseButtons.Left '1'
                ' Pressed is cleared and the panel redrawn before MouseUp is raised, and Click
                ' follows only if the pointer is still over the panel or it still has focus. Both
                ' events report RegionPressed from the last left press.
                _Pressed = False
                UpdateDisplay(Highlighted, Pressed)
                RaiseEvent eExtendedPanel_MouseUp(Me, New ExPanelMouseEventArgs(e, RegionPressed.ID, RegionPressed.Region.Clone))
                'Needs to detect that the System Mouse Up was triggered upon itself -- this is where the logic can CANCEL or process valid button responsiveness'
                If Highlighted Then
                    RaiseEvent eExtendedPanel_Click(Me, New ExPanelMouseEventArgs(e, RegionPressed.ID, RegionPressed.Region.Clone))
                    GiveLocalFocus()
                End If
            ' Any other button raises MouseUp and, while highlighted, Click, without changing
            ' Pressed or the image; the region reported is whatever the last left press found.
            Case Else 'When clicking ANY key/button'
                RaiseEvent eExtendedPanel_MouseUp(Me, New ExPanelMouseEventArgs(e, RegionPressed.ID, RegionPressed.Region.Clone))
                'Needs to detect that the System Mouse Up was triggered upon itself -- this is where the logic can CANCEL or process valid button responsiveness'
                If Highlighted Then
                    RaiseEvent eExtendedPanel_Click(Me, New ExPanelMouseEventArgs(e, RegionPressed.ID, RegionPressed.Region.Clone))
                    GiveLocalFocus()
                End If
        End Select
    End Sub

    Private Sub cExtendedPanel_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' ContainsFocus is True when the panel or its label has focus, so Scroll is raised only
        ' while focus is elsewhere.
        If Not ContainsFocus Then RaiseEvent eExtendedPanel_Scroll(Me, e.Delta)
    End Sub
    '============================================================================================================================'
    '============================================================================================================================'
    '*** LOCAL PRIVATE METHODS'
    'ENABLED'
    Public Function IsEnabled() As Boolean
        ' Reports the control's Enabled state, which UpdateEnable sets.
        Return Me.Enabled
    End Function
    '============================================================================================================================'
End Class
