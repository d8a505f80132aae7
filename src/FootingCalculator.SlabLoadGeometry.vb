' Turns load and stiffness data kept as caret-separated strings into numbers and load text,
' alongside a few point and distance helpers. SLBLOAD places a load profile given along one line
' onto a member running the same way. It clips or shifts the profile's points to positions
' measured from the member start, and returns an SLD^count^position^value string or "0". SLABLOAD
' reads that layout and writes one TRAP GY segment per pair of neighbouring points, once scaled by
' DL and once by LL. SumKfStiffness and FINDNTH scan tagged or separated strings, while GETANG,
' DIST and PMATCH measure points.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.PlottingServices

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Adds each KFB, KFD and KFU entry's stiffness projected onto direction ANX, with angles in
    ''' degrees. A KFB entry holds one angle^stiffness pair, while KFD and KFU entries hold two. The tag
    ''' search ignores case.
    ''' </summary>
    Public Function SumKfStiffness(ByVal ANX As Single, ByVal KFSI As String) As Single
        Dim i As Integer
        Dim LN, KFS1 As Single
        Dim XS(1) As Object
        SumKfStiffness = 0.0#
        ' Tags are summed in three passes, all KFB entries first, then KFD, then KFU, and each
        ' pass starts again from the beginning of the string. i + 4 steps past the three-letter
        ' tag and the separator after it. XS(0) is used as the position to resume from and XS(1)
        ' as the field just read.
        i = InStr(1, KFSI, "KFB", vbTextCompare)
        Do While i <> 0
            XS = NEXTSTR(KFSI, i + 4, "^")
            LN = XS(1)
            XS = NEXTSTR(KFSI, XS(0), "^")
            KFS1 = XS(1)
            ' Each term is rounded to a whole number before it is added, so three stiffnesses of 0.4
            ' sum to 0, not 1. For example, a stiffness of 10 at 60 degrees from ANX adds 5.
            SumKfStiffness += CSng(Format(KFS1 * Math.Abs(Math.Cos(DegreesToRadians(LN - ANX))), "#0"))
            i = XS(0)
            ' The next search starts after the last field read, so tag text inside fields already
            ' consumed is not counted again.
            i = InStr(i, KFSI, "KFB", vbTextCompare)
        Loop
        i = InStr(1, KFSI, "KFD", vbTextCompare)
        Do While i <> 0
            XS = NEXTSTR(KFSI, i + 4, "^")
            LN = XS(1)
            XS = NEXTSTR(KFSI, XS(0), "^")
            KFS1 = XS(1)
            SumKfStiffness += CSng(Format(KFS1 * Math.Abs(Math.Cos(DegreesToRadians(LN - ANX))), "#0"))
            XS = NEXTSTR(KFSI, XS(0), "^")
            LN = XS(1)
            XS = NEXTSTR(KFSI, XS(0), "^")
            KFS1 = XS(1)
            SumKfStiffness += CSng(Format(KFS1 * Math.Abs(Math.Cos(DegreesToRadians(LN - ANX))), "#0"))
            i = XS(0)
            i = InStr(i, KFSI, "KFD", vbTextCompare)
        Loop
        i = InStr(1, KFSI, "KFU", vbTextCompare)
        Do While i <> 0
            XS = NEXTSTR(KFSI, i + 4, "^")
            LN = XS(1)
            XS = NEXTSTR(KFSI, XS(0), "^")
            KFS1 = XS(1)
            SumKfStiffness += CSng(Format(KFS1 * Math.Abs(Math.Cos(DegreesToRadians(LN - ANX))), "#0"))
            XS = NEXTSTR(KFSI, XS(0), "^")
            LN = XS(1)
            XS = NEXTSTR(KFSI, XS(0), "^")
            KFS1 = XS(1)
            SumKfStiffness += CSng(Format(KFS1 * Math.Abs(Math.Cos(DegreesToRadians(LN - ANX))), "#0"))
            i = XS(0)
            i = InStr(i, KFSI, "KFU", vbTextCompare)
        Loop
        SumKfStiffness = Format(SumKfStiffness, "#0")
    End Function

    ''' <summary>
    ''' Projects both points onto the XY plane, dropping Z, and returns the direction from pt1 to
    ''' pt2 as Vector2d.Angle gives it, in radians from the positive X axis; (0,0) to (0,1) gives
    ''' π/2.
    ''' </summary>
    Public Function GETANG(pt1 As Point3d, pt2 As Point3d) As Double
        Dim point1 As Point2d
        Dim point2 As Point2d
        Dim vect As Vector2d
        point1 = New Point2d(pt1.X, pt1.Y)
        point2 = New Point2d(pt2.X, pt2.Y)
        vect = point1.GetVectorTo(point2)
        Return vect.Angle
    End Function

    ''' <summary>
    ''' Returns the 1-based index, in str1 split by sep, of the num-th field equal to str. After a
    ''' match is counted, inums steps past it before the search resumes. For example, str1 "A^B^A",
    ''' str "A" and num 2 count field 1, skip field 2, then match field 3 and return 3.
    ''' </summary>
    Function FINDNTH(ByVal str1 As String, ByVal str As String, ByVal sep As String, ByVal num As Integer) As Integer
        Dim inums As Integer = 1
        Dim iNum As Integer = 0
k1:     Do While NthField(str1, inums, sep) <> str
            inums += 1
        Loop
        iNum = iNum + 1
        If iNum = num Then
        Else
            inums += 1
            GoTo k1
        End If
        FINDNTH = inums
    End Function

    Public Function DIST(ByVal X1 As Single, ByVal Y1 As Single, ByVal Z1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal Z2 As Single) As Single
        DIST = Format(Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2 + (Z2 - Z1) ^ 2), "#0.000")
    End Function


    ''' <summary>
    ''' True when P1 and P2 both pass the same test: their Dist3d values to P3 and to P4 add up to
    ''' the P3-P4 value within 0.001. For straight-line distances that holds just when the point
    ''' lies on segment P3-P4.
    ''' </summary>
    Public Function PMATCH(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal P3 As Point3d, ByVal P4 As Point3d) As Boolean
        Dim D1, D2, D3, D4, D5 As Single
        PMATCH = False
        D1 = Dist3d(P3, P4)
        D2 = Dist3d(P1, P3)
        D3 = Dist3d(P1, P4)
        D4 = Dist3d(P2, P3)
        D5 = Dist3d(P2, P4)
        If Math.Abs(D1 - (D2 + D3)) <= 0.001 And Math.Abs(D1 - (D4 + D5)) <= 0.001 Then
            PMATCH = True
        End If
    End Function

    ''' <summary>
    ''' Field 2 of SL1 is a point count, followed by position^value pairs from field 3, the layout
    ''' SLBLOAD returns. Only counts of 2, 3 and 4 are handled; any other count returns "^". Each
    ''' neighbouring pair of points gives one TRAP GY segment, written as the two values after minus
    ''' signs followed by the two positions.
    ''' </summary>
    Function SLABLOAD(ByVal SL1 As String, ByVal DL As Single, ByVal LL As Single) As String
        Dim X1, X03, X04, Y1, Z1, Z03, Z04, X2, Y2, Z2, X05, X06 As Single
        Dim S1, S2 As String
        S1 = ""
        S2 = ""
        If CInt(NthField(SL1, 2, "^")) = 4 Then
            ' X1, Y1, X2 and Y2 hold positions from fields 3, 5, 7 and 9. X03, Z1, Z2 and X05 hold
            ' the matching values times DL, and X04, Z03, Z04 and X06 the same values times LL.
            X1 = NthField(SL1, 3, "^")
            X03 = CSng(NthField(SL1, 4, "^")) * DL
            X04 = CSng(NthField(SL1, 4, "^")) * LL
            Y1 = NthField(SL1, 5, "^")
            Z1 = CSng(NthField(SL1, 6, "^")) * DL
            Z03 = CSng(NthField(SL1, 6, "^")) * LL
            X2 = NthField(SL1, 7, "^")
            Z2 = CSng(NthField(SL1, 8, "^")) * DL
            Z04 = CSng(NthField(SL1, 8, "^")) * LL
            Y2 = NthField(SL1, 9, "^")
            X05 = CSng(NthField(SL1, 10, "^")) * DL
            X06 = CSng(NthField(SL1, 10, "^")) * LL
            S1 = S1 & "TRAP GY -" & Format(X03, "#0.0#") & " -" & Format(Z1, "#0.0#") & " " & X1 & " " & Y1 & "/"
            S1 = S1 & "TRAP GY -" & Format(Z1, "#0.0#") & " -" & Format(Z2, "#0.0#") & " " & Y1 & " " & X2 & "/"
            S1 = S1 & "TRAP GY -" & Format(Z2, "#0.0#") & " -" & Format(X05, "#0.0#") & " " & X2 & " " & Y2 & "/"
            S2 = S2 & "TRAP GY -" & Format(X04, "#0.0#") & " -" & Format(Z03, "#0.0#") & " " & X1 & " " & Y1 & "/"
            S2 = S2 & "TRAP GY -" & Format(Z03, "#0.0#") & " -" & Format(Z04, "#0.0#") & " " & Y1 & " " & X2 & "/"
            S2 = S2 & "TRAP GY -" & Format(Z04, "#0.0#") & " -" & Format(X06, "#0.0#") & " " & X2 & " " & Y2 & "/"
        End If
        If CInt(NthField(SL1, 2, "^")) = 3 Then
            X1 = NthField(SL1, 3, "^")
            X03 = CSng(NthField(SL1, 4, "^")) * DL
            X04 = CSng(NthField(SL1, 4, "^")) * LL
            Y1 = NthField(SL1, 5, "^")
            Z1 = CSng(NthField(SL1, 6, "^")) * DL
            Z03 = CSng(NthField(SL1, 6, "^")) * LL
            X2 = NthField(SL1, 7, "^")
            Z2 = CSng(NthField(SL1, 8, "^")) * DL
            Z04 = CSng(NthField(SL1, 8, "^")) * LL
            S1 = S1 & "TRAP GY -" & Format(X03, "#0.0#") & " -" & Format(Z1, "#0.0#") & " " & X1 & " " & Y1 & "/"
            S1 = S1 & "TRAP GY -" & Format(Z1, "#0.0#") & " -" & Format(Z2, "#0.0#") & " " & Y1 & " " & X2 & "/"
            S2 = S2 & "TRAP GY -" & Format(X04, "#0.0#") & " -" & Format(Z03, "#0.0#") & " " & X1 & " " & Y1 & "/"
            S2 = S2 & "TRAP GY -" & Format(Z03, "#0.0#") & " -" & Format(Z04, "#0.0#") & " " & Y1 & " " & X2 & "/"
        End If
        If CInt(NthField(SL1, 2, "^")) = 2 Then
            X1 = NthField(SL1, 3, "^")
            X03 = CSng(NthField(SL1, 4, "^")) * DL
            X04 = CSng(NthField(SL1, 4, "^")) * LL
            Y1 = NthField(SL1, 5, "^")
            Z1 = CSng(NthField(SL1, 6, "^")) * DL
            Z03 = CSng(NthField(SL1, 6, "^")) * LL
            ' For SL1 "SLD^2^0^5^3^5" with DL 1.2 and LL 1.6, the result is "TRAP GY -6.0 -6.0 0
            ' 3/^TRAP GY -8.0 -8.0 0 3/".
            S1 = S1 & "TRAP GY -" & Format(X03, "#0.0#") & " -" & Format(Z1, "#0.0#") & " " & X1 & " " & Y1 & "/"
            S2 = S2 & "TRAP GY -" & Format(X04, "#0.0#") & " -" & Format(Z03, "#0.0#") & " " & X1 & " " & Y1 & "/"
        End If
        Return S1 & "^" & S2
    End Function

    ''' <summary>
    ''' Maps LX onto the member P1-P2, where LX is a point count followed by position^value pairs
    ''' measured along PL1-PL2. Returns "0" when LX is "0", when DCOSINE gives different strings for
    ''' the two lines, or when the lines overlap in none of the four ways tested. A and B use
    ''' indices 1 to 10, so LX holds at most ten points.
    ''' </summary>
    Function SLBLOAD(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal PL1 As Point3d, ByVal PL2 As Point3d, ByVal LX As String) As String
        Dim L1, L2, DL1, DL2, DT0, DSL1, DSL2, DSL3, X1, Y1 As Single
        Dim A() As Single = New Single(10) {}
        Dim B() As Single = New Single(10) {}
        Dim A0, B0, CNT0, JT0, AL2, NO0 As Integer
        Dim DRA, DRA1, SL1 As String
        If LX = "0" Then
            SLBLOAD = "0"
            Exit Function
        End If
        DRA = DCOSINE(P1, P2)
        DRA1 = DCOSINE(PL1, PL2)
        If DRA <> DRA1 Then
            SLBLOAD = "0"
            Exit Function
        End If
        ' L1 and L2 are distances from PL1 to P1 and P2, and DL1 and DL2 are distances from PL2. A
        ' point lies on a segment when its distances to both ends sum to the segment length within
        ' 0.001.
        L1 = Dist3d(P1, PL1)
        L2 = Dist3d(PL1, P2)
        DL1 = Dist3d(P1, PL2)
        DL2 = Dist3d(PL2, P2)
        DT0 = Dist3d(P1, P2)
        DSL1 = Dist3d(PL1, PL2)
        ' Cases are tried in this order: load line inside the member, member inside the load line,
        ' load line covering the member start, and load line covering the member end. When both
        ' lines coincide, the first test wins.
        If Math.Abs(DT0 - (L1 + L2)) <= 0.001 And Math.Abs(DT0 - (DL1 + DL2)) <= 0.001 Then
            GoTo k5
        End If
        If Math.Abs(DSL1 - (L1 + DL1)) <= 0.001 And Math.Abs(DSL1 - (L2 + DL2)) <= 0.001 Then
            GoTo k4
        End If
        If Math.Abs(DSL1 - (L1 + DL1)) <= 0.001 And Math.Abs(DT0 - (DL1 + DL2)) <= 0.001 Then
            GoTo k2
        End If
        If Math.Abs(DT0 - (L1 + L2)) <= 0.001 And Math.Abs(DSL1 - (L2 + DL2)) <= 0.001 Then
            GoTo k1
        End If
        SLBLOAD = "0"
        Exit Function
k5:     NO0 = NthField(LX, 1, "^")
        SL1 = "SLD^" & Format(NO0, "#") & "^"
        For JT0 = 1 To NO0
            X1 = L1 + CSng(NthField(LX, JT0 * 2, "^"))
            Y1 = NthField(LX, JT0 * 2 + 1, "^")
            SL1 = SL1 & Format(X1, "#0.00") & "^" & Format(Y1, "#0.00") & "^"
        Next
        GoTo k3
' The profile is clipped to L1..L2 along the load line. The end values are found by linear
' interpolation, and kept positions are shifted back by L1.
k4:     NO0 = NthField(LX, 1, "^")
        For JT0 = 1 To NO0
            A(JT0) = NthField(LX, JT0 * 2, "^")
            B(JT0) = NthField(LX, JT0 * 2 + 1, "^")
        Next
        CNT0 = 0
        SL1 = ""
        For JT0 = 1 To NO0 - 1
            ' A beam end at a load point is taken in one segment only: the start in the one
            ' that begins there, the end in the one that ends there.
            If L1 >= A(JT0) And L1 < A(JT0 + 1) Then
                CNT0 = CNT0 + 1
                ' With A = 0 and 4, B = 2 and 6, and L1 = 1, X1 = 2 + (4 / 4) × 1 = 3.
                X1 = B(JT0) + ((B(JT0 + 1) - B(JT0)) / (A(JT0 + 1) - A(JT0))) * (L1 - A(JT0))
                SL1 = SL1 & "0" & "^" & Format(X1, "#0.00") & "^"
            End If
            If A(JT0) > L1 And A(JT0) < L2 Then
                CNT0 = CNT0 + 1
                SL1 = SL1 & Format(A(JT0) - L1, "#0.00") & "^" & Format(B(JT0), "#0.00") & "^"
            End If
            If A(JT0) < L2 And A(JT0 + 1) >= L2 Then
                CNT0 = CNT0 + 1
                X1 = B(JT0) + ((B(JT0 + 1) - B(JT0)) / (A(JT0 + 1) - A(JT0))) * (L2 - A(JT0))
                SL1 = SL1 & Format(L2 - L1, "#0.00") & "^" & Format(X1, "#0.00") & "^"
            End If
        Next
        SL1 = "SLD^" & Format(CNT0, "#") & "^" & SL1
        GoTo k3
' The start value is interpolated at L1 and later points are shifted back by L1. The last profile
' point, which lies on the member, is added once on the final step. Boundaries here are the
' reverse of the case above: a point exactly at L1 is taken by interpolation in the segment that
' ends there.
k2:     NO0 = NthField(LX, 1, "^")
        For JT0 = 1 To NO0
            A(JT0) = NthField(LX, JT0 * 2, "^")
            B(JT0) = NthField(LX, JT0 * 2 + 1, "^")
        Next
        CNT0 = 0
        SL1 = ""
        For JT0 = 1 To NO0 - 1
            If L1 > A(JT0) And L1 <= A(JT0 + 1) Then
                CNT0 = CNT0 + 1
                X1 = B(JT0) + ((B(JT0 + 1) - B(JT0)) / (A(JT0 + 1) - A(JT0))) * (L1 - A(JT0))
                SL1 = SL1 & "0" & "^" & Format(X1, "#0.00") & "^"
            End If
            If A(JT0) > L1 And A(JT0) <= L2 Then
                CNT0 = CNT0 + 1
                SL1 = SL1 & Format(A(JT0) - L1, "#0.00") & "^" & Format(B(JT0), "#0.00") & "^"
            End If
            If JT0 = NO0 - 1 Then
                CNT0 = CNT0 + 1
                SL1 = SL1 & Format(A(JT0 + 1) - L1, "#0.00") & "^" & Format(B(JT0 + 1), "#0.00") & "^"
            End If
        Next
        SL1 = "SLD^" & Format(CNT0, "#") & "^" & SL1
        GoTo k3
' Points up to DT0 - L1 along the load line are kept and shifted forward by L1. Where a segment
' crosses the member end, its value is interpolated at position DT0.
k1:     NO0 = NthField(LX, 1, "^")
        For JT0 = 1 To NO0
            A(JT0) = NthField(LX, JT0 * 2, "^")
            B(JT0) = NthField(LX, JT0 * 2 + 1, "^")
        Next
        CNT0 = 0
        SL1 = ""
        For JT0 = 1 To NO0 - 1
            If A(JT0) <= DT0 - L1 Then
                CNT0 = CNT0 + 1
                If JT0 = 1 Then
                    SL1 = SL1 & Format(L1 + A(JT0), "#0.00") & "^" & Format(B(JT0), "#0.00") & "^"
                End If
                If JT0 > 1 Then
                    SL1 = SL1 & Format(L1 + A(JT0), "#0.00") & "^" & Format(B(JT0), "#0.00") & "^"
                End If
            End If
            If A(JT0) + L1 < DT0 And A(JT0 + 1) + L1 > DT0 Then
                CNT0 = CNT0 + 1
                X1 = B(JT0) + ((B(JT0 + 1) - B(JT0)) / (A(JT0 + 1) - A(JT0))) * (DT0 - A(JT0) - L1)
                SL1 = SL1 & Format(DT0, "#0.00") & "^" & Format(X1, "#0.00") & "^"
            End If
        Next
        SL1 = "SLD^" & Format(CNT0, "#") & "^" & SL1
k3:     If CInt(NthField(SL1, 2, "^")) = 0 Then GoTo k6
        If CInt(NthField(SL1, 2, "^")) = 1 Then GoTo k6
        If CInt(NthField(SL1, 2, "^")) > 1 Then
            ' Fields JT0 * 2 + 1 are positions, not values. A0 records whether any position is
            ' above zero, and B0 whether any later position exceeds the first. Positions 0 and 0
            ' therefore return "0", while positions 0 and 2.5 keep the string.
            A0 = 0
            NO0 = NthField(SL1, 2, "^")
            For JT0 = 1 To NO0
                If CSng(NthField(SL1, JT0 * 2 + 1, "^")) > 0 Then A0 = 1
            Next
            DSL2 = NthField(SL1, 3, "^")
            AL2 = 17
            B0 = 0
            For JT0 = 2 To NO0
                DSL3 = NthField(SL1, JT0 * 2 + 1, "^")
                If DSL3 > DSL2 Then B0 = 1
            Next
            If A0 = 0 Or B0 = 0 Then SL1 = "0"
        End If
        Return SL1
' Reached only by GoTo from the zero-point and one-point checks; every other path returns on the
' line above.
k6:     SLBLOAD = "0"
    End Function

End Class
