''' <summary>
''' Converts one point between WGS84 and EGSA87, holding for each datum geographic coordinates
''' (latitude f, longitude l, height h) and geocentric XYZ, plus projected X/Y and height H for
''' EGSA87. The constructor stores the input in the field set named by Datum, then calls the private
''' conversions in a fixed chain, each reading the fields the previous step wrote. For the four
''' known Datum names, every public field is filled when New returns. The two datums differ only by
''' a constant XYZ shift, and every curvature and arc formula uses the GRS80 values set at the start
''' of New. AllOut reports the fields as text.
''' </summary>
Public Class GeoPoint
    Public Structure WGS84_P
        Dim fl As fl
        Dim XYZ As XYZ
    End Structure

    Public Structure EGSA87_P
        Dim fl As fl
        Dim XYZ As XYZ
        Dim XYH As XYH
    End Structure

    Public WGS84 As WGS84_P
    Public EGSA87 As EGSA87_P

    Private GRS80 As Ellipsoid
    Public Structure Ellipsoid
        Dim a As Double
        Dim b As Double
        Dim f As Double
        Dim e As Double
    End Structure
    Private pi As Double
    ''' <summary>
    ''' Scale factor: the projection multiplies X and Y by it, and the inverse divides them by it.
    ''' </summary>
    Private k0 As Double

    Public Sub New(ByVal Datum As String, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal N As Double)

        ' pi, k0 and GRS80 must be set before the Select because every conversion routine reads
        ' them.
        k0 = 0.9996
        pi = 4 * Math.Atan(1)

        GRS80.a = 6378137.0 ' m
        GRS80.f = 1 / 298.257222101 ' GRS 80
        GRS80.e = Math.Sqrt(0.00669438) ' 1 st eccentric
        GRS80.b = 6356752.314 ' m

        ' Set before the Select so every path keeps it. It is only read where H and the ellipsoidal
        ' height are formed from each other.
        EGSA87.XYH.N = N

        ' Only these four names are handled; any other string leaves every coordinate at zero,
        ' with only XYH.N set.
        Select Case Datum
            ' x is longitude and y latitude, both in degrees; z is ellipsoidal height.
            Case "WGS84_LF"
                WGS84.fl.l = x
                WGS84.fl.f = y
                WGS84.fl.h = z

                WGS84_fl_2_XYZ()
                WGS84_XYZ2EGSA87_XYZ()
                EGSA87_XYZ_2_fl()
                EGSA87_fl_2_xy()

            Case "WGS84_XYZ"
                WGS84.XYZ.X = x
                WGS84.XYZ.Y = y
                WGS84.XYZ.Z = z

                WGS84_XYZ_2_fl()
                WGS84_XYZ2EGSA87_XYZ()
                EGSA87_XYZ_2_fl()
                EGSA87_fl_2_xy()

            ' z is H here; EGSA87_xy_2_fl turns it into ellipsoidal height by subtracting N.
            Case "EGSA87_XYH"
                EGSA87.XYH.X = x
                EGSA87.XYH.Y = y
                EGSA87.XYH.H = z

                EGSA87_xy_2_fl()
                EGSA87_fl_2_XYZ()
                EGSA87_XYZ2WGS84_XYZ()
                WGS84_XYZ_2_fl()

            Case "EGSA87_XYZ"
                EGSA87.XYZ.X = x
                EGSA87.XYZ.Y = y
                EGSA87.XYZ.Z = z

                ' WGS84_XYZ_2_fl and EGSA87_XYZ_2_fl each read only their own XYZ, so their order
                ' here does not matter once the shift has run.
                EGSA87_XYZ2WGS84_XYZ()
                WGS84_XYZ_2_fl()
                EGSA87_XYZ_2_fl()
                EGSA87_fl_2_xy()

        End Select

    End Sub

    ''' <summary>
    ''' With N the prime-vertical radius at the latitude, X and Y come from (N+h)·cos f times cos or
    ''' sin l, and Z uses N·(1−e²)+h. For example, f=0, l=0, h=0 gives N=a, so X=6378137 and Y=Z=0.
    ''' </summary>
    Private Sub WGS84_fl_2_XYZ()
        Dim pl, pf, ph, pN As Double


        pf = WGS84.fl.f
        pl = WGS84.fl.l
        ph = WGS84.fl.h

        pN = AK_N(pf)

        WGS84.XYZ.X = (pN + ph) * Math.Cos(pf * pi / 180) * Math.Cos(pl * pi / 180)
        WGS84.XYZ.Y = (pN + ph) * Math.Cos(pf * pi / 180) * Math.Sin(pl * pi / 180)
        WGS84.XYZ.Z = (pN * (1 - Math.Pow(GRS80.e, 2)) + ph) * Math.Sin(pf * pi / 180)

    End Sub


    ''' <summary>
    ''' Inverts WGS84_fl_2_XYZ, taking longitude directly from Y/X and latitude by fixed-point
    ''' iteration.
    ''' </summary>
    Private Sub WGS84_XYZ_2_fl()
        Dim co_ass_init, co_ass_new, pN As Double


        WGS84.fl.l = Math.Atan(WGS84.XYZ.Y / WGS84.XYZ.X) * 180 / pi


        ' The starting latitude treats the height as zero: atan(Z / ((1−e²)·p)), where p is the
        ' distance from the Z axis.
        co_ass_init = Math.Atan(WGS84.XYZ.Z / ((1 - Math.Pow(GRS80.e, 2)) * _
        Math.Sqrt(Math.Pow(WGS84.XYZ.X, 2) + Math.Pow(WGS84.XYZ.Y, 2)))) _
        * 180 / pi

        pN = AK_N(co_ass_init)

        ' Each pass uses N at the previous latitude to refine atan((Z + e²·N·sin f) / p).
        co_ass_new = Math.Atan(((WGS84.XYZ.Z + Math.Pow(GRS80.e, 2) * pN * Math.Sin(co_ass_init * pi / 180)) / _
        Math.Sqrt(Math.Pow(WGS84.XYZ.X, 2) + Math.Pow(WGS84.XYZ.Y, 2)))) * 180 / pi

        ' Iteration stops once two successive latitudes differ by less than this fixed tolerance
        ' in degrees; both branches end by storing the last latitude.
        If Math.Abs(co_ass_init - co_ass_new) < 0.000000027777777777777778 Then
            WGS84.fl.f = co_ass_new
        Else
            Do
                co_ass_init = co_ass_new

                pN = AK_N(co_ass_init)

                co_ass_new = Math.Atan(((WGS84.XYZ.Z + Math.Pow(GRS80.e, 2) * pN * Math.Sin(co_ass_init * pi / 180)) / _
                Math.Sqrt(Math.Pow(WGS84.XYZ.X, 2) + Math.Pow(WGS84.XYZ.Y, 2)))) * 180 / pi

                If (Math.Abs(co_ass_init - co_ass_new) < 0.000000027777777777777778) Then Exit Do
            Loop While (Math.Abs(co_ass_init - co_ass_new) > 0.000000027777777777777778)

        End If

        WGS84.fl.f = co_ass_new

        ' pN is from the last pass, computed at the latitude one step before the final one, which
        ' differs from it by less than the tolerance.
        WGS84.fl.h = (WGS84.XYZ.X / (Math.Cos(co_ass_new * pi / 180) * Math.Cos(WGS84.fl.l * pi / 180))) - pN

    End Sub


    ''' <summary>
    ''' The datum change is a pure translation of the geocentric coordinates, with no rotation or
    ''' scale.
    ''' </summary>
    Private Sub WGS84_XYZ2EGSA87_XYZ()

        EGSA87.XYZ.X = WGS84.XYZ.X + 199.723
        EGSA87.XYZ.Y = WGS84.XYZ.Y - 74.03
        EGSA87.XYZ.Z = WGS84.XYZ.Z - 246.018

    End Sub

    ''' <summary>
    ''' Subtracting the negative constants adds them back, so this exactly undoes
    ''' WGS84_XYZ2EGSA87_XYZ.
    ''' </summary>
    Private Sub EGSA87_XYZ2WGS84_XYZ()
        WGS84.XYZ.X = EGSA87.XYZ.X - 199.723
        WGS84.XYZ.Y = EGSA87.XYZ.Y - -74.03
        WGS84.XYZ.Z = EGSA87.XYZ.Z - -246.018

    End Sub


    ''' <summary>
    ''' Uses the same iteration and tolerance as WGS84_XYZ_2_fl, applied to the EGSA87 fields.
    ''' </summary>
    Private Sub EGSA87_XYZ_2_fl()
        Dim co_ass_init, co_ass_new, pN As Double


        EGSA87.fl.l = Math.Atan(EGSA87.XYZ.Y / EGSA87.XYZ.X) * 180 / pi


        co_ass_init = Math.Atan(EGSA87.XYZ.Z / ((1 - Math.Pow(GRS80.e, 2)) * _
        Math.Sqrt(Math.Pow(EGSA87.XYZ.X, 2) + Math.Pow(EGSA87.XYZ.Y, 2)))) _
        * 180 / pi

        pN = AK_N(co_ass_init)

        co_ass_new = Math.Atan(((EGSA87.XYZ.Z + Math.Pow(GRS80.e, 2) * pN * Math.Sin(co_ass_init * pi / 180)) / _
        Math.Sqrt(Math.Pow(EGSA87.XYZ.X, 2) + Math.Pow(EGSA87.XYZ.Y, 2)))) * 180 / pi

        If Math.Abs(co_ass_init - co_ass_new) < 0.000000027777777777777778 Then
            EGSA87.fl.f = co_ass_new
        Else
            Do
                co_ass_init = co_ass_new

                pN = AK_N(co_ass_init)

                co_ass_new = Math.Atan(((EGSA87.XYZ.Z + Math.Pow(GRS80.e, 2) * pN * Math.Sin(co_ass_init * pi / 180)) / _
                Math.Sqrt(Math.Pow(EGSA87.XYZ.X, 2) + Math.Pow(EGSA87.XYZ.Y, 2)))) * 180 / pi

                If (Math.Abs(co_ass_init - co_ass_new) < 0.000000027777777777777778) Then Exit Do
            Loop While (Math.Abs(co_ass_init - co_ass_new) > 0.000000027777777777777778)

        End If

        EGSA87.fl.f = co_ass_new

        EGSA87.fl.h = (EGSA87.XYZ.X / (Math.Cos(co_ass_new * pi / 180) * Math.Cos(EGSA87.fl.l * pi / 180))) - pN

    End Sub

    ''' <summary>
    ''' Transverse Mercator series: X is 500000 plus odd powers of the longitude difference, and Y
    ''' is k0·M plus even powers.
    ''' </summary>
    Private Sub EGSA87_fl_2_xy()
        Dim A1, eta As Double
        Dim ff, l As Double

        ff = EGSA87.fl.f
        l = EGSA87.fl.l

        ' This is the second eccentricity; v below is eta·cos f.
        eta = Math.Sqrt((Math.Pow(GRS80.a, 2) - Math.Pow(GRS80.b, 2)) / Math.Pow(GRS80.b, 2)) '[1= ekkent. deyteris ']
        Dim pfo As Double
        Dim M As Double = Mikos_M(ff)
        Dim pN As Double = AK_N(ff)
        Dim v As Double
        Dim t As Double = Math.Tan(ff * pi / 180)
        v = Math.Sqrt(eta * eta * Math.Cos(ff * pi / 180) * Math.Cos(ff * pi / 180))

        pfo = 24

        ' A1 is the longitude difference from 24°, in radians. At l=24 it is 0, so X is exactly
        ' 500000 and Y is k0·M(f).
        A1 = (l - pfo) * pi / 180

        Dim sfero As Double = 500000.0

        EGSA87.XYH.X = sfero + k0 * pN * Math.Cos(ff * pi / 180) * A1

        EGSA87.XYH.X = EGSA87.XYH.X + k0 * (pN * Math.Pow(Math.Cos(ff * pi / 180), 3) / 6) * (1 - Math.Pow(t, 2) + Math.Pow(v, 2)) * Math.Pow(A1, 3)

        EGSA87.XYH.X = EGSA87.XYH.X + k0 * (pN * Math.Pow(Math.Cos(ff * pi / 180), 5) / 120) * (5 - 18 * Math.Pow(t, 2) + Math.Pow(t, 4) + 14 * Math.Pow(v, 2) - 58 * Math.Pow(t, 2) * Math.Pow(v, 2)) * Math.Pow(A1, 5)

        EGSA87.XYH.Y = k0 * M + k0 * pN * t * Math.Pow(Math.Cos(ff * pi / 180), 2) / 2 * Math.Pow(A1, 2)
        EGSA87.XYH.Y = EGSA87.XYH.Y + k0 * pN * t * Math.Pow(Math.Cos(ff * pi / 180), 4) / 24 * (5 - Math.Pow(t, 2) + 9 * Math.Pow(v, 2) + 4 * Math.Pow(v, 4)) * Math.Pow(A1, 4)
        EGSA87.XYH.Y = EGSA87.XYH.Y + k0 * pN * t * Math.Pow(Math.Cos(ff * pi / 180), 6) / 720 * (61 - 58 * Math.Pow(t, 2)) * Math.Pow(A1, 6)

        ' H is the ellipsoidal height plus the N value passed to the constructor.
        EGSA87.XYH.H = EGSA87.fl.h + EGSA87.XYH.N


    End Sub

    ''' <summary>
    ''' Inverse projection: finds the latitude whose meridian arc equals Y/k0, then applies series
    ''' corrections in powers of the offset from 500000.
    ''' </summary>
    Private Sub EGSA87_xy_2_fl()
        Dim x0, y0, x, pfo, eta, B0, dB, diafB, N, p, tanB, v, eK0 As Double
        x0 = EGSA87.XYH.X
        y0 = EGSA87.XYH.Y

        x = x0 - 500000.0
        pfo = 24
        ' Rejects Y beyond the arc to the pole, where the search could never match.
        If Double.IsInfinity(y0) OrElse (y0 / k0 > Mikos_M(90)) Then
            Throw New ArgumentOutOfRangeException("y")
        End If
        ' The search starts at 10° with step 10°. It climbs while the arc is short; on overshoot
        ' it halves the step and backs off. For a target near 37.3°, it tries 40, then 35, then
        ' 40, then 37.5, and so on.
        B0 = 10.0
        diafB = 10.0
        dB = 10.0
        While (Math.Abs(diafB) > 0.00005)

            eK0 = Mikos_M(B0)

            If ((y0 / k0 - eK0) > 0) Then
                B0 = B0 + dB
            Else
                If ((y0 / k0 - eK0) < 0) Then
                    ' Ends the search once the step is too small to change B0 in floating point.
                    If (B0 - dB / 2 = B0) Then Exit While
                    dB = dB / 2
                    B0 = B0 - dB
                End If
            End If

            diafB = (y0 / k0 - eK0)
        End While

        N = AK_N(B0)
        p = AK_p(B0)
        tanB = Math.Tan(B0 * pi / 180)
        eta = Math.Sqrt((Math.Pow(GRS80.a, 2) - Math.Pow(GRS80.b, 2)) / Math.Pow(GRS80.b, 2)) '[1= ekkent. deyteris ']
        v = Math.Sqrt(eta * eta * Math.Cos(B0 * pi / 180) * Math.Cos(B0 * pi / 180))

        ' B0 is the latitude at the foot of the meridian arc; these terms correct it for the
        ' distance x off the 24° meridian.
        EGSA87.fl.f = B0 - (tanB / (2 * Math.Pow(k0, 2) * N * p)) * Math.Pow(x, 2) * 180 / pi


        EGSA87.fl.f = EGSA87.fl.f + tanB / (24 * Math.Pow(k0, 4) * p * Math.Pow(N, 3)) * (5 + 3 * Math.Pow(tanB, 2) + Math.Pow(v, 2) - 4 * Math.Pow(v, 4) - 9 * Math.Pow(tanB, 2) * Math.Pow(v, 2)) * Math.Pow(x, 4) * 180 / pi


        EGSA87.fl.f = EGSA87.fl.f - tanB / (720 * Math.Pow(k0, 6) * p * Math.Pow(N, 5)) * (61 + 90 * Math.Pow(tanB, 2) + 45 * Math.Pow(tanB, 4)) * Math.Pow(x, 6) * 180 / pi


        ' Longitude starts at 24° and adds odd powers of x scaled by N·cos B0.
        EGSA87.fl.l = pfo + 1 / (k0 * N * Math.Cos(B0 * pi / 180)) * x * 180 / pi

        EGSA87.fl.l = EGSA87.fl.l - 1 / (6 * Math.Pow(k0, 3) * Math.Pow(N, 3) * Math.Cos(B0 * pi / 180)) * (1 + 2 * Math.Pow(tanB, 2) + Math.Pow(v, 2)) * Math.Pow(x, 3) * 180 / pi
        EGSA87.fl.l = EGSA87.fl.l + 1 / (120 * Math.Pow(k0, 5) * Math.Pow(N, 5) * Math.Cos(B0 * pi / 180)) * (5 + 6 * Math.Pow(v, 2) + 28 * Math.Pow(tanB, 2) + 8 * Math.Pow(tanB, 2) * Math.Pow(v, 2) + 24 * Math.Pow(tanB, 4) _
                     - 3 * Math.Pow(v, 4) - 4 * Math.Pow(v, 6) + 4 * Math.Pow(tanB, 2) * Math.Pow(v, 4) + 24 * Math.Pow(tanB, 2) * Math.Pow(v, 6)) * Math.Pow(x, 5) * 180 / pi

        ' The ellipsoidal height is H less the N value supplied by the caller.
        EGSA87.fl.h = EGSA87.XYH.H - EGSA87.XYH.N

    End Sub

    ''' <summary>
    ''' Same formulas as WGS84_fl_2_XYZ, applied to the EGSA87 fields.
    ''' </summary>
    Private Sub EGSA87_fl_2_XYZ()
        Dim pl, pf, ph, pN As Double

        pf = EGSA87.fl.f
        pl = EGSA87.fl.l
        ph = EGSA87.fl.h

        pN = AK_N(pf)

        EGSA87.XYZ.X = (pN + ph) * Math.Cos(pf * pi / 180) * Math.Cos(pl * pi / 180)
        EGSA87.XYZ.Y = (pN + ph) * Math.Cos(pf * pi / 180) * Math.Sin(pl * pi / 180)
        EGSA87.XYZ.Z = (pN * (1 - Math.Pow(GRS80.e, 2)) + ph) * Math.Sin(pf * pi / 180)

    End Sub

    ''' <summary>
    ''' Returns the meridian arc length from the equator to latitude f, in metres, using a series in
    ''' even powers of e with coefficients P0–P8. M(0)=0.
    ''' </summary>
    Private Function Mikos_M(ByVal f As Double) As Double
        Dim rtr, mikos_K, P0, P2, P4, P6, P8 As Double


        P0 = 1 + (3 * Math.Pow(GRS80.e, 2) / 4) + (45 * Math.Pow(GRS80.e, 4) / 64) + (175 * Math.Pow(GRS80.e, 6) / 256) + (11025 * Math.Pow(GRS80.e, 8) / 16384)
        P2 = (3 * Math.Pow(GRS80.e, 2) / 8) + (15 * Math.Pow(GRS80.e, 4) / 32) + (525 * Math.Pow(GRS80.e, 6) / 1024) + (2205 * Math.Pow(GRS80.e, 8) / 4096)
        P4 = (15 * Math.Pow(GRS80.e, 4) / 256) + (105 * Math.Pow(GRS80.e, 6) / 1024) + (2205 * Math.Pow(GRS80.e, 8) / 16384)
        P6 = (35 * Math.Pow(GRS80.e, 6) / 3072) + (315 * Math.Pow(GRS80.e, 8) / 12288)
        P8 = (315 * Math.Pow(GRS80.e, 8) / 131072)

        rtr = GRS80.a * (1 - Math.Pow(GRS80.e, 2))

        mikos_K = rtr * (P0 * f * pi / 180 - P2 * Math.Sin(2 * f * pi / 180) + P4 _
        * Math.Sin(4 * f * pi / 180) - P6 * Math.Sin(6 * f * pi / 180) + P8 _
        * Math.Sin(8 * f * pi / 180))

        Return mikos_K
    End Function

    ''' <summary>
    ''' Prime-vertical radius of curvature: equals a at the equator and grows to a/√(1−e²) at the
    ''' poles.
    ''' </summary>
    Private Function AK_N(ByVal f As Double) As Double
        Dim N As Double
        N = GRS80.a / (Math.Sqrt(1 - (Math.Pow(GRS80.e, 2) * Math.Pow(Math.Sin(f * pi / 180), 2))))

        Return N
    End Function

    ''' <summary>
    ''' Returns √((a·cos f)² / √(1−(e·sin f)²)).
    ''' </summary>
    Private Function AK_r(ByVal f As Double) As Double
        Dim r As Double
        r = (Math.Pow(GRS80.a * Math.Cos(f * pi / 180), 2)) / (Math.Sqrt(1 - (Math.Pow(GRS80.e * Math.Sin(f * pi / 180), 2))))
        r = Math.Sqrt(r)
        Return r
    End Function

    ''' <summary>
    ''' Meridian radius of curvature a(1−e²)/(1−e²sin²f)^1.5, used in the inverse latitude series.
    ''' </summary>
    Private Function AK_p(ByVal f As Double) As Double
        Dim p As Double
        p = (GRS80.a * (1 - Math.Pow(GRS80.e, 2))) / Math.Pow((1 - (Math.Pow(GRS80.e, 2) * Math.Pow(Math.Sin(f * pi / 180), 2))), 1.5)

        Return p
    End Function

    ''' <summary>
    ''' Lists f, l, X, Y, Z for WGS84 and for EGSA87, then the projected X, Y, H under no header;
    ''' the ellipsoidal heights h are not printed, and numbers use the server's culture format.
    ''' </summary>
    Public Function AllOut() As String
        Dim str As String = ""

        str = str & "WGS84" & vbCrLf
        str = str & vbTab & "f : " & WGS84.fl.f.ToString & vbCrLf
        str = str & vbTab & "l : " & WGS84.fl.l.ToString & vbCrLf
        str = str & vbTab & "X : " & WGS84.XYZ.X.ToString & vbCrLf
        str = str & vbTab & "Y : " & WGS84.XYZ.Y.ToString & vbCrLf
        str = str & vbTab & "Z : " & WGS84.XYZ.Z.ToString & vbCrLf & vbCrLf

        str = str & "EGSA87" & vbCrLf
        str = str & vbTab & "f : " & EGSA87.fl.f.ToString & vbCrLf
        str = str & vbTab & "l : " & EGSA87.fl.l.ToString & vbCrLf
        str = str & vbTab & "X : " & EGSA87.XYZ.X.ToString & vbCrLf
        str = str & vbTab & "Y : " & EGSA87.XYZ.Y.ToString & vbCrLf
        str = str & vbTab & "Z : " & EGSA87.XYZ.Z.ToString & vbCrLf & vbCrLf

        str = str & vbTab & "X : " & EGSA87.XYH.X.ToString & vbCrLf
        str = str & vbTab & "Y : " & EGSA87.XYH.Y.ToString & vbCrLf
        str = str & vbTab & "H : " & EGSA87.XYH.H.ToString & vbCrLf & vbCrLf

        Return str

    End Function

    ''' <summary>
    ''' Projected coordinates; N is the caller-supplied value linking H to ellipsoidal height.
    ''' </summary>
    Public Structure XYH
        Dim X As Double
        Dim Y As Double
        Dim H As Double
        Dim N As Double
    End Structure

    Public Structure XYZ
        Dim X As Double
        Dim Y As Double
        Dim Z As Double

    End Structure

    ''' <summary>
    ''' f and l are in degrees; h is in metres above the ellipsoid.
    ''' </summary>
    Public Structure fl
        Dim f As Double
        Dim l As Double
        Dim h As Double
    End Structure

End Class
