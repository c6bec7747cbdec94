Imports System.Runtime.InteropServices

''' <summary>
''' Wraps the HDC of a GDI+ Graphics so text can be drawn with GDI calls. From construction
''' until Dispose, the Graphics is locked by GetHdc and must not be drawn on. Dispose must run
''' to hand the handle back.
''' </summary>
Public NotInheritable Class NativeTextRenderer
    Implements IDisposable

    ''' <summary>
    ''' Field order matches the GDI XFORM layout and the order of Matrix.Elements (m11, m12,
    ''' m21, m22, dx, dy), so conversions copy element by element.
    ''' </summary>
    Public Structure XFORM
        Public eM11 As Single
        Public eM12 As Single
        Public eM21 As Single
        Public eM22 As Single
        Public eDx As Single
        Public eDy As Single
        Public Sub New(ByVal eM11 As Single, ByVal eM12 As Single, ByVal eM21 As Single, _
                        ByVal eM22 As Single, ByVal eDx As Single, ByVal eDy As Single)
            Me.eM11 = eM11
            Me.eM12 = eM12
            Me.eM21 = eM21
            Me.eM22 = eM22
            Me.eDx = eDx
            Me.eDy = eDy
        End Sub

        Public Sub New(ByVal m As System.Drawing.Drawing2D.Matrix)
            Me.New(m.Elements(0), m.Elements(1), _
                    m.Elements(2), m.Elements(3), _
                    m.Elements(4), m.Elements(5))
        End Sub

        Public Shared Widening Operator CType(ByVal xf As XFORM) As System.Drawing.Drawing2D.Matrix
            Return New System.Drawing.Drawing2D.Matrix(xf.eM11, xf.eM12, xf.eM21, xf.eM22, xf.eDx, xf.eDy)
        End Operator

        Public Shared Widening Operator CType(ByVal m As System.Drawing.Drawing2D.Matrix) As XFORM
            Dim elements As Single() = m.Elements
            Return New XFORM(elements(0), elements(1), elements(2), elements(3), elements(4), elements(5))
        End Operator
    End Structure

    ''' <summary>
    ''' Values are passed unchanged to SetMapMode, so they must stay equal to the GDI MM_
    ''' constants.
    ''' </summary>
    Public Enum MapModes As Integer
        MM_TEXT = 1     'Pixel

        'Device-Coordinates
        MM_LOMETRIC = 2     ' 1 unit = 0.1 mm
        MM_HIMETRIC = 3     ' 1 unit = 0.01 mm
        MM_LOENGLISH = 4    ' 1 unit = 0.01 inch
        MM_HIENGLISH = 5    ' 1 unit = 0.001 inch
        MM_TWIPS = 6        ' 1 unit = 1/20 Points * 1/72 Inch

        'Mapped with SetWindowExt Function
        MM_ISOTROPIC = 7        ' 1 unit has logical ratio 1:1
        MM_ANISOTROPIC = 8      'unequal lengths
    End Enum

    Public Class PolyData
        Property Points() As Win32.POINT()
        Property PointCounts() As Integer()
    End Class

    ''' <summary>
    ''' Size of one caller unit in device pixels: 1/96 inch on screen, 1/100 inch when printing.
    ''' Example: a 600 dpi printer gives 6, a 96 dpi screen gives 1.
    ''' </summary>
    Public ReadOnly Property DpiScale() As Single
        Get
            Return Win32.GDI.GetDeviceCaps(_hdc, Win32.GDI.LOGPIXELSX) * If(pIsPrinting, DPI_1_100, DPI_1_96)
        End Get
    End Property

    Private Declare Function MoveToEx Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal X As Int32, ByVal Y As Int32, ByVal lpPoint As IntPtr) As Boolean
    Private Declare Function LineTo Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nXEnd As Int32, ByVal nYEnd As Int32) As Boolean

    <DllImport("gdi32.dll", EntryPoint:="TextOutW")>
    Private Shared Function TextOut(ByVal hdc As IntPtr, ByVal x As Int32, ByVal y As Int32, <MarshalAs(UnmanagedType.LPWStr)> ByVal str As String, ByVal len As Int32) As Boolean
    End Function

    Private Declare Function CreateFont Lib "gdi32" _
        Alias "CreateFontA" _
        (ByVal nHeight As Integer, _
        ByVal nWidth As Integer, _
        ByVal nEscapement As Integer, _
        ByVal nOrientation As Integer, _
        ByVal fnWeight As Integer, _
        ByVal fdwItalic As UInteger, _
        ByVal fdwUnderline As UInteger, _
        ByVal fdwStrikeOut As UInteger, _
        ByVal fdwCharSet As Integer, _
        ByVal fdwOutputPrecision As UInteger, _
        ByVal fdwClipPrecision As UInteger, _
        ByVal fdwQuality As UInteger, _
        ByVal fdwPitchAndFamily As UInteger, _
        ByVal lpszFace As String) As IntPtr

    Private Declare Function SetBkMode Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal mode As Int32) As Int32
    Private Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal hgdiObj As IntPtr) As Int32
    Private Declare Function SetTextColor Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal color As Int32) As Int32

    <DllImport("gdi32.dll", EntryPoint:="GetTextExtentPoint32W")>
    Private Shared Function GetTextExtentPoint32(ByVal hdc As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal str As String, ByVal len As Int32, ByRef size As Size) As Int32
    End Function

    Private Declare Function SelectClipRgn Lib "gdi32.dll" (hdc As IntPtr, hrgn As IntPtr) As Integer
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    Declare Function SetWorldTransform Lib "gdi32" _
        Alias "SetWorldTransform" ( _
        ByVal hDC As Int32, _
        ByRef lpXform As XFORM) As Int32

    Declare Function SetTextAlign Lib "gdi32.dll" (hdc As IntPtr, fMode As UInt32) As UInt32


    ' Changes the world-to-device transformation for a specified device context (DC)
    ' using the specified mode.
    Declare Function SetGraphicsMode Lib "gdi32.dll" (hdc As IntPtr, iMode As Integer) As Integer


    ''' <summary>
    ''' TA_TOP, TA_LEFT and TA_NOUPDATECP are 0, so they can only be combined with Or and never
    ''' removed with And.
    ''' </summary>
    Private Const TA_BASELINE As Integer = 24
    Private Const TA_BOTTOM As Integer = 8
    Private Const TA_CENTER As Integer = 6
    Private Const TA_LEFT As Integer = 0
    Private Const TA_NOUPDATECP As Integer = 0
    Private Const TA_RIGHT As Integer = 2
    Private Const TA_TOP As Integer = 0
    Private Const TA_UPDATECP As Integer = 1
    Private Const TA_RTLREADING As Integer = 256

    Private Const GM_ADVANCED As Integer = 2

    Private Const OUT_DEFAULT_PRECIS As Integer = 0 ' Default font mapping behavior
    Private Const OUT_TT_PRECIS As Integer = 4 ' Use TrueType rather than bitmap font if both types of
    ' font exist for this

    ' method the system uses to clip characters that are partially outside the clipping region
    Private Const CLIP_DEFAULT_PRECIS As Integer = 0

    ' font quality
    Private Const DEFAULT_QUALITY As Integer = 0 ' Appearance of the font does not matter
    Private Const DRAFT_QUALITY As Integer = 1 ' Appearance of the font is less important than when the
    ' PROOF_QUALITY value is used. For GDI raster fonts, scaling is
    ' enabled, which means that more font sizes are available, but the
    ' quality may be lower.
    Private Const PROOF_QUALITY As Integer = 2 ' Character quality of the font is more important than exact matching
    ' of logical-font attributes. For GDI raster fonts, scaling is
    ' disabled and the font closest in size is chosen.
    Private Const NONANTIALIASED_QUALITY As Integer = 3 ' Font is never anti-aliased
    Private Const ANTIALIASED_QUALITY As Integer = 4
    Private Const CLEARTYPE_QUALITY As Integer = 5
    Private Const CLEARTYPE_NATURAL_QUALITY As Integer = 6

    Private Const VARIABLE_PITCH As Integer = 2 ' variable width (proportional) font
    Private Const FF_SWISS As Integer = 32 '(proportional font with sans serif, as Helvetica or Swiss)

    Private ReadOnly _g As Graphics
    Private _hdc As IntPtr
    ''' <summary>
    ''' Used to reset the world transform after drawing, so later GDI calls and path recording
    ''' are not scaled or rotated.
    ''' </summary>
    Private Shared ReadOnly XFormIdentity As XFORM = New XFORM(New Drawing2D.Matrix)


    Private pMapMode As MapModes = MapModes.MM_TEXT
    ''' <summary>
    ''' The setter applies the mode to the HDC at once; the field only serves the getter.
    ''' </summary>
    Public Property MapMode() As MapModes
        Get
            Return pMapMode
        End Get
        Set(ByVal value As MapModes)
            Me.pMapMode = value
            NativeTextRenderer.SetMapMode(Me._hdc, value)
        End Set
    End Property

    <DllImport("gdi32.dll")> _
    Private Shared Function SetMapMode(ByVal hdc As IntPtr, ByVal fnMapMode As Integer) As Integer
    End Function


    ''' <summary>
    ''' Multiplies the drawing point and, in GetHFont, the font height; DrawString_Org divides
    ''' it back out of the world scale.
    ''' </summary>
    Private pMapModeCorrectionX As Double = 1
    Public Property MapModeCorrectionX() As Double
        Get
            Return pMapModeCorrectionX
        End Get
        Set(ByVal value As Double)
            pMapModeCorrectionX = value
        End Set
    End Property


    Private pMapModeCorrectionY As Double = 1
    Public Property MapModeCorrectionY() As Double
        Get
            Return pMapModeCorrectionY
        End Get
        Set(ByVal value As Double)
            pMapModeCorrectionY = value
        End Set
    End Property

    ''' <summary>
    ''' Fields follow the Win32 TEXTMETRIC order; with CharSet.Auto the Char fields are two
    ''' bytes, matching the wide version of the structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure TEXTMETRIC
        Public tmHeight As Integer
        Public tmAscent As Integer
        Public tmDescent As Integer
        Public tmInternalLeading As Integer
        Public tmExternalLeading As Integer
        Public tmAveCharWidth As Integer
        Public tmMaxCharWidth As Integer
        Public tmWeight As Integer
        Public tmOverhang As Integer
        Public tmDigitizedAspectX As Integer
        Public tmDigitizedAspectY As Integer
        Public tmFirstChar As Char
        Public tmLastChar As Char
        Public tmDefaultChar As Char
        Public tmBreakChar As Char
        Public tmItalic As Byte
        Public tmUnderlined As Byte
        Public tmStruckOut As Byte
        Public tmPitchAndFamily As Byte
        Public tmCharSet As Byte
    End Structure

    <DllImport("Gdi32.dll", EntryPoint:="GetTextMetrics", CharSet:=CharSet.Auto)>
    Private Shared Function GetTextMetrics(ByVal hdc As IntPtr, _
 ByRef lptm As TEXTMETRIC) _
As Boolean
    End Function


    Private Declare Function LPtoDP Lib "gdi32.dll" (ByVal hdc As IntPtr, <[In](), Out()> ByVal lpPoints As Point(), ByVal nCount As Int32) As Boolean


    <DllImport("gdi32.dll")>
    Private Shared Function SetWindowExtEx(ByVal hdc As IntPtr, _
ByVal nXExtent As Int32, _
ByVal nYExtent As Int32, _
ByVal lpSize As IntPtr) As Boolean
    End Function


    <DllImport("gdi32.dll")>
    Private Shared Function SetViewportExtEx(ByVal hdc As IntPtr, _
ByVal nXExtent As Int32, _
ByVal nYExtent As Int32, _
ByVal lpSize As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")> _
    Private Shared Function ModifyWorldTransform( _
ByVal hdc As IntPtr, _
<[In]()> ByRef lpXform As XFORM, _
ByVal iMode As UInteger) _
As Boolean
    End Function

    Const DPI_1_96 As Single = (1 / 96)
    Const DPI_1_72 As Single = (1 / 72)
    Const DPI_1_100 As Single = (1 / 100)

    ''' <summary>
    ''' Shared by all instances and never cleared. It holds the GetFontSize result before the
    ''' map mode correction is applied, so one entry serves every correction value.
    ''' </summary>
    Private Shared pFontHeightDic As New Dictionary(Of String, Double)

    Private pIsPrinting As Boolean
    ''' <summary>
    ''' Order matters: the HDC must be taken before any GDI call, and GM_ADVANCED must be set
    ''' before SetWorldTransform, which fails in the compatible graphics mode.
    ''' </summary>
    Sub New(ByVal g As Graphics, ByVal isPrinting As Boolean)
        Me._g = g
        Me._hdc = g.GetHdc
        pIsPrinting = isPrinting

        ' Transparent background so TextOut does not fill the cell behind the text.
        SetBkMode(Me._hdc, Win32.GDI.TRANSPARENT)

        Me.MapMode = MapModes.MM_TEXT

        SetGraphicsMode(Me._hdc, GM_ADVANCED)

        ' set default text align flag to baseline
        Me.SetTextAlignBaseline()
    End Sub

    ''' <summary>
    ''' There are 1440 twips per inch. Example: 96 pixels at 96 dpi give 1440 twips.
    ''' </summary>
    Private Function ConvertPixelToTwips(ByVal lngPixel As Single, ByVal blnHorizontal As Boolean, ByVal gr As System.Drawing.Graphics) As Single
        If blnHorizontal = True Then
            ConvertPixelToTwips = lngPixel * 1440 / gr.DpiX

        Else
            ConvertPixelToTwips = lngPixel * 1440 / gr.DpiY
        End If

    End Function

    ''' <summary>
    ''' Rotation is negated before it becomes the font escapement. The width is scaled by
    ''' breitenFaktor and rounded to a whole number, e.g. 101 * 1.5 = 151.5 becomes 152.
    ''' </summary>
    Public Function MeasureString(ByVal str As String, ByVal font As Font, _
        Optional ByVal rotation As Integer = 0, Optional ByVal breitenFaktor As Double = 1) As System.Drawing.Size

        Dim strSize As New Size
        Dim hFont As IntPtr
        Dim fontHeight As Single = 0
        hFont = Me.GetHFont(font, -rotation, fontHeight)
        strSize = Me.MeasureString(str, hFont)
        DeleteObject(hFont)

        strSize.Width = strSize.Width * breitenFaktor

        Return strSize
    End Function
    ''' <summary>
    ''' Takes ownership of hFont: it is selected, used for measuring and then deleted, so the
    ''' caller must not use or delete it afterwards.
    ''' </summary>
    Public Function MeasureString(ByVal str As String, ByVal hFont As IntPtr) As System.Drawing.Size
        Dim previousFont As Integer = SelectObject(Me._hdc, hFont)
        MeasureString = Me.MeasureString(str)
        ' Deselected first, because GDI must not delete an object still selected into a DC.
        SelectObject(Me._hdc, previousFont)
        DeleteObject(hFont)
    End Function

    ''' <summary>
    ''' Measures with the font currently selected into the HDC, in logical units of the current
    ''' map mode and transform. A Nothing string throws.
    ''' </summary>
    Public Function MeasureString(ByVal str As String) As System.Drawing.Size
        Dim strSize As New Size
        GetTextExtentPoint32(Me._hdc, str, str.Length, strSize)
        Return strSize
    End Function

    ''' <summary>
    ''' reset default / base text align flag to TA_TOP | TA_LEFT
    ''' </summary>
    ''' <remarks>
    ''' default / base text align flag is named TA_TOP | TA_LEFT and has value (0),  
    ''' so we cannot remove the flags with bitwise and (&amp;)  operator
    ''' instead we must set the flag with bitwise or (|) operator
    ''' </remarks>
    Public Sub SetTextAlignTopLeft()

        SetTextAlign(Me._hdc, TA_TOP Or TA_LEFT)

    End Sub
    ''' <summary>
    ''' set text align flag to baseline
    ''' </summary>
    ''' <remarks>
    ''' text will be drawn with its baseline at the given point
    ''' </remarks>
    Public Sub SetTextAlignBaseline()
        SetTextAlign(Me._hdc, TA_NOUPDATECP Or TA_LEFT Or TA_BASELINE)
    End Sub

    ''' <summary>
    ''' Draws directly with TextOut under a scaling world transform. Nothing is drawn when
    ''' font.Size * scaleX is 4 or less.
    ''' </summary>
    Public Sub DrawString_Org(ByVal str As String, ByVal font As Font, ByVal color As Color, ByVal point As PointF, _
                              Optional ByVal rotation As Double = 0, Optional ByVal scaleX As Double = 1, Optional ByVal scaleY As Double = 1, _
                              Optional ByVal flipX As Boolean = False, Optional ByVal flipY As Boolean = False, _
                              Optional ByVal breitenFaktor As Double = 1, Optional ByVal shadow As Boolean = False, Optional ByVal shadowColor As Color = Nothing)

        Dim Faktor As Single = Me.DpiScale

        If font.Size * scaleX > 4 Then
            Dim pMt As New PointF(point.X * Me.pMapModeCorrectionX, point.Y * Me.pMapModeCorrectionY)

            Dim neoXFormMat As New System.Drawing.Drawing2D.Matrix
            Dim globalFactor As Single = 1

            ''This isn't the right thing to do. It clobbers
            ''the graphic's world transform.
            Dim fontHeight As Single = 0
            Dim hFont As IntPtr
            hFont = Me.GetHFont(font, 0, fontHeight)

            neoXFormMat.Scale(scaleX * breitenFaktor * globalFactor * Faktor / Me.pMapModeCorrectionX, scaleY * globalFactor * Faktor / Me.pMapModeCorrectionY, System.Drawing.Drawing2D.MatrixOrder.Append)

            Dim xfrm As New XFORM(neoXFormMat)

            If flipY Then
                xfrm.eM22 *= -1
                xfrm.eDy += pMt.Y * 2
            End If
            If flipX Then
                xfrm.eM11 *= -1
                xfrm.eDx += pMt.X * 2
            End If

            SetWorldTransform(Me._hdc, xfrm)
            Dim previousFont As Integer = SelectObject(Me._hdc, hFont)

            If shadow Then
                ' An omitted shadowColor arrives as an empty Color and is replaced by white.
                If shadowColor = Nothing Then shadowColor = Color.White
                Me.SetTextColor(shadowColor)

                TextOut(Me._hdc, pMt.X / scaleX / breitenFaktor + Me.MapModeCorrectionX, _
                        pMt.Y / scaleY + Me.MapModeCorrectionY, str, str.Length)
            End If

            Me.SetTextColor(color)

            TextOut(Me._hdc, pMt.X / scaleX / breitenFaktor / globalFactor * Me.pMapModeCorrectionX, _
                    pMt.Y / scaleY / globalFactor * Me.pMapModeCorrectionY, str, str.Length)

            ' Reset so later GDI calls on this HDC are not scaled.
            SetWorldTransform(Me._hdc, XFormIdentity)

            ' The font is deselected before DeleteObject, because GDI must not delete an
            ' object still selected into a DC.
            SelectObject(Me._hdc, previousFont)

            DeleteObject(hFont)
        End If
    End Sub
    ''' <summary>
    ''' Method to draw a string with a specific font into the specified grapic object on the specific position
    ''' </summary>
    ''' <param name="str">String to draw</param>
    ''' <param name="font">Font to use for drawing</param>
    ''' <param name="color">Color of the Text</param>
    ''' <param name="point">Basis point for drawing the string</param>
    ''' <param name="rotation">Rotation of text in degrees</param>
    ''' <param name="scaleX">Scaling in X</param>
    ''' <param name="scaleY">Scaling in Y</param>
    ''' <param name="flipX">flipping in X direction</param>
    ''' <param name="flipY">flippting in Y direction</param>
    ''' <param name="breitenFaktor">multiplication factor for width</param>
    ''' <param name="shadow">Flag indicating to draw a shadow under the text</param>
    ''' <param name="shadowColor">Optional color parameter in case of shadow</param>
    ''' <remarks></remarks>
    Public Sub DrawString(ByVal str As String, ByVal font As Font, ByVal color As Color, ByVal point As PointF, _
                          Optional ByVal rotation As Double = 0, Optional ByVal scaleX As Double = 1, Optional ByVal scaleY As Double = 1, _
                          Optional ByVal flipX As Boolean = False, Optional ByVal flipY As Boolean = False, _
                          Optional ByVal breitenFaktor As Double = 1, Optional ByVal shadow As Boolean = False, Optional ByVal shadowColor As Color = Nothing)

        ' Draws text as filled glyph outlines. TextOut is recorded into a path under the
        ' identity transform and flattened. It is then filled with PolyPolygon under a
        ' transform that scales, rotates and mirrors. Text whose size times scaleX times
        ' DpiScale is 5 or less is skipped; e.g. an 8 pt font at scaleX 0.5 on a 96 dpi screen
        ' gives 4.
        Dim DpiFaktor As Single = Me.DpiScale

        ' if pixel size.
        If font.Size * scaleX * DpiFaktor > 5 Then
            ' Zero factors become 1 so the divisions in the TextOut position below never
            ' divide by zero.
            If scaleX = 0 Then scaleX = 1
            If scaleY = 0 Then scaleY = 1
            If breitenFaktor = 0 Then breitenFaktor = 1

            ' From here on the scales and the point are in device pixels.
            scaleX *= DpiFaktor
            scaleY *= DpiFaktor

            Dim pMt As PointF
            pMt = New PointF(point.X * Me.pMapModeCorrectionX * DpiFaktor, point.Y * Me.pMapModeCorrectionY * DpiFaktor)

            Dim fontHeight As Single = 0
            ' Glyph outlines always come from a 200-size font; deltaScale shrinks them back to
            ' the requested size in the transform. Example: a 10 pt font gives deltaScale
            ' 0.05.
            Dim font2 As New Font(font.FontFamily, 200, font.Style)
            Dim deltaScale As Single = font.Size / font2.Size

            Dim hFont As IntPtr = Me.GetHFont(font2, 0, fontHeight)
            ' Kept so it can be reselected before hFont is deleted.
            Dim previousFont As Integer = SelectObject(Me._hdc, hFont)

            Dim neoXFormMat As New System.Drawing.Drawing2D.Matrix

            ' Append order: scale first, then rotate by rotation degrees about the device
            ' point pMt, so the anchor stays put while the text turns around it.
            neoXFormMat.Scale(scaleX * breitenFaktor * deltaScale, scaleY * deltaScale, System.Drawing.Drawing2D.MatrixOrder.Append)
            neoXFormMat.RotateAt(rotation, pMt, System.Drawing.Drawing2D.MatrixOrder.Append)

            Dim xfrm As New XFORM(neoXFormMat)

            ' The text is anchored at pMt.Y / s and the flip gives y' = -s * y + 2 * pMt.Y, so
            ' the anchor maps to pMt.Y. The text therefore flips about the horizontal line
            ' through the drawing point. flipX does the same about the vertical line.
            If flipY Then
                xfrm.eM22 *= -1
                xfrm.eDy += pMt.Y * 2
            End If
            If flipX Then
                xfrm.eM11 *= -1
                xfrm.eDx += pMt.X * 2
            End If

            ' The path must be recorded while the world transform is still identity. xfrm is
            ' applied only after GetPath, so the points are transformed once, at fill time.
            Win32.GDI.BeginPath(Me._hdc)

            ' The anchor is divided by every scale in the transform so it lands on pMt after
            ' transforming. Example: pMt.X 300, scaleX 2 and deltaScale 0.05 give 3000, and
            ' 3000 * 2 * 0.05 = 300.
            TextOut(Me._hdc, _
                    pMt.X / scaleX / breitenFaktor / deltaScale, pMt.Y / scaleY / deltaScale, _
                    str, str.Length)

            Win32.GDI.EndPath(Me._hdc)
            ' Turns the curved glyph outlines into straight segments, because PolyPolygon only
            ' takes points joined by lines.
            Win32.GDI.FlattenPath(Me._hdc)
            ' Called with no buffers, it returns only the number of points. Zero, e.g. for an
            ' empty or blank string, skips the fill but still restores the font.
            Dim pointcount As Integer = Win32.GDI.GetPath(Me._hdc, Nothing, Nothing, 0)
            If pointcount > 0 Then
                Dim pointarray(pointcount - 1) As Win32.POINT
                Dim pointtypearray(pointcount - 1) As Byte
                Win32.GDI.GetPath(Me._hdc, pointarray,
                                  pointtypearray, pointcount)

                Dim pCount As Integer = 0
                Dim polyCounts As New List(Of Integer)
                ' Splits the flat point list into closed figures. A point of type 3 (line-to
                ' plus close-figure) ends a figure and is counted in it. Points after the last
                ' such point are left out of polyCounts and are not drawn.
                For i As Integer = 0 To pointarray.Length - 1
                    ' PT_LINETO Or PT_CLOSEFIGURE
                    If pointtypearray(i) = 3 Then
                        polyCounts.Add(pCount + 1)
                        pCount = 0
                    Else
                        pCount += 1
                    End If
                Next

                SetWorldTransform(Me._hdc, xfrm)

                ' Brush and pen share the colour, so glyph edges are drawn in the fill colour.
                Dim hFillBrush As IntPtr = CreateBrush(color)
                Dim hFillPen As IntPtr = CreatePen(color)

                Dim previousBrush As IntPtr = Win32.GDI.SelectObject(Me._hdc, hFillBrush)
                Dim previousPen As IntPtr = Win32.GDI.SelectObject(Me._hdc, hFillPen)

                ' Each glyph figure is a separate polygon; holes such as the inside of an O
                ' depend on the DC's polygon fill mode.
                Win32.GDI.PolyPolygon(Me._hdc, pointarray, polyCounts.ToArray, polyCounts.Count)

                ' Deselected first, because GDI must not delete an object still selected into a DC.
                Win32.GDI.SelectObject(Me._hdc, previousBrush)
                Win32.GDI.SelectObject(Me._hdc, previousPen)
                Win32.GDI.DeleteObject(hFillBrush)
                Win32.GDI.DeleteObject(hFillPen)

                ' Restored so the next call records its path untransformed.
                SetWorldTransform(Me._hdc, XFormIdentity)

            End If
            SelectObject(Me._hdc, previousFont)
            DeleteObject(hFont)
            font2.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Hands the HDC back to the Graphics. The handle is cleared, so a second call does
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Me._hdc <> IntPtr.Zero Then
            Me._g.ReleaseHdc(Me._hdc)
            Me._hdc = IntPtr.Zero
        End If
    End Sub

    Private Sub DebugDrawCross(ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        Dim len As Integer = 15 * Me.pMapModeCorrectionX
        Dim width As Integer = 2
        Me.DrawLine(hdc, x - len, y, x + len, y, col, width)
        Me.DrawLine(hdc, x, y + len, x, y - len, col, width)
    End Sub

    Private Sub DrawLine(ByVal hdc As IntPtr, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal color As Color, ByVal width As Integer)
    End Sub


    ''' <summary>
    ''' Returns an IntPtr to a HFONT representing the object.
    ''' Also pass in a value which will receive the height of the font.
    ''' </summary>
    ''' <param name="font"></param>
    ''' <param name="resultFontHeight"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHFont(ByRef font As Font, ByVal rotation As Integer, ByRef resultFontHeight As Single) As IntPtr
        ' Returns IntPtr.Zero when anything throws; the error is logged with the font key.
        Dim hFont As IntPtr
        Dim fontDef As String = ""
        Try

            Dim escapement As Double
            Dim fontWidth As Double = 0

            fontDef = Me.GetFontDefAsString(font)

            Dim iConstantFontHeight As Single

            ' Cache lookup so the iterative GetFontSize runs once per font key.
            If Not pFontHeightDic.ContainsKey(fontDef) Then
                iConstantFontHeight = NativeTextRenderer.GetFontSize(font)
                pFontHeightDic.Add(fontDef, iConstantFontHeight)
            Else
                iConstantFontHeight = pFontHeightDic(fontDef)
            End If

            iConstantFontHeight *= Me.pMapModeCorrectionX

            ' In tenths of a degree: rotation 45 gives 450.
            escapement = rotation * 10

            resultFontHeight = -iConstantFontHeight
            ' A negative height asks GDI to match the character height rather than the cell
            ' height.
            hFont = Me.CreateFont(font, -iConstantFontHeight, fontWidth, escapement)

        Catch ex As Exception
            LogHandler.LogError(GetType(NativeTextRenderer), "Error while get hFont from font." & vbNewLine & fontDef, ex)
        End Try


        Return hFont

    End Function


    ''' <summary>
    ''' Searches for the size at which the outline of a capital A is exactly font.Size tall, so
    ''' the requested size means letter height, not em size. It makes up to 9 corrections and
    ''' stops when within 0.001. Example: size 10 with an A 7 tall is retried at about 14.29. A
    ''' font whose A has no outline measures 0 tall, and the infinite size makes the Font
    ''' constructor throw.
    ''' </summary>
    Public Shared Function GetFontSize(ByVal font As Font) As Single
        Dim fontSize As Single = font.Size
        Dim charHeight As Double
        Dim faktor As Double = 0
        Dim iStep As Integer = 1

        charHeight = NativeTextRenderer.GetCharHeight(font, "A")

        Do While System.Math.Abs(font.Size - charHeight) > 0.001 And iStep < 10
            faktor = font.Size / charHeight
            fontSize = fontSize * faktor
            charHeight = NativeTextRenderer.GetCharHeight(New Font(font.FontFamily.Name, fontSize, font.Style), "A")
            iStep += 1
        Loop

        Return fontSize
    End Function

    ''' <summary>
    ''' Returns Font Size in Pixel
    ''' </summary>
    ''' <param name="font"></param>
    ''' <param name="measureChar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCharHeight(ByVal font As Font, ByVal measureChar As String) As Double

        ' Height of the glyph outline bounds in the font's size units, without line spacing;
        ' GenericTypographic adds no padding.
        Dim path As New System.Drawing.Drawing2D.GraphicsPath()

        path.AddString(measureChar, font.FontFamily, CType(font.Style, Integer), font.Size, New Point(0, 0), StringFormat.GenericTypographic)

        Dim RecF As RectangleF = path.GetBounds()

        path.Dispose()

        Return RecF.Height
    End Function

    ''' <summary>
    ''' Returns an IntPtr to a HFONT representing the object.
    ''' This should be passed into SelectObject on your DC.
    ''' After selecting the object don’t forget to call DeleteObject on the 
    ''' HFONT or you will leak system resources.
    ''' </summary>
    ''' <param name="font"></param>
    ''' <param name="width"></param>
    ''' <param name="rotation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateFont(ByVal font As Font, _
                                ByVal height As Double, _
                                Optional ByVal width As Double = 0, _
                                Optional ByVal rotation As Double = 0
                                ) As IntPtr

        ' Only Bold changes the weight; other weights are not carried over.
        Dim weight As Integer = 400   ' default to normal font weight
        If font.Bold = True Then
            weight = 700      ' 700 represents bold weight
        End If

        ' Math.Round rounds halves to even, so a height of -12.5 becomes -12. A True attribute
        ' converts to a nonzero value, which GDI treats as set. The same angle is used for
        ' escapement and orientation.
        Return CreateFont(CType(System.Math.Round(height), Integer), _
               CType(System.Math.Round(width), Integer), _
                CType(System.Math.Round(rotation), Integer), _
                CType(System.Math.Round(rotation), Integer), _
                 weight, _
                CUInt(font.Italic), _
                CUInt(font.Underline), _
                CUInt(font.Strikeout), _
            font.GdiCharSet, _
            OUT_DEFAULT_PRECIS, _
            CLIP_DEFAULT_PRECIS, _
            DEFAULT_QUALITY, _
            0, _
            font.FontFamily.Name)

    End Function

    ''' <summary>
    ''' GDI COLORREF is 0x00BBGGRR and alpha is dropped, so a transparent colour draws opaque.
    ''' Example: pure red (255, 0, 0) becomes 255.
    ''' </summary>
    Private Sub SetTextColor(ByVal color As Color)
        ' parse out the hex value of the color
        Dim OLEcolor As Integer = ((color.B And 255) << 16) Or _
                                  ((color.G And 255) << 8) Or _
                                  (color.R)

        ' call the GDI SetTextColor using the new hex-based color
        SetTextColor(Me._hdc, OLEcolor)
    End Sub

    ''' <summary>
    ''' Returns a new GDI brush the caller must delete with DeleteObject.
    ''' </summary>
    Private Function CreateBrush(ByVal color As Color) As IntPtr
        ' parse out the hex value of the color
        Dim OLEcolor As Integer = ((color.B And 255) << 16) Or _
                                  ((color.G And 255) << 8) Or _
                                  (color.R)

        ' create a solid GDI brush using the new hex-based color
        Return Win32.GDI.CreateSolidBrush(OLEcolor)
    End Function
    ''' <summary>
    ''' Solid pen, 1 unit wide; the caller must delete it.
    ''' </summary>
    Private Function CreatePen(ByVal color As Color) As IntPtr
        ' parse out the hex value of the color
        Dim OLEcolor As Integer = ((color.B And 255) << 16) Or _
                                  ((color.G And 255) << 8) Or _
                                  (color.R)

        ' create a GDI pen using the new hex-based color
        Return Win32.GDI.CreatePen(0, 1, OLEcolor)
    End Function



    ''' <summary>
    ''' Leaves hFont selected in the HDC after returning.
    ''' </summary>
    Private Function GetTextMetrics(ByVal hFont As IntPtr) As TEXTMETRIC
        ' select the hFont into the current device context
        Dim tm As New TEXTMETRIC
        SelectObject(Me._hdc, hFont)
        GetTextMetrics(Me._hdc, tm)
        Return tm
    End Function

    Private Function GetTextMetrics(ByVal font As Font, _
                                    ByVal height As Double, _
                                    Optional ByVal width As Double = 0, _
                                    Optional ByVal rotation As Double = 0) _
                                    As TEXTMETRIC

        ' call the other overload of GetTextMetrics passing it an hFont which represents our font
        Dim hFont As IntPtr = Me.CreateFont(font, height, width, rotation)
        Dim tm As TEXTMETRIC = Me.GetTextMetrics(hFont)
        ' don’t forget to free the hFont
        DeleteObject(hFont)
        Return tm
    End Function

    ''' <summary>
    ''' Cache key for pFontHeightDic. Size is formatted with the current culture. Unit,
    ''' Underline and Strikeout are not part of the key, so fonts that differ only in those
    ''' share one entry.
    ''' </summary>
    Private Function GetFontDefAsString(ByVal font As Font) As String
        Dim strFont As String = ""
        strFont = font.FontFamily.Name &
               "/" & font.Size.ToString &
               "/" & font.Bold.ToString &
               "/" & font.Italic.ToString

        Return strFont
    End Function
    Private Function GetFontDefAsStringWithoutHeight(ByVal font As Font) As String
        Return font.FontFamily.Name & "/" & font.Bold.ToString & "/" & font.Italic.ToString
    End Function


End Class
