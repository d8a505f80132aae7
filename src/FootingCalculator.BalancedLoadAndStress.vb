' Computes the axial load at the balanced condition for circular and rectangular column sections,
' together with the steel and concrete stress-strain curves both routines rely on. Each FINDPB
' routine fixes a linear strain profile with 0.0035 at the compression face and the neutral axis
' at 7/11 of the depth to the outer steel. It then sums concrete and steel layer forces through
' concstress and stlstress and writes the total to PUB. Depths are fractions of section depth or
' diameter, with compressive strain positive.
Imports System.Math

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Concrete is integrated over 20 horizontal strips of a unit-diameter circle, and the bars are
    ''' lumped into five layers on a circle inset by DC/DX.
    ''' </summary>
    Sub FINDPBCIR(fck, fy, DX, DC, pfck1, ByRef PUB)
        Dim PI As Single = 3.14
        Dim Dratio, Asum As Single
        Dratio = DC / DX
        Dim nn As Integer
        Const NC = 20
        Dim Zc(NC) As Single
        Dim Ac(NC) As Single
        For nn = 1 To NC
            ' Strip centroid depth: strip 1 sits at 0.025 and strip 20 at 0.975.
            Zc(nn) = ((nn - 1) * 1 / (NC)) + (1 / (2 * NC))
            ' Chord width at that depth times strip thickness 1/20; the 20 areas add to about π/4,
            ' the area of the unit circle.
            Ac(nn) = Sqrt(0.5 ^ 2 - (0.5 - Zc(nn)) ^ 2) * 2 * (1 / (NC))
        Next
        Dim Asl(9) As Single
        ' The weights 0.125, 0.25, 0.25, 0.25 and 0.125 add to 1, with half weight at the top and
        ' bottom bars.
        Asl(1) = 0.125 * (PI / 4)
        Asl(2) = 0.25 * (PI / 4)
        Asl(3) = 0.25 * (PI / 4)
        Asl(4) = 0.25 * (PI / 4)
        Asl(5) = 0.125 * (PI / 4)
        Dim Zsl(9) As Single
        ' Bars sit at 0°, 45°, 90°, 135° and 180° on a circle of radius 0.5 − Dratio, so layer 1
        ' lands at depth Dratio and layer 5 at 1 − Dratio.
        Zsl(1) = 0.5 - (0.5 - Dratio) * Cos(0 * PI / 180)
        Zsl(2) = 0.5 - (0.5 - Dratio) * Cos(45 * PI / 180)
        Zsl(3) = 0.5 - (0.5 - Dratio) * Cos(90 * PI / 180)
        Zsl(4) = 0.5 - (0.5 - Dratio) * Cos(135 * PI / 180)
        Zsl(5) = 0.5 - (0.5 - Dratio) * Cos(180 * PI / 180)
        Dim CUD As Single
        ' This places the outer steel at a tensile strain of 0.002. For example, Dratio 0.1 gives
        ' CUD ≈ 0.5727, and depth 0.9 gets 0.0035 × (0.5727 − 0.9) / 0.5727 ≈ −0.002.
        CUD = (1 - Dratio) * 7 / 11
        Dim strn2c As Single
        Dim totcforc, totmofc As Single
        Dim Ptotal, totcfor As Single
        totcfor = 0
        Ptotal = 0
        For nn = 1 To NC
            ' Strips below CUD get negative strain, which concstress turns into zero stress.
            strn2c = (0.0035 / CUD) * (CUD - Zc(nn))
            ' Dividing by fck makes the concrete force dimensionless, and Ptotal gathers each
            ' strip's moment about the top for Zptotal.
            totcforc = concstress(strn2c, fck) / fck * Ac(nn)
            totmofc = concstress(strn2c, fck) / fck * Ac(nn) * Zc(nn)
            totcfor = totcfor + totcforc
            Ptotal = Ptotal + totmofc
        Next nn
        Asum = totcfor
        Dim totstl, Zptotal As Single
        Zptotal = Ptotal / totcfor
        Dim steel, gross, strn1, netfor, totmofs As Single
        strn1 = 0.0035
        ' This is the strain at depth 1; interpolating between it and 0.0035 gives the same line
        ' as the strip loop at any bar depth.
        strn2c = 0.0035 / CUD * (CUD - 1)
        Dim strns(9) As Single
        totstl = 0
        For nn = 1 To 5
            strns(nn) = strn1 - (strn1 - strn2c) * Zsl(nn)
            steel = stlstress(strns(nn), fy)
            gross = concstress(strns(nn), fck)
            ' Subtracting concrete stress removes the concrete displaced by the bars, which the
            ' strip sum already counted.
            netfor = steel - gross
            totmofs = netfor * Asl(nn)
            totstl = totstl + totmofs
        Next
        Dim totforstl, totzz, PUBA As Single
        ' The steel term is in stress units, so it is scaled by pfck1/100 before being added to
        ' the fck-normalised concrete term.
        totforstl = (totstl * pfck1) / 100
        totzz = Asum
        PUBA = totforstl + totzz
        PUB = PUBA
    End Sub
    ''' <summary>
    ''' The rectangular version takes concrete force from closed-form block factors and uses six
    ''' steel layers.
    ''' </summary>
    Sub FINDPBREC(fck, fy, DX, DC, pfck1, ByRef PUB)
        Const NS = 6
        Dim A(NS) As Single
        A(1) = 0.3
        A(2) = 0.1
        A(3) = 0.1
        A(4) = 0.1
        A(5) = 0.1
        A(6) = 0.3
        Dim Dratio As Single
        Dratio = DC / DX
        Dim Z(NS) As Single
        ' The layers are evenly spaced from Dratio to 1 − Dratio; Dratio 0.1 gives 0.1, 0.26,
        ' 0.42, 0.58, 0.74 and 0.9.
        Z(1) = Dratio
        Z(2) = Dratio + ((1 - 2 * Dratio) * 1 / 5)
        Z(3) = Dratio + ((1 - 2 * Dratio) * 2 / 5)
        Z(4) = Dratio + ((1 - 2 * Dratio) * 3 / 5)
        Z(5) = Dratio + ((1 - 2 * Dratio) * 4 / 5)
        Z(6) = Dratio + ((1 - 2 * Dratio) * 5 / 5)
        Dim Cud, Asc, MoA, Asct, Moa1, Zad As Single
        Cud = (1 - Dratio) * 7 / 11
        ' 17/21 is the mean of concstress/(0.446·fck) over the compressed depth: the plateau
        ' covers 3/7 and the parabola 4/7 at mean 2/3. For example, Dratio 0.1 gives Asc ≈ 0.4636
        ' and Asct ≈ 0.2068.
        Asc = Cud * 0.8095238095238095#
        MoA = Cud ^ 2 * 0.33673469387755106#
        Asct = Asc * 0.446
        Moa1 = MoA * 0.446
        ' Zad comes out near 0.416·Cud, the depth of the block resultant below the top face.
        Zad = MoA / Asc
        Dim strn1, strn2 As Single
        strn1 = 0.0035
        strn2 = 0.0035 / Cud * (Cud - 1)
        Dim strn(NS) As Single
        Dim totfor As Single
        Dim n21 As Integer
        Dim steelstress, concstresskn, netforce, Force As Single
        totfor = 0
        For n21 = 1 To NS
            strn(n21) = strn1 - (strn1 - strn2) * Z(n21)
            steelstress = stlstress(strn(n21), fy)
            concstresskn = concstress(strn(n21), fck)
            netforce = steelstress - concstresskn
            Force = netforce * A(n21)
            totfor = totfor + Force
        Next
        Dim Py, Pc, PUBA As Single
        Py = (totfor * pfck1) / 100
        Pc = Asct
        PUBA = Py + Pc
        PUB = PUBA
    End Sub

    ''' <summary>
    ''' Gives design steel stress with the strain's sign: grade 250 is elastic-plastic with modulus
    ''' 2×10^5, while 415 and 500 or more follow multilinear curves. Any other fy matches no block
    ''' and returns zero.
    ''' </summary>
    Function stlstress(strn1, fy)
        Dim absstrain, maxstress, stress As Single
        absstrain = Math.Abs(strn1)
        If (fy = 250) Then
            maxstress = 0.87 * fy
            stress = absstrain * 2 * 100000.0
            If (stress > maxstress) Then
                stress = maxstress
            End If
        End If
        If (fy = 415) Then
            ' Each band interpolates from 0.8 up to 1.0 of 0.87·fy. For example, strain 0.003
            ' gives (0.975 + 24.04 × 0.00024) × 361.05 ≈ 354.1.
            If (absstrain >= 0.0038) Then
                stress = 0.87 * fy
            End If
            If (absstrain < 0.0038 And absstrain >= 0.00276) Then
                stress = (0.975 + 24.0384615384615580000 * (absstrain - 0.00276)) * 0.87 * fy
            End If
            If (absstrain < 0.00276 And absstrain >= 0.00241) Then
                stress = (0.95 + 71.4285714285714900000 * (absstrain - 0.00241)) * 0.87 * fy
            End If
            If (absstrain < 0.00241 And absstrain >= 0.00192) Then
                stress = (0.9 + 102.0408163265305200000 * (absstrain - 0.00192)) * 0.87 * fy
            End If
            If (absstrain < 0.00192 And absstrain >= 0.00163) Then
                stress = (0.85 + 172.4137931034483700000 * (absstrain - 0.00163)) * 0.87 * fy
            End If
            If (absstrain < 0.00163 And absstrain >= 0.00144) Then
                stress = (0.8 + 263.1578947368419700000 * (absstrain - 0.00144)) * 0.87 * fy
            End If
            ' The elastic branch meets the first band near 0.00144 × 2×10^5 = 288 ≈ 0.8 × 361.05.
            If (absstrain < 0.00144) Then
                stress = (absstrain * 2 * 100000.0)
            End If
        End If
        ' The same band scheme applies with higher breakpoint strains, and each fy at or above 500
        ' scales its own stresses.
        If (fy >= 500) Then
            If (absstrain >= 0.00417) Then
                stress = 0.87 * fy
            End If
            If (absstrain < 0.00417 And absstrain >= 0.00312) Then
                stress = (0.975 + 23.8095238095238280000 * (absstrain - 0.00312)) * 0.87 * fy
            End If
            If (absstrain < 0.00312 And absstrain >= 0.00277) Then
                stress = (0.95 + 71.4285714285714900000 * (absstrain - 0.00277)) * 0.87 * fy
            End If
            If (absstrain < 0.00277 And absstrain >= 0.00226) Then
                stress = (0.9 + 98.0392156862743700000 * (absstrain - 0.00226)) * 0.87 * fy
            End If
            If (absstrain < 0.00226 And absstrain >= 0.00195) Then
                stress = (0.85 + 161.2903225806453200000 * (absstrain - 0.00195)) * 0.87 * fy
            End If
            If (absstrain < 0.00195 And absstrain >= 0.00174) Then
                stress = (0.8 + 238.0952380952379000000 * (absstrain - 0.00174)) * 0.87 * fy
            End If
            If (absstrain < 0.00174) Then
                stress = (absstrain * 2 * 100000.0)
            End If
        End If
        ' Restoring the sign makes bars in tension give negative force in the layer sums.
        If (strn1 < 0) Then
            stress = -stress
        End If
        Return stress
    End Function

    Function concstress(ByVal strn1, fck)
        Dim stress As Single
        ' The 0.446·fck plateau has no upper strain limit.
        If (strn1 >= 0.002) Then
            stress = 0.446 * fck
        End If
        If (strn1 < 0.002 And strn1 >= 0.0) Then
            ' The design parabola: at 0.001 this gives 0.75*0.446, and at 0.002 it joins the
            ' plateau. Tension returns zero.
            stress = 0.446 * (1 - (1 - strn1 / 0.002) ^ 2) * fck
        End If
        If (strn1 < 0.0) Then
            stress = 0
        End If
        Return stress
    End Function
End Class
