' Helpers that combine caret-delimited dimension records with matching direction records. Each
' string holds records made of a three-letter tag (DMB, DMD, DMU or CFB, CFD, CFU) followed by
' fields separated by ^. Every parser walks the records with NEXTSTR, using element 0 of its
' result as the next start position and element 1 as the field. CARADD1 and CARADD2 take halves of
' selected dimension fields and add them into the matching CF records of the other string in
' place. FORADD rebuilds a CF string by summing a DM string into it, and SumCosineContributions
' projects every CF value onto a given angle. Option Compare Text makes the InStr tag searches
' case-insensitive.
Option Compare Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Colors

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Only the last DMU record of DM1 and the last DMD record of DM2 count, since each loop
    ''' overwrites its variables. Their halved second and fourth fields cross over to seed running
    ''' sums: the DMD halves go into DX and AD3 for CF1's CFU records, and the DMU halves go into DT
    ''' and DY for CF2's CFD records.
    ''' </summary>
    Sub CARADD2(ByRef AN1 As Single, ByRef AN2 As Single, ByRef DM1 As String, ByRef DM2 As String, ByRef CF1 As String, ByRef CF2 As String)

        ' !!!! AN1 AN2 δείχνουν τις κατευθύνσεις αποστάσης η Δ1 .. Δι ΤΩΝ ΑΚΡΩΝ ΔΕΝΤΡΟΥ ΚΑΙ ΕΚΤΟΣ

        Dim I As Integer, DT As Single, AN As Single, DY As Single, DX As Single, AD1 As Single, AD3 As Single
        Dim ARR(1)
        I = InStr(1, DM1, "DMU")


        Do While I <> 0
            ' I + 4 skips the three-letter tag and the following caret to reach the first field.
            ARR = NEXTSTR(DM1, I + 4, "^")
            AN = ARR(1)  ' υπολογισμομς τησ Συνολικησ αποστασης   Ο = ΑΚΡΑΙΑ ΤΙΜΗ + ΒΟΗΒΟΣ ΕΣΩΤΗΣ ΤΙΜΗΣ
            ARR = NEXTSTR(DM1, ARR(0), "^")
            DT = CSng(ARR(1)) / 2    '1/2 τησ διαστασης
            ARR = NEXTSTR(DM1, ARR(0), "^")
            AD1 = ARR(1)    ' ΑΚΡΙΑΙΑ ΔΙΑΣΤΑΣΗ
            ARR = NEXTSTR(DM1, ARR(0), "^")
            DY = CSng(ARR(1)) / 2    'ΒΟΗΘΗΤΙΚΗ ΔΙΑΣΤΑΣΗ

            I = ARR(0)
            ' Searching again from the end of the last field keeps the loop from finding the same
            ' tag twice; the loop ends when InStr returns 0.
            I = InStr(I, DM1, "DMU")
        Loop




        I = InStr(1, DM2, "DMD")

        Do While I <> 0
            ARR = NEXTSTR(DM2, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(DM2, ARR(0), "^")
            DX = CSng(ARR(1)) / 2

            ARR = NEXTSTR(DM2, ARR(0), "^")
            AD1 = ARR(1)

            ARR = NEXTSTR(DM2, ARR(0), "^")
            AD3 = CSng(ARR(1)) / 2
            I = ARR(0)
            I = InStr(I, DM2, "DMD")
        Loop


        '##### ΤΕΛΕΙΟ ΑΠΟΘΕΜΑ ΔΕΥΤΕΡΕΥΩΝ ΔΙΑΣΤΑΣΕΩΝ

        '######  ΑΡΧΗ ΚΑΤΕΥΘΥΝΤΗΡΙΟΥ


        I = InStr(1, CF1, "CFU")
        Do While I <> 0


            Dim PREFIX As String
            ' Everything before the current tag is kept so the record can be replaced in place
            ' while earlier records stay untouched.
            PREFIX = Mid(CF1, 1, I - 1)




            ARR = NEXTSTR(CF1, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(CF1, ARR(0), "^")
            ' DX and AD3 are not reset per record, so every CFU record passed adds its second and
            ' fourth fields to the totals, whether it matches or not.
            DX = DX + CSng(ARR(1))

            ARR = NEXTSTR(CF1, ARR(0), "^")
            AD1 = ARR(1)

            ARR = NEXTSTR(CF1, ARR(0), "^")
            AD3 = AD3 + CSng(ARR(1))

            ' A record matches when its first angle equals AN1 and its second equals AN2. Example:
            ' with DMD^90^3^0^2^ last in DM2, DX starts at 1.5 and AD3 at 1, so a record
            ' CFU^90^2^0^4^ with AN1 90 and AN2 0 becomes CFU^90^3.50^0^5.00^.
            If AN = AN1 And AD1 = AN2 Then
                ' Angles are written rounded to whole numbers and distances to two decimals, and
                ' the rest of the string after the record is appended unchanged.
                CF1 = PREFIX & "CFU^" & Format(AN1, "#0") & "^" & Format(DX, "#0.00") & "^" & Format(AN2, "#0") & "^" & Format(AD3, "#0.00") & "^" & Mid(CF1, ARR(0))
            End If


            I = ARR(0)
            I = InStr(I, CF1, "CFU")
        Loop


        I = InStr(1, CF2, "CFD")
        Do While I <> 0


            Dim PREFIX As String
            PREFIX = Mid(CF2, 1, I - 1)

            ARR = NEXTSTR(CF2, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(CF2, ARR(0), "^")
            ' Mirrors the CFU loop: DT and DY, seeded from DM1's last DMU record, accumulate
            ' across every CFD record of CF2.
            DT = DT + CSng(ARR(1))

            ARR = NEXTSTR(CF2, ARR(0), "^")
            AD1 = ARR(1)

            ARR = NEXTSTR(CF2, ARR(0), "^")
            DY = DY + CSng(ARR(1))

            If AN = AN1 And AD1 = AN2 Then
                CF2 = PREFIX & "CFD^" & Format(AN1, "##0") & "^" & Format(DT, "#0.00") & "^" & Format(AN2, "##0") & "^" & Format(DY, "#0.00") & "^" & Mid(CF2, ARR(0))
            End If


            I = ARR(0)
            I = InStr(I, CF2, "CFD")
        Loop

    End Sub

    ''' <summary>
    ''' Works on single-angle records. A DMB record of DM1 at angle AN1 sets AD2 to minus half its
    ''' value, and a DMB record of DM2 at AN2 sets DT the same way. The values cross over, so DT
    ''' adjusts CF1 and AD2 adjusts CF2. If no DMB record matches, the offset stays 0 and the CFB
    ''' value is only reformatted.
    ''' </summary>
    Sub CARADD1(ByRef AN1 As Single, ByRef AN2 As Single, ByRef DM1 As String, ByRef DM2 As String, ByRef CF1 As String, ByRef CF2 As String)

        '######  ΑΡΧΗ ΚΑΤΕΥΘΥΝΤΗΡΙΟΥ
        Dim I As Integer, AN As Single, AD1 As Single, AD2 As Single, DT As Single, AD3 As Single
        Dim ARR(1)
        I = InStr(1, DM1, "DMB")

        Do While I <> 0
            ARR = NEXTSTR(DM1, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(DM1, ARR(0), "^")
            AD1 = ARR(1)

            If AN = AN1 Then
                ' When several records share the angle, the last one wins.
                AD2 = AD1 / 2 * -1
            End If
            I = ARR(0)
            I = InStr(I, DM1, "DMB")
        Loop


        I = InStr(1, DM2, "DMB")
        Do While I <> 0
            ARR = NEXTSTR(DM2, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(DM2, ARR(0), "^")
            AD1 = ARR(1)

            If AN = AN2 Then
                DT = AD1 / 2 * -1
            End If
            I = ARR(0)
            I = InStr(I, DM2, "DMB")
        Loop


        '----ΣΤΟ ΚΑΤΕΥΘΥΝΤΗΡΙΟ------------

        I = InStr(1, CF1, "CFB")

        Do While I <> 0


            Dim PREFIX As String
            PREFIX = Mid(CF1, 1, I - 1)

            ARR = NEXTSTR(CF1, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(CF1, ARR(0), "^")
            AD3 = ARR(1)

            If AN = AN1 Then

                ' Example: DM2 holding DMB^180^4^ with AN2 180 gives DT = -2, so CF1's CFB^0^10^
                ' with AN1 0 becomes CFB^0^8.00^.
                CF1 = PREFIX & "CFB" & "^" & Format(AN, "#0") & "^" & Format(AD3 + DT, "#0.00") & "^" & Mid(CF1, ARR(0))

            End If


            I = ARR(0)
            I = InStr(I, CF1, "CFB")
        Loop

        I = InStr(1, CF2, "CFB")

        Do While I <> 0


            Dim PREFIX As String
            PREFIX = Mid(CF2, 1, I - 1)

            ARR = NEXTSTR(CF2, I + 4, "^")
            AN = ARR(1)

            ARR = NEXTSTR(CF2, ARR(0), "^")
            AD3 = ARR(1)

            If AN = AN2 Then

                CF2 = PREFIX & "CFB" & "^" & Format(AN, "#0") & "^" & Format(AD3 + AD2, "#0.00") & "^" & Mid(CF2, ARR(0))
            End If


            I = ARR(0)
            I = InStr(I, CF2, "CFB")
        Loop

    End Sub


    ''' <summary>
    ''' Builds a new CF string in TT and assigns it to CFX at the end, emitting all CFB records
    ''' first, then CFD, then CFU. With an empty CFX each DM record is copied under its CF tag.
    ''' Otherwise each DM record is summed with every CF record of the same kind whose angles match.
    ''' </summary>
    Sub FORADD(ByRef DMX As String, ByRef CFX As String)

        Dim I As Integer, AN1 As Single, J As Integer
        Dim CF1 As Single, CF2 As Single, CF3 As Single, CF4 As Single
        Dim DD1 As Single, dd2 As Single, DD3 As Single, DD4 As Single, TT As String, KK As Integer
        Dim ARR(1) As Object

        TT = ""
        ' An empty CFX has nothing to match against, so the plain copy at label 100 is used.
        If CFX = "" Then GoTo 100

        I = InStr(1, DMX, "DMB")
        Do While I <> 0


            ARR = NEXTSTR(DMX, I + 4, "^")
            AN1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            DD1 = ARR(1)

            ' The resume position is saved before the inner loop because that loop reuses ARR.
            I = ARR(0)

            KK = 0

            ' Each DMB record scans all of CFX from the start, and one output record is appended
            ' per matching CFB. For example, DMB^0^2^ against CFB^0^3^ gives CFB^0^5.00^.
            J = InStr(1, CFX, "CFB")
            Do While J <> 0

                ARR = NEXTSTR(CFX, J + 4, "^")
                CF1 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                CF2 = ARR(1)
                If AN1 = CF1 Then
                    TT = TT & "CFB" & "^" & Format(CF1, "#0") & "^" & Format(CF2 + DD1, "0.00") & "^"
                    KK = KK + 1
                End If

                J = ARR(0)
                J = InStr(J, CFX, "CFB")
            Loop
            ' With no match, the DM value is kept alone. CFX records that match no DMX record are
            ' not carried into TT.
            If KK = 0 Then

                TT = TT & "CFB" & "^" & Format(AN1, "#0") & "^" & Format(DD1, "0.00") & "^"

            End If
            I = InStr(I, DMX, "DMB")
        Loop

        I = InStr(1, DMX, "DMD")

        Do While I <> 0


            ARR = NEXTSTR(DMX, I + 4, "^")
            CF1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF2 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF3 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF4 = ARR(1)


            I = ARR(0)
            KK = 0

            J = InStr(1, CFX, "CFD")

            Do While J <> 0

                ARR = NEXTSTR(CFX, J + 4, "^")
                DD1 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                dd2 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                DD3 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                DD4 = ARR(1)


                ' DMD and DMU records match only when both the first and third angles agree, and
                ' then the second and fourth fields are summed pairwise.
                If CF1 = DD1 And CF3 = DD3 Then
                    TT = TT & "CFD" & "^" & Format(CF1, "#0") & "^" & Format(dd2 + CF2, "0.00") & "^" & Format(CF3, "#0") & "^" & Format(CF4 + DD4, "0.00") & "^"
                    KK = KK + 1
                End If


                J = ARR(0)
                J = InStr(J, CFX, "CFD")
            Loop
            If KK = 0 Then

                TT = TT & "CFD" & "^" & Format(CF1, "#0") & "^" & Format(CF2, "0.00") & "^" & Format(CF3, "#0") & "^" & Format(CF4, "0.00") & "^"

            End If

            I = InStr(I, DMX, "DMD")
        Loop

        I = InStr(1, DMX, "DMU")

        Do While I <> 0


            ARR = NEXTSTR(DMX, I + 4, "^")
            CF1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF2 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF3 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF4 = ARR(1)


            I = ARR(0)
            KK = 0

            J = InStr(1, CFX, "CFU")

            Do While J <> 0

                ARR = NEXTSTR(CFX, J + 4, "^")
                DD1 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                dd2 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                DD3 = ARR(1)

                ARR = NEXTSTR(CFX, ARR(0), "^")
                DD4 = ARR(1)


                ' Same pairwise rule as for CFD. A DMU^0^1^90^2^ against CFU^0^3^90^4^ yields
                ' CFU^0^4.00^90^6.00^.
                If CF1 = DD1 And CF3 = DD3 Then
                    TT = TT & "CFU" & "^" & Format(CF1, "#0") & "^" & Format(dd2 + CF2, "#0.00") & "^" & Format(CF3, "#0") & "^" & Format(CF4 + DD4, "#0.00") & "^"
                    KK = KK + 1
                End If


                J = ARR(0)
                J = InStr(J, CFX, "CFU")
            Loop
            If KK = 0 Then

                TT = TT & "CFU" & "^" & Format(CF1, "##0") & "^" & Format(CF2, "#0.00") & "^" & Format(CF3, "##0") & "^" & Format(CF4, "#0.00") & "^"

            End If

            I = InStr(I, DMX, "DMU")
        Loop

        ' Skips the copy-only branch so TT is not appended twice.
        GoTo 200


100:

        ' Copy-only path: each DM record's fields are reformatted under the CF tag of the same
        ' kind, with no summing.
        I = InStr(1, DMX, "DMB")
        Do While I <> 0



            ARR = NEXTSTR(DMX, I + 4, "^")
            AN1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            DD1 = ARR(1)

            TT = TT & "CFB" & "^" & Format(AN1, "#0") & "^" & Format(DD1, "#0.00") & "^"
            I = ARR(0)
            I = InStr(I, DMX, "DMB")
        Loop


        I = InStr(1, DMX, "DMD")

        Do While I <> 0


            ARR = NEXTSTR(DMX, I + 4, "^")
            CF1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF2 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF3 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF4 = ARR(1)


            TT = TT & "CFD" & "^" & Format(CF1, "#0") & "^" & Format(CF2, "#0.00") & "^" & Format(CF3, "#0") & "^" & Format(CF4, "#0.00") & "^"
            I = ARR(0)
            I = InStr(I, DMX, "DMD")
        Loop

        I = InStr(1, DMX, "DMU")

        Do While I <> 0


            ARR = NEXTSTR(DMX, I + 4, "^")
            CF1 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF2 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF3 = ARR(1)

            ARR = NEXTSTR(DMX, ARR(0), "^")
            CF4 = ARR(1)


            TT = TT & "CFU" & "^" & Format(CF1, "#0") & "^" & Format(CF2, "0.00") & "^" & Format(CF3, "#0") & "^" & Format(CF4, "#0.00") & "^"
            I = ARR(0)
            I = InStr(I, DMX, "DMU")
        Loop


200:

        ' CFX is replaced entirely, so callers see only the rebuilt records.
        CFX = TT
    End Sub


    'ΣΥΝΑΡΤΗΣΗ ΜΕΤΑΤΡΟΠΗΣ KFSI ΣΕ ΓΡΑΜΜΗ, ΥΠΟΛΟΓΙΖΕΙ ΠΡΟΒΟΛΗ
    '           ΚΑΘΕΤΗ ΣΤΗΝ   ΑΝΧ
    '           AΝΧ: Η ΓΩΝΙΑ
    'ΚΕΛΤΕ ΓΙΑ : LINEF , ΛΙΤΩΝ , ΓΩΝΙΩΝ
    '17.10.01 :ΓΙΑ ΑΚΡΙΑΙΟ

    Function SumCosineContributions(ANX As Single, KFSI As String) As Single
        Dim I As Integer, CF1 As Single, CF2 As Single

        Dim ARR(1) As Object
        ' Returns 0 when KFSI holds no CF records.
        SumCosineContributions = 0


        I = InStr(1, KFSI, "CFB")

        Do While I <> 0


            ARR = NEXTSTR(KFSI, I + 4, "^")
            CF1 = ARR(1)
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF2 = ARR(1)


            ' CFB records carry one angle–value pair, while CFD and CFU carry two pairs each.
            ' Every pair adds its value times Math.Cos of the angle minus ANX, converted with
            ' DegreesToRadians. For example, CFD^0^3^90^4^ contributes 3·cos(0 − ANX) + 4·cos(90 −
            ' ANX).
            SumCosineContributions = SumCosineContributions + CF2 * Math.Cos(DegreesToRadians(CF1 - ANX))

            I = ARR(0)
            I = InStr(I, KFSI, "CFB")
        Loop

        I = InStr(1, KFSI, "CFD")

        Do While I <> 0

            ARR = NEXTSTR(KFSI, I + 4, "^")
            CF1 = ARR(1)
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF2 = ARR(1)
            SumCosineContributions = SumCosineContributions + CF2 * Math.Cos(DegreesToRadians(CF1 - ANX))

            ' The second angle–value pair of the same CFD record is read from where the first pair
            ' ended.
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF1 = ARR(1)
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF2 = ARR(1)
            SumCosineContributions = SumCosineContributions + CF2 * Math.Cos(DegreesToRadians(CF1 - ANX))

            I = ARR(0)
            I = InStr(I, KFSI, "CFD")
        Loop


        I = InStr(1, KFSI, "CFU")

        Do While I <> 0


            ARR = NEXTSTR(KFSI, I + 4, "^")
            CF1 = ARR(1)
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF2 = ARR(1)
            SumCosineContributions = SumCosineContributions + CF2 * Math.Cos(DegreesToRadians(CF1 - ANX))

            ' As for CFD, the second pair of each CFU record is projected onto ANX as well.
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF1 = ARR(1)
            ARR = NEXTSTR(KFSI, ARR(0), "^")
            CF2 = ARR(1)
            SumCosineContributions = SumCosineContributions + CF2 * Math.Cos(DegreesToRadians(CF1 - ANX))
            I = ARR(0)
            I = InStr(I, KFSI, "CFU")
        Loop
    End Function

End Class
