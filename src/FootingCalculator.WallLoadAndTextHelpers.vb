' Wall-load, grouping and text helpers for the footing calculator. WALLOAD tests whether a
' straight wall load lies along a member, using DCOSINE for direction and Dist3d for
' point-on-segment checks. It then re-expresses the load's caret-delimited record as positions
' along the member with interpolated intensities. NthField reads and validates those caret fields.
' GROUPALL numbers equal input strings and lists the index runs where each occurs. The other
' functions pad or right-align text to fixed widths, split caret-delimited strings, convert angles
' and pick a maximum.
Option Strict Off
Option Explicit On

Imports Eltavio.ValletroForms
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime

Partial Public Class FootingCalculator

    ''' <summary>
    ''' LX is read as id^start offset^start intensity^end offset^end intensity, with offsets
    ''' measured from PL1. The result is "WLD^id^pos^w^pos^w^..." with positions measured from P1,
    ''' or "0" when no load applies.
    ''' </summary>
    Function WALLOAD(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal PL1 As Point3d, ByVal PL2 As Point3d, ByVal LX As String) As String
        Dim D4(10) As Single, D5(10) As Single
        Dim E1 As Single, E2 As Single, E3 As Single, E4 As Single, E5 As Single, E6 As Single, E7 As Single, E8 As Single, E9 As Single

        ' The direction cosines are compared as five-decimal strings, so the lines must point the
        ' same way. A load drawn from PL2 back to PL1 has opposite signs and ends in NOLOAD.
        Dim DC1 As String = DCOSINE(P1, P2), DC2 As String = DCOSINE(PL1, PL2)
        If DC1 = DC2 Then 'PARALLEL LINES

        Else
            GoTo NOLOAD
        End If

        ' E5 equals E1+E2 only when PL1 lies on segment P1–P2, and the other sums test the other
        ' endpoints the same way, within 0.001.
        E1 = Dist3d(P1, PL1) : E2 = Dist3d(PL1, P2) : E3 = Dist3d(P1, PL2) : E4 = Dist3d(PL2, P2)
        E5 = Dist3d(P1, P2) : E6 = Dist3d(PL1, PL2)
        'CHECK WHETHER 1D WALL LOADING IS WHOLLY WITHIN THE MEMBER
        If Math.Abs(E5 - (E1 + E2)) <= 0.001 And Math.Abs(E5 - (E3 + E4)) <= 0.001 Then GoTo WHOLLY
        ' Both member ends lie on the load line, so the member sits inside the load.
        If Math.Abs(E6 - (E1 + E3)) <= 0.001 And Math.Abs(E6 - (E2 + E4)) <= 0.001 Then GoTo MEMBERINWALL
        ' P1 lies on the load line and PL2 on the member: the load starts before the member and
        ' ends on it.
        If Math.Abs(E6 - (E1 + E3)) <= 0.001 And Math.Abs(E5 - (E3 + E4)) <= 0.001 Then GoTo OB_START_WALL
        ' PL1 lies on the member and P2 on the load line: the load starts on the member and runs
        ' past its end.
        If Math.Abs(E5 - (E1 + E2)) <= 0.001 And Math.Abs(E6 - (E2 + E4)) <= 0.001 Then GoTo OB_END_WALL

        GoTo NOLOAD

WHOLLY:
        ' Example: member 0–10 on X, load 2–6, LX "W1^0^5^4^5^" gives E1=2 and the result
        ' "WLD^W1^2.00^5.00^6.00^5.00^".
        Dim N1 As Integer = 1 : WALLOAD = "WLD" & "^" & NthField(LX, 1, "^") & "^"
        ' E8 takes the field text by implicit conversion under Option Strict Off.
        E7 = E1 + CSng(NthField(LX, 2, "^")) : E8 = NthField(LX, 3, "^")
        WALLOAD = WALLOAD & Format(E7, "#0.00") & "^" & Format(E8, "#0.00") & "^"
        E7 = E1 + CSng(NthField(LX, 4, "^")) : E8 = NthField(LX, 5, "^")
        WALLOAD = WALLOAD & Format(E7, "#0.00") & "^" & Format(E8, "#0.00") & "^" : GoTo CHECKWLD

NOLOAD:
        WALLOAD = "0" : GoTo Fin
MEMBERINWALL:
        ' D4 holds the start and end offsets and D5 the intensities. The member spans E1 to E2
        ' along the load line, measured from PL1.
        D4(1) = NthField(LX, 2, "^") : D5(1) = NthField(LX, 3, "^") : D4(2) = NthField(LX, 4, "^") : D5(2) = NthField(LX, 5, "^")
        WALLOAD = ""
        ' When P1 falls inside the load, the intensity at E1 is linearly interpolated and emitted
        ' at member position 0.
        If E1 >= D4(1) And E1 <= D4(2) Then
            ' Example: load "W^0^0^10^10^" with the member from 2 to 6 gives E9=2, then
            ' "0.00^2.00^".
            E9 = D5(1) + (D5(2) - D5(1)) / (D4(2) - D4(1)) * (E1 - D4(1))
            WALLOAD = WALLOAD & "0.00^" & Format(E9, "#0.00") & "^"
        End If
        If D4(1) > E1 And D4(1) <= E2 Then
            WALLOAD = WALLOAD & Format(D4(1) - E1, "#0.00") & "^" & Format(D5(1), "#0.00") & "^"
        End If
        ' A load that ends on the member keeps its own end point.
        If D4(2) > E1 And D4(2) < E2 Then WALLOAD = WALLOAD & Format(D4(2) - E1, "#0.00") & "^" & Format(D5(2), "#0.00") & "^"
        ' When the load reaches past P2, it is interpolated at E2 and emitted at E2-E1, the member
        ' length. The example above adds "4.00^6.00^".
        If D4(1) < E2 And D4(2) >= E2 Then
            E9 = D5(1) + (D5(2) - D5(1)) / (D4(2) - D4(1)) * (E2 - D4(1))
            WALLOAD = WALLOAD & Format(E2 - E1, "#0.00") & "^" & Format(E9, "#0.00") & "^"
        End If
        WALLOAD = "WLD" & "^" & NthField(LX, 1, "^") & "^" & WALLOAD : GoTo CHECKWLD


OB_START_WALL:
        ' Same steps as MEMBERINWALL, except the load end lies on the member, so its end point is
        ' always emitted.
        D4(1) = NthField(LX, 2, "^") : D5(1) = NthField(LX, 3, "^") : D4(2) = NthField(LX, 4, "^") : D5(2) = NthField(LX, 5, "^")
        WALLOAD = ""
        If E1 >= D4(1) And E1 <= D4(2) Then
            E9 = D5(1) + (D5(2) - D5(1)) / (D4(2) - D4(1)) * (E1 - D4(1))
            WALLOAD = WALLOAD & "0.00^" & Format(E9, "#0.00") & "^"
        End If
        If D4(1) > E1 And D4(1) <= E2 Then
            WALLOAD = WALLOAD & Format(D4(1) - E1, "#0.00") & "^" & Format(D5(1), "#0.00") & "^"
        End If
        WALLOAD = WALLOAD & Format(D4(2) - E1, "#0.00") & "^" & Format(D5(2), "#0.00") & "^"
        WALLOAD = "WLD" & "^" & NthField(LX, 1, "^") & "^" & WALLOAD : GoTo CHECKWLD
OB_END_WALL:
        D4(1) = NthField(LX, 2, "^") : D5(1) = NthField(LX, 3, "^") : D4(2) = NthField(LX, 4, "^") : D5(2) = NthField(LX, 5, "^")
        WALLOAD = ""
        ' Load offsets are shifted by E1 to become member positions, and E5 is the member length.
        If D4(1) <= E5 - E1 Then WALLOAD = WALLOAD & Format(E1 + D4(1), "#0.00") & "^" & Format(D5(1), "#0.00") & "^"
        If D4(1) + E1 < E5 And D4(2) + E1 > E5 Then
            ' E5-E1 is P2's offset along the load, so this interpolates the intensity at the
            ' member end.
            E9 = D5(1) + (D5(2) - D5(1)) / (D4(2) - D4(1)) * (E5 - D4(1) - E1)
            WALLOAD = WALLOAD & Format(E5, "#0.00") & "^" & Format(E9, "#0.00") & "^"
        End If
        ' A load that ends on the member keeps its own end point.
        If D4(2) + E1 <= E5 Then WALLOAD = WALLOAD & Format(E1 + D4(2), "#0.00") & "^" & Format(D5(2), "#0.00") & "^"
        WALLOAD = "WLD" & "^" & NthField(LX, 1, "^") & "^" & WALLOAD : GoTo CHECKWLD

CHECKWLD:
        ' An empty field 5 means fewer than two points were produced. Equal fields 3 and 5 mean a
        ' zero-length load. Both return "0".
        If NthField(WALLOAD, 5, "^") = "" Then WALLOAD = "0"
        If NthField(WALLOAD, 3, "^") = NthField(WALLOAD, 5, "^") Then WALLOAD = "0"
Fin:
    End Function

    Function DCOSINE(ByVal P1 As Point3d, ByVal P2 As Point3d) As String
        ' Each delta is divided by the length to give a unit direction. A zero-length segment
        ' yields all zeros.
        Dim DC1 As Single = Dist3d(P1, P2), DCX As Single, DCY As Single, DCZ As Single
        If DC1 <> 0 Then
            DCX = (P2.X - P1.X) / DC1 : DCY = (P2.Y - P1.Y) / DC1 : DCZ = (P2.Z - P1.Z) / DC1
        ElseIf DC1 = 0 Then
            DCX = 0 : DCY = 0 : DCZ = 0
        End If
        DCOSINE = Format(DCX, "#.00000") & "^" & Format(DCY, "#.00000") & "^" & Format(DCZ, "#.00000") & "^"
    End Function
    'Subroutine to group plates or solids or plate mesh ect ect

    Sub GROUPALL(ByRef DATAINP() As String, ByRef JS As Integer, ByRef MOK1 As Integer, ByRef DATAOUT() As String)
        ' Input is read from index 1 to JS. NSOL holds each entry's group number, with 0 meaning
        ' not yet grouped.
        Dim XSTRING(1000) As String, DATAOUT1(100) As String, DATAOUT2(1000) As String
        Dim NSOL(1000) As Integer
        Dim CS, CE
        For IK = 1 To JS
            NSOL(IK) = 0
        Next IK
        MOK1 = 0
        ' Each non-empty, ungrouped entry opens group MOK1, and every entry with the same text
        ' joins it.
        For IK = 1 To JS
            If DATAINP(IK) <> Nothing Or DATAINP(IK) <> "" Then
                If NSOL(IK) = 0 Then
                    MOK1 = MOK1 + 1 : NSOL(IK) = MOK1
                    For JH = 2 To JS
                        If DATAINP(IK) = DATAINP(JH) Then NSOL(JH) = MOK1
                    Next JH
                End If
            End If
        Next

        CS = 0 : CE = 0
        ' For each group, runs of consecutive indices are written as "CS TO CE " and single
        ' indices as "CS". A run is flushed when an index outside the group is met, and again
        ' after the loop.
        For IK = 1 To MOK1
            CS = 0 : CE = 0 : XSTRING(IK) = ""
            For IL = 1 To JS
                If NSOL(IL) = IK Then
                    If DATAOUT2(IK) = Nothing Or DATAOUT2(IK) = "" Then DATAOUT2(IK) = DATAINP(IL)
                    If CS = 0 Then CS = IL
                    If IL > CS Then
                        If NSOL(IL) = NSOL(IL - 1) Then CE = IL
                    End If
                Else
                    If CE > 0 Then XSTRING(IK) = XSTRING(IK) & CS & " TO " & CE & " "
                    If CS > 0 And CE = 0 Then XSTRING(IK) = XSTRING(IK) & " " & CS & " "
                    CS = 0 : CE = 0
                End If
            Next IL
            If CE > 0 Then XSTRING(IK) = XSTRING(IK) & CS & " TO " & CE & " "
            If CS > 0 And CE = 0 Then
                If XSTRING(IK) = "" Then XSTRING(IK) = CS & " " Else XSTRING(IK) = XSTRING(IK) & CS & " "
            End If
            ' Example: inputs A,A,B,A give "1 TO 2 4 A" and " 3 B", the ranges followed by the
            ' group's first value.
            If DATAOUT1(IK) = Nothing Or DATAOUT1(IK) = "" Then DATAOUT1(IK) = XSTRING(IK) & DATAOUT2(IK)
        Next IK
        For IK = 1 To MOK1
            DATAOUT(IK) = DATAOUT1(IK)
        Next IK
    End Sub

    'This is a function to calculate the distance between two pts in 3D
    Function Dist3d(ByVal pt1 As Point3d, ByVal pt2 As Point3d)
        ' No return type is declared, so the Double result comes back as Object.
        Dist3d = Math.Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2 + (pt2.Z - pt1.Z) ^ 2)
    End Function
    'This is a function to calculate the distance between two pts in a 2d
    Function Dist2d(ByVal pt1 As Point3d, ByVal pt2 As Point3d)
        ' Z is ignored, so this is the distance in the XY plane.
        Dist2d = Math.Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2)
    End Function

    ''' <summary>
    ''' Pads str1 on the right with spaces to width W, or cuts it to its first W characters.
    ''' </summary>
    Function CONSTR(ByVal str1, ByVal W) As String
        Dim L As Integer = Len(str1)
        If L < W Then
            CONSTR = str1
            For J = 1 To W - L
                CONSTR = CONSTR & " "
            Next J
        Else
            CONSTR = Left(str1, W)
        End If
    End Function

    ''' <summary>
    ''' d decimals build the format, e.g. d=2 gives "#0.00". The text is right-aligned to width W,
    ''' or cut to its leftmost W characters. Example: 3.14159, W=8, d=2 gives "    3.14".
    ''' </summary>
    Function CONVAL(ByVal VAL1, ByVal W, ByVal d) As String
        Dim J As Integer, FORMA As String = ""
        If d > 0 Then GoTo LINE1
        If d <= 0 Then GoTo LINE2
LINE1:
        FORMA = "0"
        For J = 1 To d - 1 : FORMA = "0" & FORMA : Next J
        FORMA = "." & FORMA
LINE2:
        If d > 0 Then FORMA = "#0" & FORMA
        If d <= 0 Then FORMA = "#"
        Dim STRX = Format(VAL1, FORMA)
        Dim NW As Integer = Len(STRX)
        If NW = W Then CONVAL = STRX
        If NW > W Then CONVAL = Mid(STRX, 1, W)
        If NW < W Then
            Dim NK As Integer = W - NW
            CONVAL = STRX
            For J = 1 To NK
                CONVAL = " " & CONVAL
            Next J
        End If
    End Function

    Function RadiansToDegrees(ByVal ANG) As Double
        RadiansToDegrees = ANG * 180.0 / Math.PI
    End Function
    Function DegreesToRadians(ByVal ANG) As Double
        DegreesToRadians = ANG * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' Returns the 1-based field n split on str, compared case-insensitively. It returns "" when
    ''' fewer than n-1 separators exist. Example: ("A^1^2^", 2, "^") gives "1", and field 5 of
    ''' "WLD^W^0.00^1.00^" is "".
    ''' </summary>
    Function NthField(ByVal str1 As String, ByVal n As Integer, ByVal str As String) As String
        Dim I As Integer, I1 As Integer, I2 As Integer
        NthField = ""
        I1 = 1
        For I = 1 To n
            I2 = InStr(I1, str1, str, CompareMethod.Text)
            If I < n And I2 = 0 Then Exit For
            If I = n And I2 > 0 Then NthField = Mid(str1, I1, I2 - I1)
            If I = n And I2 = 0 Then NthField = Mid(str1, I1)
            If I2 > 0 Then I1 = I2 + 1
        Next
    End Function
    'Function to find the maximum of 6 figures
    Function VMAX(ByVal AST1 As Single, ByVal ASC1 As Single, ByVal AST2 As Single, ByVal ASC2 As Single, ByVal ASTM As Single, ByVal ASCM As Single) As Single
        ' Takes the larger of each pair, then the largest of the three. Ties keep the earlier
        ' argument.
        Dim VM1 As Single, VM2 As Single, VM3 As Single, MAX As Single
        If AST1 >= ASC1 Then VM1 = AST1 Else VM1 = ASC1
        If AST2 >= ASC2 Then VM2 = AST2 Else VM2 = ASC2
        If ASTM >= ASCM Then VM3 = ASTM Else VM3 = ASCM
        If VM1 >= VM2 Then MAX = VM1 Else MAX = VM2
        If MAX >= VM3 Then VMAX = MAX Else VMAX = VM3
    End Function

    'Function to return the rest of the string from the nth field on
    Function NthFieldRemainder(ByVal str1 As String, ByVal n As Integer, ByVal str As String) As String
        ' Skips n-1 separators and returns everything after them. For ("A^B^C^", 2, "^") this
        ' gives "B^C^". n of 1 or less returns the whole string, and too few separators return the
        ' tail after the last one found.
        Dim I As Integer, I1 As Integer, I2 As Integer
        Dim N1 As Integer = n - 1
        NthFieldRemainder = ""
        I1 = 1
        For I = 1 To N1
            I2 = InStr(I1, str1, str, CompareMethod.Text)
            If I < N1 And I2 = 0 Then Exit For
            If I2 > 0 Then I1 = I2 + 1
            If I = N1 And Len(Mid(str1, I1)) > 0 Then NthFieldRemainder = Mid(str1, I1)
        Next
        NthFieldRemainder = Mid(str1, I1)
    End Function

    ''' <summary>
    ''' Returns the text up to and including the nth separator: ("A^B^C^", 2, "^") gives "A^B^". If
    ''' the nth separator is missing it returns the whole string, and with fewer than n-1 separators
    ''' it returns "".
    ''' </summary>
    Function NthFieldPrefix(ByVal str1 As String, ByVal n As Integer, ByVal str As String) As String
        Dim I As Integer, I1 As Integer, I2 As Integer
        NthFieldPrefix = ""
        I1 = 1
        For I = 1 To n
            I2 = InStr(I1, str1, str, CompareMethod.Text)
            If I < n And I2 = 0 Then Exit For
            If I = n And I2 > 0 Then NthFieldPrefix = Mid(str1, 1, I2)
            If I = n And I2 = 0 Then NthFieldPrefix = str1
            If I2 > 0 Then I1 = I2 + 1
        Next
    End Function


    ''' <summary>
    ''' Expects a separator at or after position n. Returns an Object array holding the position
    ''' just past it and the text from n up to it.
    ''' </summary>
    Function NEXTSTR(ByVal str1 As String, ByVal n As Integer, ByVal str As String)
        Dim I As Integer, NS As String, OUTDAT(1) As Object
        I = InStr(n, str1, str, CompareMethod.Text)
        NS = Mid(str1, n, I - n)
        OUTDAT(0) = I + 1 : OUTDAT(1) = NS
        NEXTSTR = OUTDAT
    End Function
End Class
