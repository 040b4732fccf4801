Option Explicit On

Imports System.Math

'/ <summary>
'/ Latest: Dynamic Color Conversion
'/ Simple RGB to HSL and Back Color Conversion Library
'/ Color Translation Test Utility:  http://www.easyrgb.com/index.php?X=CALC#
'/ Utility to compare colors (paint):  http://www.colorschemer.com/online.html
'/ </summary>
Friend Class ConvertColor


    Friend Structure point
        Public X As Double
        Public Y As Double
    End Structure

    Private Structure sGamut
        Public R_Point As point
        Public G_Point As point
        Public B_Point As point
    End Structure

    Private R As Double = 0
    Private G As Double = 0
    Private B As Double = 0

    ' CIE color space
    Private X As Double
    Private Y As Double
    Private Z As Double

    Private cpx As Double
    Private cpy As Double
    Private xs As String
    Private ys As String
    Private cp As New List(Of Double)

    Private mKelvin As Integer = 0
    Private mCT As Integer = 0
    Private mBri As Integer = 0  'brightness
    Private mHue As Integer = 0  'hue in degrees, will convert to Hue 0-65535
    Private mSat As Integer = 0 'saturation 0-255
    Private mGamut As String = "B"

    Private Gamuts As New Dictionary(Of String, sGamut) ' gamut stored

    Private mHexColor As String = ""

    Sub New()
        InitGamuts()
    End Sub

    ''' <summary>
    ''' Always uses gamut "C" and takes no gamut argument. cp keeps the raw x,y input, because the
    ''' gamut clamp in RGBfromXY only changes a local copy.
    ''' </summary>
    Sub New(ix As Double, iy As Double, Optional iBri As Integer = 254)
        'Convert x,y color data to RGB
        InitGamuts()
        mGamut = "C"
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then
            utils.Log("Input convertcolor: Bri=" & iBri & " x=" & ix & " y=" & iy & " Gamut=" & mGamut, utils.LogLevel.Verbose)
        End If
        cp.Add(ix)
        cp.Add(iy)
        Bri = iBri
        RGBfromXY()
        RGBtoHSL()
        mHexColor = RGB2HexColor()

        LogResults()
    End Sub
    ''' <summary>
    ''' GamutType is assigned directly, without the Gamut property's check, so it must be "A", "B"
    ''' or "C" or the Gamuts lookup throws.
    ''' </summary>
    Sub New(iRGB As String, Optional GamutType As String = "C")
        'convert RGB to Hue, Sat, Bri
        InitGamuts()
        mGamut = GamutType
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then
            utils.Log("Input convertcolor: RGB=" & iRGB & " Gamut=" & mGamut, utils.LogLevel.Verbose)
        End If
        Dim xx() As String = iRGB.Split(",")
        ' Any input without exactly three comma-separated parts leaves R, G and B at 0, which is
        ' black.
        If xx.Count = 3 Then
            R = xx(0)
            G = xx(1)
            B = xx(2)
        End If
        ' RGBtoXY runs before RGBtoHSL, so the HSL lightness ends up in Bri rather than the
        ' luminance-based value.
        RGBtoXY()
        RGBtoHSL()
        mHexColor = RGB2HexColor()

        LogResults()
    End Sub


    Sub New(iHue As Integer, iSat As Integer, Optional iBri As Integer = 254, Optional test As Boolean = False, Optional GamutType As String = "C")
        'Settings
        'Hue 0-65535, sat 0-254, bri 0-254
        'convert hue, saturation and brightness to RGB color
        InitGamuts()
        mGamut = GamutType
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then
            utils.Log("Input convertcolor: Bri=" & iBri & " Hue=" & iHue & " Sat=" & iSat & " Gamut=" & mGamut, utils.LogLevel.Verbose)
        End If
        Sat = iSat
        Hue = iHue
        Bri = iBri
        HSLtoRGB()
        ' RGBtoXY runs last, so Bri is replaced by the luminance of the computed RGB instead of
        ' keeping iBri.
        RGBtoXY()
        mHexColor = RGB2HexColor()
        LogResults()
    End Sub

    Friend ReadOnly Property RGB As String
        Get
            If Not IsNothing(R) Then
                Return CInt(R) & ", " & CInt(G) & ", " & CInt(B)
            Else
                Return ""
            End If
        End Get
    End Property
    Friend ReadOnly Property xy As List(Of Double)
        Get
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Derived from mCT and clamped to 2000-6500K. Returns "" while mCT is 0. For example, mired
    ''' 370 gives "2703K".
    ''' </summary>
    Friend Property Kelvin As String
        Get
            'Need to convert mired to kelvin
            If mCT <> 0 Then
                mKelvin = Round(1000000 / mCT, 0)
                If mKelvin > 6500 Then
                    mKelvin = 6500
                ElseIf mKelvin < 2000 Then
                    mKelvin = 2000
                End If
            Else
                Return ""
            End If
            Return CStr(mKelvin) & "K"
        End Get
        Set(value As String)
            'convert Kelvin to mired value Kelvin = 1000000/value
            If InStr(value.ToUpper, "K") > 0 Then
                value = value.ToUpper.Replace("K", "")
            End If
            If IsNumeric(value) Then
                mKelvin = CInt(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reading this also overwrites mCT. For example, 2700K gives 370, and 6500K gives 154, the
    ''' nearest value to the 153 floor.
    ''' </summary>
    Friend Property CT As Integer
        Get
            If mKelvin > 0 Then
                'range is 2000-6500
                mCT = Math.Round(1000000 / mKelvin, 0)
                If mCT < 153 Then
                    mCT = 153
                ElseIf mCT > 500 Then
                    mCT = 500
                End If
                Return mCT
            Else
                Return mCT
            End If
        End Get

        Set(value As Integer)
            If value > 152 And value < 501 Then
                mCT = value
            ElseIf value < 153 Then
                mCT = 153
            ElseIf value > 500 Then
                mCT = 500
            End If
        End Set
    End Property
    Friend Property Hue As Integer
        Get
            Return mHue
        End Get
        Set(value As Integer)
            ' Values of 65536 and above are ignored and the old hue stays. Values below zero are
            ' accepted.
            If value < 65536 Then mHue = value
        End Set
    End Property
    Friend Property Sat As Integer
        Get
            Return mSat
        End Get
        Set(value As Integer)
            If value < 256 Then mSat = value
        End Set
    End Property
    Friend Property Bri As Integer
        Get
            Return mBri
        End Get
        Set(value As Integer)
            If value < 256 Then mBri = value
        End Set
    End Property
    Friend Property HexColor As String
        Get
            mHexColor = RGB2HexColor()
            Return RGB2HexColor()
        End Get
        Set(value As String)
            ' RGBtoHSL runs before RGBtoXY, so Bri ends as the luminance value from RGBtoXY.
            mHexColor = value
            HexColor2RGB(mHexColor)
            RGBtoHSL()
            RGBtoXY()
        End Set
    End Property
    Friend Property Gamut As String
        Get
            Return mGamut
        End Get
        Set(value As String)
            'Only allow A, B or C
            If value = "A" Or value = "B" Or value = "C" Then
                mGamut = value
            Else
                mGamut = "B" 'default for bulbs
            End If
        End Set
    End Property
    Public Sub LogResults()
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then
            utils.Log("Results convertcolor: RGB=" & RGB & " Bri=" & Bri & " Hue=" & Hue & " Sat=" & Sat & " x=" & cp(0) & " y=" & cp(1) & " Gamut=" & mGamut, utils.LogLevel.Verbose)
        End If
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so this may run only once per instance. The
    ''' constructors already call it.
    ''' </summary>
    Public Sub InitGamuts()
        'populate the all the types of bulbs
        Dim St As sGamut
        St = New sGamut
        St.R_Point.X = 0.704
        St.R_Point.Y = 0.296
        St.G_Point.X = 0.2151
        St.G_Point.Y = 0.7106
        St.B_Point.X = 0.138
        St.B_Point.Y = 0.08
        Gamuts.Add("A", St)
        St = New sGamut
        St.R_Point.X = 0.675
        St.R_Point.Y = 0.322
        St.G_Point.X = 0.409
        St.G_Point.Y = 0.518
        St.B_Point.X = 0.167
        St.B_Point.Y = 0.04
        Gamuts.Add("B", St)
        St = New sGamut
        ' Gamut "C" is the whole triangle x>=0, y>=0, x+y<=1, so it only rejects points outside
        ' that region.
        St.R_Point.X = 1.0
        St.R_Point.Y = 0.0
        St.G_Point.X = 0.0
        St.G_Point.Y = 1.0
        St.B_Point.X = 0.0
        St.B_Point.Y = 0.0
        Gamuts.Add("C", St)
    End Sub
    'Converts from XY Color range to RGB
    Private Sub RGBfromXY()
        'convert xy color to RGB, Color ranges from: (x: 0-1, y: 0-1)

        Dim P As point
        P = New point
        P.X = cp(0)
        P.Y = cp(1)

        ' Check if the xy value is within the color gamut of the lamp.
        ' If not continue with step 2, otherwise step 3.
        ' We do this to calculate the most accurate color the given light can actually do.
        If Not checkPointInLampsReach(P, Gamuts(mGamut).R_Point, Gamuts(mGamut).G_Point, Gamuts(mGamut).B_Point) Then
            ' Calculate the closest point on the color gamut triangle
            ' and use that as xy value See step 2.
            GetNearPoint(P)
        End If

        'Calc XYZ
        Dim xx As Double = P.X
        Dim yy As Double = P.Y
        Dim zz As Double = 1.0 - xx - yy
        ' Brightness 0-255 becomes luminance Y 0-1. The default Bri of 254 gives about 0.996.
        Y = Bri / 255
        ' xyY to XYZ needs yy to be non-zero. For example, x=0.3, y=0.3, Y=1 gives X=1 and Z=1.33.
        X = (Y / yy) * xx
        Z = (Y / yy) * zz

        'Convert to RGB using Wide RGB D65
        R = (X * 1.656492) - (Y * 0.354851) - (Z * 0.255038)
        G = (-X * 0.707196) + (Y * 1.655397) + (Z * 0.036152)
        B = (X * 0.051713) - (Y * 0.121364) + (Z * 1.011530)

        ' Scale down if a component is too big.
        If (R > B) And (R > G) And (R > 1.0) Then
            ' red is too big
            G = G / R
            B = B / R
            R = 1.0
        ElseIf (G > B) And (G > R) And (G > 1.0) Then
            ' green is too big
            R = R / G
            B = B / G
            G = 1.0
        ElseIf (B > R) And (B > G) And (B > 1.0) Then
            ' blue is too big
            R = R / B
            G = G / B
            B = 1.0
        End If

        ' Apply reverse gamma correction.
        If R <= 0.0031308 Then
            R = 12.92 * R
        Else
            R = (1.0 + 0.055) * Math.Pow(R, (1.0 / 2.4)) - 0.055

        End If

        If G <= 0.0031308 Then
            G = 12.92 * G
        Else
            G = (1.0 + 0.055) * Math.Pow(G, (1.0 / 2.4)) - 0.055

        End If

        If B <= 0.0031308 Then
            B = 12.92 * B
        Else
            B = (1.0 + 0.055) * Math.Pow(B, (1.0 / 2.4)) - 0.055
        End If

        Dim r1 As Double = Math.Max(R, Math.Max(G, B))
        ' Gamma can push a channel slightly above 1, so the dominant channel is rescaled again.
        Select Case True
            Case R > B And R > G
                If R > 1.0 Then
                    G = G / R
                    B = B / R
                    R = 1
                End If
            Case G > B And G > R
                If G > 1.0 Then
                    R = R / G
                    B = B / G
                    G = 1
                End If
            Case B > R And B > G
                If B > 1.0 Then
                    R = R / B
                    G = G / B
                    B = 1
                End If
        End Select

        'scale so that highest value is 255
        R = R * 255
        If R < 0 Then R = 0
        G = G * 255
        If G < 0 Then G = 0
        B = B * 255
        If B < 0 Then B = 0

    End Sub

    ''' <summary>
    ''' Standard HSL. For example, pure red 255,0,0 gives Hue 0, Sat 255, Bri 128 (0.5*255 rounded).
    ''' </summary>
    Private Sub RGBtoHSL()
        ''Settings
        ''H,S,L  ranges = 0-255 (0-255=360degrees)
        ''R,G,B  ranges = 0-255
        'HSL range: S = 0-255, Hue = 0-255 (0-360) L = 0-255
        'HomeSeer range: Hue 0-65535, S 0-255, B 0-255
        'ms hue range = 0-65535(0-255,0-255)
        'Redefine the brightness to account for full range of light

        Dim hueValue As Double
        Dim satValue As Double
        Dim briValue As Double
        Dim vr As Double = R / 255
        Dim vg As Double = G / 255
        Dim vb As Double = B / 255
        Dim vmax As Double = Math.Max(vr, Math.Max(vg, vb))
        Dim vmin As Double = Math.Min(vr, Math.Min(vg, vb))
        Dim vmaxmin As Double = vmax - vmin
        Dim vmaxplusmin As Double = vmax + vmin
        ' Grey has vmax = vmin, so hue and saturation are set to 0 here to avoid dividing by zero.
        If vr = vb And vb = vg Then
            hueValue = 0
            satValue = 0
            briValue = vr
        Else
            briValue = (vmin + vmax) / 2
            If briValue < 0.5 Then
                satValue = vmaxmin / vmaxplusmin
            Else
                satValue = vmaxmin / (2 - vmaxplusmin)
            End If
            If vr = vmax Then
                hueValue = (vg - vb) / vmaxmin
            ElseIf vg = vmax Then
                hueValue = 2 + (vb - vr) / (vmax - vmin)
            Else
                hueValue = 4 + (vr - vg) / (vmaxmin)
            End If
            hueValue = hueValue / 6
            ' A red-dominant colour with blue above green gives a negative hue, which is wrapped
            ' into 0-1.
            If hueValue < 0 Then hueValue = hueValue + 1
        End If

        ' 182.04 is the number of hue units per degree. For example, 120 degrees gives 21845, and
        ' 360 degrees gives 65534.
        mHue = Math.Round(hueValue * 360 * 182.04, 0)
        mSat = Math.Round(satValue * 255, 0)
        mBri = Math.Round(briValue * 255, 0)
    End Sub

    Private Sub HSLtoRGB()
        'HSL range: S = 0-255, Hue = 0-255 (0-360) L = 0-255
        'HomeSeer range: Hue 0-65535, S 0-255, B 0-255
        'Converts the hue value 0-65535 back to degrees by dividing by the conversion factor, then to RGB.
        ' H S and V as: HS to R G B where H in [0, 360), and S and V in (0, 1]
        Dim hueValue As Double = mHue / 182.04 / 360
        ' Divides by 256, while RGBtoHSL multiplies by 255. So Sat 255 gives 0.996 here.
        Dim satValue As Double = mSat / 256
        Dim briValue As Double = mBri / 256

        Dim red As Double
        Dim green As Double
        Dim blue As Double
        ' List ordered red, green, blue
        If satValue = 0 Then
            'value is gray - all RGB values will be the same i.e. 181 
            red = briValue
            green = briValue
            blue = briValue
        Else
            Dim q As Double
            ' The usual HSL helper values: q is the upper channel level and P is the lower one.
            If briValue < 0.5 Then
                q = briValue * (1 + satValue)
            Else
                q = briValue + satValue - briValue * satValue
            End If

            Dim P As Double = 2.0 * briValue - q

            'get R,G,B
            'h_temp = [ hue + 1/3, hue, hue - 1/3]

            Dim h_tempR As Double = hueValue + 1 / 3
            ' Channel hues are the hue shifted by +1/3, 0 and -1/3, each wrapped into 0-1.
            If h_tempR > 1 Then
                h_tempR -= 1
            End If
            Dim h_tempG As Double = hueValue
            Dim h_tempB As Double = hueValue - 1 / 3
            If h_tempB < 0 Then
                h_tempB += 1
            End If

            ' Piecewise hue-to-channel ramp: rising below 1/6, flat at q until 1/2, falling until
            ' 2/3, then P.
            If h_tempR < 1 / 6 Then
                red = P + (q - P) * 6 * h_tempR
            ElseIf h_tempR < 1 / 2 Then
                red = q
            ElseIf h_tempR < 2 / 3 Then
                red = P + (q - P) * (2 / 3 - h_tempR) * 6
            Else
                red = P
            End If
            If h_tempG < 1 / 6 Then
                green = P + (q - P) * 6 * h_tempG
            ElseIf h_tempG < 1 / 2 Then
                green = q
            ElseIf h_tempG < 2 / 3 Then
                green = P + (q - P) * (2 / 3 - h_tempG) * 6
            Else
                green = P
            End If

            If h_tempB < 1 / 6 Then
                blue = P + (q - P) * 6 * h_tempB
            ElseIf h_tempB < 1 / 2 Then
                blue = q
            ElseIf h_tempB < 2 / 3 Then
                blue = P + (q - P) * (2 / 3 - h_tempB) * 6
            Else
                blue = P
            End If
        End If
        R = Math.Round(red * 255, 0)
        G = Math.Round(green * 255, 0)
        B = Math.Round(blue * 255, 0)
    End Sub

    Private Sub RGBtoXY()
        'xyY Color Space
        'xyY space describes color in terms of two chromaticity coordinates, x and y, and one luminance parameter Y in the range [0, 1].
        'x,y,y ranges = 0-1
        'xy space describes color in terms of two chromaticity coordinates, x and y
        'Color ranges from: X(0-1), Y(0-1), Z(0-1)

        ' http://www.developers.meethue.com/documentation/hue-system-programming-guide  and the Expanded document	
        '  http://www.developers.meethue.com/philips-hue-api

        ' http://www.mathworks.com/matlabcentral/fileexchange/24010-color-space-conversion/content/color_conversions/XYZ2RGB.m

        'convert RGB to xy color
        'r,g,b ranges = 0-255

        Dim Pr As Double = R / 255
        Dim Pg As Double = G / 255
        Dim pb As Double = B / 255

        ' sRGB linearisation, the inverse of the companding in RGBfromXY. The 0.04045 threshold
        ' matches 0.0031308*12.92.
        If Pr > 0.04045 Then
            Pr = ((Pr + 0.055) / (1 + 0.055)) ^ 2.4
        Else
            Pr = Pr / 12.92
        End If

        If Pg > 0.04045 Then
            Pg = ((Pg + 0.055) / (1.0 + 0.055)) ^ 2.4
        Else
            Pg = Pg / 12.92
        End If

        If pb > 0.04045 Then
            pb = ((pb + 0.055) / (1.0 + 0.055)) ^ 2.4
        Else
            pb = pb / 12.92
        End If

        ' Wide RGB D65 to XYZ, the inverse of the matrix used in RGBfromXY.
        X = Pr * 0.664511 + Pg * 0.154324 + pb * 0.162028
        Y = Pr * 0.283881 + Pg * 0.668433 + pb * 0.047685
        Z = Pr * 0.000088 + Pg * 0.072310 + pb * 0.986039

        ' Bri becomes the luminance Y scaled to 0-255. For example, white 255,255,255 gives about
        ' 255.
        mBri = CInt(Y * 255)

        cpx = X / (X + Y + Z)
        cpy = Y / (X + Y + Z)
        ' Black makes X+Y+Z zero, giving 0/0. The point then falls back to 0,0.
        If Double.IsNaN(cpx) Then cpx = 0
        If Double.IsNaN(cpy) Then cpy = 0

        Dim P As point
        P = New point
        P.X = cpx
        P.Y = cpy

        ' Check if the xy value is within the color gamut of the lamp.
        ' If not continue with step 2, otherwise step 3.
        ' We do this to calculate the most accurate color the given light can actually do.
        If Not checkPointInLampsReach(P, Gamuts(mGamut).R_Point, Gamuts(mGamut).G_Point, Gamuts(mGamut).B_Point) Then
            ' Calculate the closest point on the color gamut triangle
            ' and use that as xy value See step 2.
            GetNearPoint(P)
        End If

        ' A new list is built each time, so a list returned earlier by xy is not changed. Values
        ' are rounded to 4 decimals.
        cp = New List(Of Double)
        cp.Add(Math.Round(P.X, 4))
        cp.Add(Math.Round(P.Y, 4))

    End Sub
    ''' <summary>
    ''' Projects P onto each edge of the gamut triangle and keeps the nearest projection. On a tie,
    ''' the earlier edge wins, checked in the order R-G, B-R, G-B.
    ''' </summary>
    Private Sub GetNearPoint(ByRef P As point)
        Dim pAB As point = GetClosestPoint(Gamuts(mGamut).R_Point, Gamuts(mGamut).G_Point, P)
        Dim pAC As point = GetClosestPoint(Gamuts(mGamut).B_Point, Gamuts(mGamut).R_Point, P)
        Dim pBC As point = GetClosestPoint(Gamuts(mGamut).G_Point, Gamuts(mGamut).B_Point, P)

        ' Get the distances per point and see which point is closer to our Point.
        Dim dAP As Double = getDistanceBetweenTwoPoints(P, pAB)
        Dim dAB As Double = getDistanceBetweenTwoPoints(P, pAC)
        Dim dBC As Double = getDistanceBetweenTwoPoints(P, pBC)

        Dim lowest As Double = dAP
        Dim closestPoint As point = pAB

        If dAB < lowest Then
            lowest = dAB
            closestPoint = pAC
        End If

        If dBC < lowest Then
            lowest = dBC
            closestPoint = pBC
        End If

        P.X = closestPoint.X
        P.Y = closestPoint.Y

    End Sub
    ''' <summary>
    ''' Barycentric test. s and t are P's weights along red-to-green and red-to-blue. Points on an
    ''' edge count as inside.
    ''' </summary>
    Private Function checkPointInLampsReach(p As point, red As point, green As point, blue As point) As Boolean
        Dim v1, v2, q, delta As point
        v1 = New point
        v2 = New point
        q = New point
        delta = New point
        v1.X = green.X - red.X
        v1.Y = green.Y - red.Y

        v2.X = blue.X - red.X
        v2.Y = blue.Y - red.Y

        q.X = p.X - red.X
        q.Y = p.Y - red.Y

        Dim s As Double = crossProduct(q, v2) / crossProduct(v1, v2)
        Dim t As Double = crossProduct(v1, q) / crossProduct(v1, v2)

        If (s >= 0.0) And (t >= 0.0) And (s + t <= 1.0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function crossProduct(p1 As point, p2 As point) As Double
        Return (p1.X * p2.Y - p1.Y * p2.X)
    End Function

    Private Shared Function GetClosestPoint(A As point, B As point, P As point) As point
        Dim AP, AB As point
        AP = New point
        AB = New point
        AP.X = P.X - A.X
        AP.Y = P.Y - A.Y
        AB.X = B.X - A.X
        AB.Y = B.Y - A.Y

        Dim ab2 As Double = AB.X * AB.X + AB.Y * AB.Y
        Dim ap_ab As Double = AP.X * AB.X + AP.Y * AB.Y
        ' Projection parameter along AB, clamped to 0-1 so the result stays on the segment. A and
        ' B must differ, or ab2 is 0.
        Dim t As Double = ap_ab / ab2
        If t < 0.0 Then
            t = 0
        End If
        If t > 1.0 Then
            t = 1
        End If
        Return New point With {.X = A.X + AB.X * t, .Y = A.Y + AB.Y * t}
    End Function

    Private Function getDistanceBetweenTwoPoints(A As point, B As point) As Double
        Dim dx As Double = A.X - B.X ' horizontal difference
        Dim dy As Double = A.Y - B.Y ' vertical difference
        Dim dist As Double = Sqrt(dx * dx + dy * dy)
        Return dist
    End Function

    Private Sub HexColor2RGB(ByVal HexColor As String)
        Dim s = Replace(HexColor, "#", "")
        ' Expects RRGGBB, with an optional leading "#".
        R = Val("&H" & Mid(s, 1, 2))
        G = Val("&H" & Mid(s, 3, 2))
        B = Val("&H" & Mid(s, 5, 2))
    End Sub

    Private Function RGB2HexColor() As String
        Dim sR = Hex(R)
        ' Pads each channel to two hex digits. For example, 10 gives "0A".
        If Len(sR) < 2 Then sR = "0" & sR
        Dim sG = Hex(G)
        If Len(sG) < 2 Then sG = "0" & sG
        Dim sB = Hex(B)
        If Len(sB) < 2 Then sB = "0" & sB

        Return ("#" & sR & sG & sB)
    End Function
    ''' <summary>
    ''' For example, 65535 gives 360 and 21845 gives 120.
    ''' </summary>
    Public Shared Function Hue2Deg(Value As Integer) As Integer
        Return Math.Round(Value / 182.04, 0)
    End Function
    Public Shared Function Deg2Hue(Value As Integer) As Integer
        Return Math.Round(Value * 182.04, 0)
    End Function
    ''' <summary>
    ''' Mired to Kelvin clamped to 2000-6500. For example, 153 gives 6536, which clamps to 6500, and
    ''' 500 gives 2000. A ct of 0 returns 0.
    ''' </summary>
    Public Shared Function CT2Kelvin(ct As Integer) As Integer
        Dim I As Integer
        If ct <> 0 Then
            'range is 2000-6500
            I = CInt(Math.Round(1000000 / ct, 0))
            If I > 6500 Then
                I = 6500
            ElseIf I < 2000 Then
                I = 2000
            End If
        Else
            I = 0
        End If
        Return I
    End Function
    ''' <summary>
    ''' Kelvin to mired clamped to 153-500. For example, 2000 gives 500 and 6500 gives 154. A Kelvin
    ''' of 0 returns 0.
    ''' </summary>
    Public Shared Function Kelvin2CT(Kelvin As Integer) As Integer
        Dim ctValue As Integer
        Try
            If Kelvin <> 0 Then
                ctValue = CInt(Math.Round(1000000 / Kelvin, 0))
                If ctValue > 500 Then
                    ctValue = 500
                ElseIf ctValue < 153 Then
                    ctValue = 153
                End If
            Else
                ctValue = 0
            End If
        Catch ex As Exception
            utils.Log("Error converting kelvin to CT " & ex.Message, utils.LogLevel.Normal)
            utils.Log(CStr(Kelvin), utils.LogLevel.Normal)
            ctValue = 0
        End Try
        Return ctValue
    End Function

End Class
