' Analyses a frame drawn as LINE entities: the ANALYSE command reads each selected line's VALLETRO
' extended data to sort it into beams and columns, turns each beam's self weight and its wall,
' floor, slab and point-load records into fixed-end moments, shears and a flanged-section
' stiffness, and collects the distinct endpoints as nodes. Beam and column stiffnesses at each
' node give distribution factors, and a moment distribution of ten rounds is run once for each of
' two load cases. The command then finds a peak value along each beam, sums end loads down each
' column line, stores each beam's result string as ELTAVIO extended data and writes text at every
' node through JOINTX. Intermediate state travels in ^-separated strings tagged with three-letter
' codes, so the field order of each record has to agree between the code that writes it and the
' code that reads it by position.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Any objects may be picked, but only LINE entities whose VALLETRO data starts with BEAM or
    ''' COLUMN take part; anything else is passed over both when reading and when writing results.
    ''' </summary>
    <CommandMethod("ANALYSE")>
    Public Sub ANALYSE()

        'Screen and drawing set up
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument

        Dim db As Database = doc.Database

        db.Pdmode = 34        'circle with a cross
        ' A positive Pdsize is an absolute size in drawing units rather than a share of the
        ' screen, so point markers keep the size 0.05.
        db.Pdsize = 0.05

        Dim acBlkTbl As BlockTable
        Dim acBlkTblRec As BlockTableRecord

        'Get Member Selection
        Dim acSSet As SelectionSet
        Dim acSSPrompt As PromptSelectionResult = doc.Editor.GetSelection()
        ' A cancelled or failed selection ends the command with the drawing unchanged apart from
        ' the point style set above.
        If acSSPrompt.Status <> PromptStatus.OK Then Exit Sub
        acSSet = acSSPrompt.Value

        'Define variables
        Dim selectionpoint1, selectionpoint2 As Point3d
        ' selectedmembers keeps the picked entries so that the write pass near the end revisits
        ' the same entities in the same order.
        Dim nselected As Integer = acSSet.Count
        Dim j, k, l, m, n, o, nbeams, ncolumns As Integer
        Dim is1(5000), is2(5000) As Integer
        Dim selectedmembers(nselected) As SelectedObject
        ' packets and outputs receive the results of GETEXTDATA and parts the results of NEXTSTR;
        ' below, parts(0) is used as the position to resume scanning from and parts(1) as the
        ' field just read.
        Dim packets(1), outputs(1), parts(1) As Object
        ' These arrays are filled from index 1, so their size caps the number of beams, columns
        ' and distinct nodes the command can hold.
        Dim x1(5000), y1(5000), x2(5000), y2(5000), mnodes(5000) As Point3d
        Dim mcolumnsect(5000), mbeamsect(5000), mbeamdata(5000) As String
        Dim maxvu As Single = 0
        Dim acObj As DBObject

        'Open drawing for linework read
        Dim acTrans As Transaction = db.TransactionManager.StartTransaction()
        n = 0   'n is counter for no. of selected beams
        o = 0   'o is counter for no. of selected columns

        Dim colseglen, fixity_k, fixity_kv, memberangle As Single
        Dim mombeamsw, momcolumnsw, mombeamss, momcolumnss, shbeamsw, shcolumnsw, shbeamss, shcolumnss As Single
        Dim sbeamln, cbeamln, lengthratio, kmbo, beambreadth, beamheight, coldepth, colwidth As Single
        Dim effwidth, secmoment, centroid, kflvalue, b1, ixx, iyy As Single
        Dim evalue, ssf, ix, npoints, nslabs, ncombined, found, jj, tmpnode, prevslab As Integer
        Dim ZF1, zf4, zf5, zf6 As String
        Dim intensity, pa, wa, pb, wb, loadfactor, loadfactor2, slope, span As Single
        Dim term1, term2, term3, term4, mleft, vleft, nexta, nextwa, nextb, nextwb, mright, vright As Single
        Dim flangewidth, flangedepth, ppload, ppload2 As Single
        Dim kfmsum, distfactor1, distfactor2, lend, rend, distfactor As Single
        Dim kmo, iter As Integer
        Dim sum2, kfmsum1, kfmsum2 As Single
        Dim startnode, endnode, lowernode, uppernode, bothendsfixed As Integer
        Dim tempstring1, tempstring2, tempstring3 As String
        Dim maxvd, maxvl, maxvi, maxv As Single
        Dim sumload1, sumload2, load1, load2 As Single
        Dim acc1, acc2, val1, val2 As Single

        ' Each BEAM or COLUMN line gets the next 1-based slot in its own arrays, so an index k
        ' later refers to that slot and not to the line's place in the selection.
        For j = 0 To (nselected - 1)
            selectedmembers(j) = acSSet.Item(j)
            If selectedmembers(j).ObjectId.ObjectClass.DxfName = "LINE" Then
                acObj = acTrans.GetObject(selectedmembers(j).ObjectId, OpenMode.ForRead)
                Dim acLine As Line = acObj
                selectionpoint1 = acLine.StartPoint
                selectionpoint2 = acLine.EndPoint
                'Retrieves pertinent data
                GETEXTDATA(acObj, packets, outputs, "VALLETRO")
                If NthField(outputs(1), 1, "^") = "COLUMN" Then
                    o = o + 1
                    'Adds co-ordinate entries to arrays x2 & y2,
                    'rounded to 3 d.p.
                    x2(o) = New Point3d(Format(selectionpoint1.X, "#0.000"), Format(selectionpoint1.Y, "#0.000"), Format(selectionpoint1.Z, "#0.000"))
                    ' Format returns strings, and these reach the Point3d constructor only because
                    ' Option Strict is Off; the rounding matters because members are later matched
                    ' to nodes by comparing these points for equality, so ends at 2.0001 and
                    ' 1.9999 both become 2.000.
                    y2(o) = New Point3d(Format(selectionpoint2.X, "#0.000"), Format(selectionpoint2.Y, "#0.000"), Format(selectionpoint2.Z, "#0.000"))
                    ' The whole VALLETRO string is kept; the column stiffness step reads its shape
                    ' code, dimensions and orientation angle by field position.
                    mcolumnsect(o) = outputs(1)
                End If
                If NthField(outputs(1), 1, "^") = "BEAM" Then
                    n = n + 1
                    'Adds co-ordinate entries to arrays x1 & y1,
                    'rounded to 3 d.p.
                    x1(n) = New Point3d(Format(selectionpoint1.X, "#0.000"), Format(selectionpoint1.Y, "#0.000"), Format(selectionpoint1.Z, "#0.000"))
                    y1(n) = New Point3d(Format(selectionpoint2.X, "#0.000"), Format(selectionpoint2.Y, "#0.000"), Format(selectionpoint2.Z, "#0.000"))
                    ' Beam strings hold breadth and height in millimetres as fields 2 and 3, the
                    ' start and end fixity flags as fields 4 and 5, field 6, and the load records
                    ' after the first semicolon.
                    mbeamsect(n) = outputs(1)
                End If
            End If
        Next

        nbeams = n   'nbeams = total no. of selected beams
        ncolumns = o  'ncolumns = total no. of selected columns

        ' The read transaction ends here, so everything up to the write pass works only on the
        ' copied coordinates and strings.
        acTrans.Commit()
        acSSet.Dispose()

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++     Perform Beam FEA Calculations and data formatting         ++
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim slabx(20), slabd(20), slabmaxdepth(10), slabstart(10), slabend(10), slabthickness(10) As Single

        ' Each beam is reduced to one mbeamdata string: a KFL stiffness record, then a FEM record
        ' of end moments and an SFS record of end shears, each carrying two load cases.
        For k = 1 To nbeams     'perform calculations for each beam in the selection

            'Selected beam length, selected beam 2D length
            '& ratio of the two
            sbeamln = Dist3d(x1(k), y1(k))
            ' Loads are worked on the plan span cbeamln; lengthratio, the 3D length over the plan
            ' length, moves positions measured along a sloping member onto the plan and scales the
            ' intensities. A beam rising 3 m over 4 m of plan gives 5 / 4 = 1.25, and a level beam
            ' gives 1.
            cbeamln = Dist2d(x1(k), y1(k))
            lengthratio = sbeamln / cbeamln

            'Member dimensions (m)
            beambreadth = CSng(NthField(mbeamsect(k), 2, "^")) / 1000.0
            beamheight = CSng(NthField(mbeamsect(k), 3, "^")) / 1000.0
            evalue = NthField(mbeamsect(k), 6, "^")

            ' kmbo scales every load on the beam below: evalue 1 halves them and evalue 0 leaves
            ' them whole.
            If evalue = 1 Then kmbo = 0.5
            If evalue = 0 Then kmbo = 1

            'Self weight of beam
            mombeamsw = beambreadth * beamheight * 25 * lengthratio * kmbo * cbeamln ^ 2 / 12
            ' Self weight is a uniform load of breadth × height × 25 × lengthratio × kmbo per plan
            ' metre, giving the fixed-end moment wL²/12 and the end shear wL/2 at both ends. A
            ' level 0.3 by 0.6 beam over 6 m with kmbo 1 carries 4.5, so moment and shear are both
            ' 13.5.
            momcolumnsw = mombeamsw
            shbeamsw = beambreadth * beamheight * 25 * lengthratio * kmbo * cbeamln / 2
            shcolumnsw = shbeamsw
            ' Names ending in sw hold the first load case and those in ss the second; the beam
            ' totals belong to the start end and the column totals to the far end, the order the
            ' FEM and SFS records use.
            mombeamss = 0
            momcolumnss = 0
            shbeamss = 0
            shcolumnss = 0

            ' ZF1 is the text after the first semicolon; the WLD, FLD, SLD and PPL records are
            ' each searched from its start, so records of different kinds may be interleaved.
            ZF1 = NthField(mbeamsect(k), 2, ";")

            'Wall loads
            ssf = InStr(1, ZF1, "WLD", CompareMethod.Text)
            ' A WLD record gives intensity, then start position and ordinate, then end position
            ' and ordinate; the ordinates define a trapezoid from wa to wb between pa and pb, and
            ' loadfactor scales it.
            Do While ssf <> 0
                parts = NEXTSTR(ZF1, ssf + 4, "^")
                intensity = CSng(parts(1))
                parts = NEXTSTR(ZF1, parts(0), "^")
                pa = CSng(parts(1)) / lengthratio
                parts = NEXTSTR(ZF1, parts(0), "^")
                wa = CSng(parts(1))
                parts = NEXTSTR(ZF1, parts(0), "^")
                pb = CSng(parts(1)) / lengthratio
                parts = NEXTSTR(ZF1, parts(0), "^")
                wb = CSng(parts(1))

                loadfactor = 20 * intensity * kmbo * lengthratio
                slope = (wb - wa) / (pb - pa)
                span = cbeamln

                ' term1 − term2 is the integral from pa to pb of w(x)·x·(L−x)², with w(x) = wa +
                ' slope·(x − pa); divided by L² below, it is the fixed-end moment at the start. A
                ' full-length uniform ordinate of 1 on L = 6 gives 6⁴/12 = 108, and 108/36 = 3 =
                ' L²/12.
                term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                        slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                        slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                        slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                        slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                ' term3 − term4 is the integral of w(x)·(L−x), so after dividing by L it is the
                ' simply supported reaction at the start; the same uniform case gives 18, and 18/6
                ' = 3 = L/2.
                term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                        wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                        wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                mleft = term1 - term2
                vleft = term3 - term4

                'Find new boundary conditions from the other end
                nexta = span - pb
                ' Reflecting the load about mid-span, with positions L − pb and L − pa and the two
                ' ordinates swapped, lets the same start-end formulas give the far-end moment and
                ' reaction.
                nextwa = wb
                nextb = span - pa
                nextwb = wa
                pa = nexta
                wa = nextwa
                pb = nextb
                wb = nextwb
                ' The slope must be recomputed after the reflection; for the reflected trapezoid
                ' it works out to the negative of the original slope.
                slope = (wb - wa) / (pb - pa)

                term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                        slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                        slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                        slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                        slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                        wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                        wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                mright = term1 - term2
                vright = term3 - term4

                ' Wall loads feed only the first-case totals; the ss totals are left as they were.
                mombeamsw = mombeamsw + mleft * loadfactor / span ^ 2
                momcolumnsw = momcolumnsw + mright * loadfactor / span ^ 2
                shbeamsw = shbeamsw + vleft * loadfactor / span
                shcolumnsw = shcolumnsw + vright * loadfactor / span

                ' Scanning resumes just after the last field read, so each record is used once;
                ' the loop stops when InStr finds no further tag and returns 0.
                ssf = parts(0)
                ssf = InStr(ssf, ZF1, "WLD", CompareMethod.Text)
            Loop

            'Floor loads, calculated with the same method as above
            ssf = InStr(1, ZF1, "FLD", CompareMethod.Text)
            Do While ssf <> 0
                parts = NEXTSTR(ZF1, ssf + 4, "^")
                intensity = CSng(parts(1))
                parts = NEXTSTR(ZF1, parts(0), "^")
                pa = CSng(parts(1)) / lengthratio
                parts = NEXTSTR(ZF1, parts(0), "^")
                wa = CSng(parts(1))
                parts = NEXTSTR(ZF1, parts(0), "^")
                pb = CSng(parts(1)) / lengthratio
                parts = NEXTSTR(ZF1, parts(0), "^")
                wb = CSng(parts(1))

                ' Floor loads differ from wall loads only in the multiplier 25 in place of 20.
                loadfactor = 25 * intensity * kmbo * lengthratio
                slope = (wb - wa) / (pb - pa)
                span = cbeamln

                term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                        slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                        slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                        slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                        slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                        wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                        wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                mleft = term1 - term2
                vleft = term3 - term4

                nexta = span - pb
                nextwa = wb
                nextb = span - pa
                nextwb = wa
                pa = nexta
                wa = nextwa
                pb = nextb
                wb = nextwb
                slope = (wb - wa) / (pb - pa)

                term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                        slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                        slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                        slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                        slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                        wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                        wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                mright = term1 - term2
                vright = term3 - term4

                mombeamsw = mombeamsw + mleft * loadfactor / span ^ 2
                momcolumnsw = momcolumnsw + mright * loadfactor / span ^ 2
                shbeamsw = shbeamsw + vleft * loadfactor / span
                shcolumnsw = shcolumnsw + vright * loadfactor / span

                ssf = parts(0)
                ssf = InStr(ssf, ZF1, "FLD", CompareMethod.Text)
            Loop

            '+++Find slab moments & shears+++
            ssf = InStr(1, ZF1, "SLD", CompareMethod.Text)
            ' ix counts this beam's SLD records and indexes the per-slab arrays; it becomes the
            ' slab count for the flange step.
            ix = 0
            Do While ssf <> 0
                parts = NEXTSTR(ZF1, ssf + 4, "^")
                ' An SLD record is npoints, then npoints position/ordinate pairs, then two case
                ' multipliers and a thickness. The pairs trace a piecewise-linear ordinate along
                ' the beam, and npoints may not exceed 20 nor the SLD count 10, the bounds of
                ' these arrays.
                npoints = CInt(parts(1))

                ix = ix + 1
                slabmaxdepth(ix) = 0

                'For each point input the position & depth values
                For l = 1 To npoints
                    parts = NEXTSTR(ZF1, parts(0), "^")
                    slabx(l) = CSng(parts(1))
                    parts = NEXTSTR(ZF1, parts(0), "^")
                    slabd(l) = CSng(parts(1))

                    'Find max depth of slab
                    If slabd(l) > slabmaxdepth(ix) Then slabmaxdepth(ix) = slabd(l)

                    ' slabstart and slabend are the first and last listed positions, taken along
                    ' the member without the lengthratio rescaling; the flange step compares them
                    ' only with one another.
                    If l = 1 Then slabstart(ix) = slabx(l)

                    If l = npoints Then slabend(ix) = slabx(l)
                Next
                parts = NEXTSTR(ZF1, parts(0), "^")
                ' The two multipliers feed the two load cases: loadfactor goes to the sw totals
                ' and loadfactor2 to the ss totals.
                loadfactor = CSng(parts(1)) * kmbo * lengthratio
                parts = NEXTSTR(ZF1, parts(0), "^")
                loadfactor2 = CSng(parts(1)) * kmbo * lengthratio

                ' maxvu is not reset between beams, so it ends up holding the largest second-case
                ' multiplier over all beams.
                If loadfactor2 > maxvu Then maxvu = loadfactor2

                parts = NEXTSTR(ZF1, parts(0), "^")
                slabthickness(ix) = CSng(parts(1))

                'For each zone between first & last point
                For l = 1 To (npoints - 1)
                    ' Each pair of adjacent points bounds one trapezoidal segment, which is
                    ' integrated with the same moment and reaction formulas as the wall loads.
                    pa = slabx(l) / lengthratio
                    wa = slabd(l)
                    pb = slabx(l + 1) / lengthratio
                    wb = slabd(l + 1)

                    ' Two points at the same position form a vertical step in the ordinate;
                    ' skipping them avoids dividing by pb − pa = 0 when working out the slope.
                    If pa = pb Then Continue For

                    slope = (wb - wa) / (pb - pa)
                    span = cbeamln

                    term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                            slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                            slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                    term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                            slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                            slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                    term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                            wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                    term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                            wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                    mleft = term1 - term2
                    vleft = term3 - term4

                    '*****************************************
                    'Rename new boundary conditions
                    '*****************************************
                    nexta = span - pb
                    nextwa = wb
                    nextb = span - pa
                    nextwb = wa
                    pa = nexta
                    wa = nextwa
                    pb = nextb
                    wb = nextwb
                    slope = (wb - wa) / (pb - pa)

                    term1 = wa * span ^ 2 * pb ^ 2 / 2 + wa * pb ^ 4 / 4 - 2.0 * wa * span * pb ^ 3 / 3 +
                            slope * span ^ 2 * pb ^ 3 / 3 + slope * pb ^ 5 / 5 - 2.0 * slope * span * pb ^ 4 / 4 -
                            slope * pa * span ^ 2 * pb ^ 2 / 2 - slope * pa * pb ^ 4 / 4 + 2.0 * slope * pa * span * pb ^ 3 / 3
                    term2 = wa * span ^ 2 * pa ^ 2 / 2 + wa * pa ^ 4 / 4 - 2.0 * wa * span * pa ^ 3 / 3 +
                            slope * span ^ 2 * pa ^ 3 / 3 + slope * pa ^ 5 / 5 - 2.0 * slope * span * pa ^ 4 / 4 -
                            slope * pa * span ^ 2 * pa ^ 2 / 2 - slope * pa * pa ^ 4 / 4 + 2.0 * slope * pa * span * pa ^ 3 / 3
                    term3 = wa * span * pb + slope * span * pb ^ 2 / 2 - slope * pa * span * pb -
                            wa * pb ^ 2 / 2 - slope * pb ^ 3 / 3 + slope * pa * pb ^ 2 / 2
                    term4 = wa * span * pa + slope * span * pa ^ 2 / 2 - slope * pa * span * pa -
                            wa * pa ^ 2 / 2 - slope * pa ^ 3 / 3 + slope * pa * pa ^ 2 / 2
                    mright = term1 - term2
                    vright = term3 - term4

                    ' Unlike wall and floor loads, slab segments add to both load cases, each with
                    ' its own multiplier.
                    mombeamsw = mombeamsw + mleft * loadfactor / span ^ 2
                    momcolumnsw = momcolumnsw + mright * loadfactor / span ^ 2
                    mombeamss = mombeamss + mleft * loadfactor2 / span ^ 2
                    momcolumnss = momcolumnss + mright * loadfactor2 / span ^ 2
                    shbeamsw = shbeamsw + vleft * loadfactor / span
                    shcolumnsw = shcolumnsw + vright * loadfactor / span
                    shbeamss = shbeamss + vleft * loadfactor2 / span
                    shcolumnss = shcolumnss + vright * loadfactor2 / span
                Next

                ssf = parts(0)
                ssf = InStr(ssf, ZF1, "SLD", CompareMethod.Text)
            Loop

            '**************************************************************************
            '+++Effective flange of the beam from the slabs+++
            '**************************************************************************
            nslabs = ix
            ' flangewidth sums the maximum ordinates of the slabs that are combined, flangedepth
            ' keeps the thinnest of their thicknesses, and ncombined counts them, up to two.
            flangewidth = 0
            flangedepth = 0
            ncombined = 0
            If ix > 0 Then
                For ix = 1 To nslabs
                    If ix = 1 Then
                        flangewidth = flangewidth + slabmaxdepth(ix)
                        flangedepth = slabthickness(ix)
                        ncombined = ncombined + 1
                    End If
                    ' A later slab is combined if, against some earlier slab, it ends no later
                    ' than that slab or both starts before it and ends after it; a slab that
                    ' starts at or after and ends after is not counted. Once two slabs are
                    ' combined, every further comparison is skipped.
                    If ix > 1 Then
                        For prevslab = 1 To ix - 1
                            If ncombined = 2 Then Continue For
                            If slabstart(ix) >= slabstart(prevslab) And slabend(ix) <= slabend(prevslab) Then
                                ncombined = ncombined + 1
                                flangewidth = flangewidth + slabmaxdepth(ix)
                                If slabthickness(ix) < flangedepth Then flangedepth = slabthickness(ix)
                            End If
                            If slabstart(ix) < slabstart(prevslab) And slabend(ix) <= slabend(prevslab) Then
                                ncombined = ncombined + 1
                                flangewidth = flangewidth + slabmaxdepth(ix)
                                If slabthickness(ix) < flangedepth Then flangedepth = slabthickness(ix)
                            End If
                            If slabstart(ix) < slabstart(prevslab) And slabend(ix) > slabend(prevslab) Then
                                ncombined = ncombined + 1
                                flangewidth = flangewidth + slabmaxdepth(ix)
                                If slabthickness(ix) < flangedepth Then flangedepth = slabthickness(ix)
                            End If
                        Next
                    End If
                Next
            End If

            ' The single-flange width is limited to 0.7·L/12 + beambreadth + 3·thickness, with the
            ' thickness in mm. For a 6 m beam with beambreadth 0.5 and a 150 mm slab: 0.35 + 0.5 +
            ' 0.45 = 1.3 m.
            If ncombined = 1 Then
                effwidth = 0.7 * sbeamln / 12 + beambreadth + 3.0 * flangedepth / 1000
                If effwidth < flangewidth Then flangewidth = effwidth
            End If
            ' With two flanges the limit is 0.7·L/6 + beambreadth + 6·thickness. The same beam gives
            ' 0.7 + 0.5 + 0.9 = 2.1 m.
            If ncombined = 2 Then
                effwidth = 0.7 * sbeamln / 6 + beambreadth + 6.0 * flangedepth / 1000
                If effwidth < flangewidth Then flangewidth = effwidth
            End If
            ' The section sums are in centimetres: metres times 100, millimetres divided by 10. A
            ' 0.3 by 0.6 section gives 30·60³/12 = 540000 cm⁴.
            If ncombined = 0 Then
                secmoment = beambreadth * 100 * (beamheight * 100) ^ 3 / 12
            End If
            ' The centroid is measured from the flange top: the web centroid sits at half the
            ' height and the flange centroid at half its thickness. The flange is counted only
            ' over its overhang, flangewidth − beambreadth. The second moment then adds each part's
            ' own term and its parallel-axis term about this centroid.
            If ncombined > 0 Then
                centroid = (beambreadth * 100 * beamheight * 100 * (beamheight * 100) / 2 + (flangewidth - beambreadth) * 100 * flangedepth / 10 * flangedepth / 20) /
                           (beambreadth * 100 * beamheight * 100 + (flangewidth - beambreadth) * 100 * flangedepth / 10)
                secmoment = beambreadth * 100 * (beamheight * 100) ^ 3 / 12 +
                            beambreadth * 100 * beamheight * 100 * (beamheight * 100 / 2 - centroid) ^ 2 +
                            (flangewidth - beambreadth) * 100 * (flangedepth / 10) ^ 3 / 12 +
                            (flangewidth - beambreadth) * 100 * (flangedepth / 10) * (flangedepth / 20 - centroid) ^ 2
            End If

            kflvalue = secmoment / (sbeamln * 100)

            ' The KFL fields are stiffness, slab count, flange width and flange thickness. The
            ' node stiffness step reads the stiffness back as field 2 of mbeamdata, so KFL must
            ' stay first in that string.
            zf4 = "KFL^" + Format(kflvalue, "##0") + "^" + Format(ncombined, "#0") + "^" + Format(flangewidth, "#0.00") + "^" + Format(flangedepth, "##0") + "^"

            'Point loads
            '**************************************************************************
            ssf = InStr(1, ZF1, "PPL", CompareMethod.Text)

            Do While ssf <> 0

                ' A PPL record holds the position from the start, the first-case load and the
                ' second-case load. The position goes onto the plan span and the loads take kmbo,
                ' as for the other loads.
                parts = NEXTSTR(ZF1, ssf + 4, "^")
                pa = CSng(parts(1)) / lengthratio

                parts = NEXTSTR(ZF1, parts(0), "^")
                ppload = CSng(parts(1)) * kmbo

                parts = NEXTSTR(ZF1, parts(0), "^")
                ppload2 = CSng(parts(1)) * kmbo

                span = cbeamln
                pb = span - pa
                ' These are the fixed-end moments Pab²/L² and Pa²b/L² and the reactions Pb/L and
                ' Pa/L. A load of 10 at a = 2 on L = 6 gives b = 4, end moments 8.89 and 4.44, and
                ' reactions 6.67 and 3.33.
                mombeamsw = mombeamsw + ppload * pa * pb ^ 2 / span ^ 2
                momcolumnsw = momcolumnsw + ppload * pb * pa ^ 2 / span ^ 2
                mombeamss = mombeamss + ppload2 * pa * pb ^ 2 / span ^ 2
                momcolumnss = momcolumnss + ppload2 * pb * pa ^ 2 / span ^ 2
                shbeamsw = shbeamsw + ppload * pb / span
                shcolumnsw = shcolumnsw + ppload * pa / span
                shbeamss = shbeamss + ppload2 * pb / span
                shcolumnss = shcolumnss + ppload2 * pa / span

                ssf = parts(0)
                ssf = InStr(ssf, ZF1, "PPL", CompareMethod.Text)

            Loop

            'End fixity of the beam
            is1(k) = NthField(mbeamsect(k), 4, "^")
            ' A flag of 0 releases that end. With a start release, the far-end moment becomes the
            ' start shear times the plan span and both shears move to the far end; the uniform 4.5
            ' load on 6 m gives a far moment of 13.5 × 6 = 81 and a far shear of 27. An end
            ' release mirrors this, and if both flags are 0 only the start-release branch runs.
            is2(k) = NthField(mbeamsect(k), 5, "^")
            If is1(k) = 0 Then         'start end released
                momcolumnsw = shbeamsw * cbeamln
                momcolumnss = shbeamss * cbeamln
                shcolumnsw = shbeamsw + shcolumnsw
                shcolumnss = shbeamss + shcolumnss
                mombeamsw = 0
                mombeamss = 0
                shbeamsw = 0
                shbeamss = 0
            ElseIf is2(k) = 0 Then     'far end released
                mombeamsw = shcolumnsw * cbeamln
                mombeamss = shcolumnss * cbeamln
                shbeamsw = shcolumnsw + shbeamsw
                shbeamss = shcolumnss + shbeamss
                momcolumnsw = 0
                momcolumnss = 0
                shcolumnsw = 0
                shcolumnss = 0
            End If

            ' FEM holds the start then the far-end moment for the first case, then the same pair
            ' for the second; the distribution loop reads them in this order.
            zf5 = "FEM^" + Format(mombeamsw, "#0.00") + "^" + Format(momcolumnsw, "#0.00") + "^" +
                  Format(mombeamss, "#0.00") + "^" + Format(momcolumnss, "#0.00") + "^"

            ' SFS keeps the same order for the shears: start and far end of the first case, then
            ' of the second.
            zf6 = "SFS^" + Format(shbeamsw, "#0.00") + "^" + Format(shcolumnsw, "#0.00") + "^" +
                  Format(shbeamss, "#0.00") + "^" + Format(shcolumnss, "#0.00") + "^"

            'Fixed end moments acting at either end of each member
            mbeamdata(k) = zf4 + zf5 + zf6
        Next

        '===================================================================================

        Dim mbeamstart(5000), mbeamend(5000) As String

        'identify all member nodes. Create a list of all nodes (mnodes(l)) in table
        l = 0
        ' Nodes are the distinct endpoints of the columns and then of the beams, in the order
        ' first met. l is advanced for each candidate and stepped back when an equal point is
        ' already listed, so it finishes as the count of distinct nodes.
        For k = 1 To ncolumns
            l = l + 1
            If l = 1 Then
                mnodes(l) = x2(k)
            Else
                found = 0
                For ix = 1 To (l - 1)
                    If mnodes(ix) = x2(k) Then found = 1
                Next
                If found = 0 Then
                    mnodes(l) = x2(k)
                Else
                    l = l - 1
                End If
            End If

            l = l + 1
            If l = 1 Then
                mnodes(l) = y2(k)
            Else
                found = 0
                For ix = 1 To (l - 1)
                    If mnodes(ix) = y2(k) Then found = 1
                Next
                If found = 0 Then
                    mnodes(l) = y2(k)
                Else
                    l = l - 1
                End If
            End If
        Next

        'Determine the nodes of the selected beams
        For k = 1 To nbeams
            l = l + 1
            If l = 1 Then
                mnodes(l) = x1(k)
            Else
                found = 0
                For ix = 1 To (l - 1)
                    If mnodes(ix) = x1(k) Then found = 1
                Next
                If found = 0 Then
                    mnodes(l) = x1(k)
                Else
                    l = l - 1
                End If
            End If

            l = l + 1
            If l = 1 Then
                mnodes(l) = y1(k)
            Else
                found = 0
                For ix = 1 To (l - 1)
                    If mnodes(ix) = y1(k) Then found = 1
                Next
                If found = 0 Then
                    mnodes(l) = y1(k)
                Else
                    l = l - 1
                End If
            End If
        Next

        m = l       'Size of node array

        Dim a1(5000), bangle1(5000), a2(5000), bangle2(5000) As Single
        Dim noderesults(5000) As String
        Dim colnodes(5000) As Integer

        'initialize values
        For k = 1 To m
            ' mbeamstart collects each node's stiffness records, mbeamend the moment records of
            ' the current case, and noderesults the formatted output of both cases.
            mbeamstart(k) = ""
            mbeamend(k) = ""
            noderesults(k) = ""
        Next

        'Loop through beams
        For k = 1 To nbeams

            'Find angle of the member to horizontal
            a1(k) = Format(RadiansToDegrees(GETANG(x1(k), y1(k))), "#0")

            'Angle seen from the end of the member
            bangle1(k) = a1(k) + 180.0

            ' a1 has been rounded to whole degrees, and bangle1 is the reverse direction folded
            ' into [0, 360), so a beam at 30° is seen at 210° from its end node. These angles
            ' label the beam at each node in the KFB, DFB and CFB records.
            If bangle1(k) >= 360 Then bangle1(k) = bangle1(k) - 360
            If a1(k) >= 360 Then a1(k) = a1(k) - 360

            ' Each beam adds a KFB record of direction and stiffness to the node at each of its
            ' ends. A beam with either end released adds zero stiffness, which gives it a
            ' distribution factor of 0 at those nodes.
            For l = 1 To m

                'start node of the beam
                If mnodes(l) = x1(k) Then
                    If is1(k) = 0 Or is2(k) = 0 Then
                        b1 = 0
                    End If
                    If is1(k) = 1 And is2(k) = 1 Then
                        b1 = CSng(NthField(mbeamdata(k), 2, "^"))
                    End If
                    mbeamstart(l) = mbeamstart(l) + "KFB^" + Format(a1(k), "#0") + "^" +
                        Format(b1, "#0") + "^"
                End If

                'end node of the beam
                If mnodes(l) = y1(k) Then
                    If is1(k) = 0 Or is2(k) = 0 Then
                        b1 = 0
                    End If
                    If is1(k) = 1 And is2(k) = 1 Then
                        b1 = CSng(NthField(mbeamdata(k), 2, "^"))
                    End If
                    mbeamstart(l) = mbeamstart(l) + "KFB^" + Format(bangle1(k), "#0") + "^" +
                        Format(b1, "#0") + "^"
                End If
            Next

        Next

        'Column stiffnesses for each column in selection set
        Dim columntype(5000) As String

        ' Field 2 of the column data selects the shape, and the dimensions are divided by 10 to
        ' give centimetres, as for the beams. The orientation angle is folded into [0, 180), and
        ' bangle2 is the perpendicular axis, folded the same way: an angle of 150 gives 60.
        For k = 1 To ncolumns
            If NthField(mcolumnsect(k), 2, "^") = "R" Then
                columntype(k) = "R"
                coldepth = CSng(NthField(mcolumnsect(k), 3, "^")) / 10.0
                colwidth = CSng(NthField(mcolumnsect(k), 4, "^")) / 10.0
                a2(k) = CSng(NthField(mcolumnsect(k), 5, "^"))
                If a2(k) >= 180 Then a2(k) = a2(k) - 180
                bangle2(k) = a2(k) + 90
                If bangle2(k) >= 180 Then bangle2(k) = bangle2(k) - 180
                ' For depth 500 and width 300, ixx = 30·50³/12 = 312500 cm⁴, paired below with a2,
                ' and iyy = 50·30³/12 = 112500 cm⁴, paired with bangle2.
                ixx = colwidth * coldepth ^ 3 / 12
                iyy = coldepth * colwidth ^ 3 / 12
            End If

            If NthField(mcolumnsect(k), 2, "^") = "C" Then
                columntype(k) = "C"
                coldepth = CSng(NthField(mcolumnsect(k), 3, "^")) / 10
                a2(k) = CSng(NthField(mcolumnsect(k), 4, "^"))
                If a2(k) >= 180 Then a2(k) = a2(k) - 180
                bangle2(k) = a2(k) + 90
                If bangle2(k) >= 180 Then bangle2(k) = bangle2(k) - 180
                ' Circular sections take π as 22/7 in πd⁴/64, and the value is the same about both
                ' axes.
                ixx = 22 / 7 / 64 * coldepth ^ 4
                iyy = ixx
            End If

            'nodes lying on the column line
            ix = 0
            ' Every node sharing the X and Y of the column's start point, within
            ' ApproximatelyEqual, is placed on the column, so beam connections partway up the line
            ' become extra nodes on it.
            For l = 1 To m
                If ApproximatelyEqual(x2(k).X, mnodes(l).X) And ApproximatelyEqual(x2(k).Y, mnodes(l).Y) Then
                    ix = ix + 1
                    colnodes(ix) = l
                End If
            Next

            'sort the nodes by level
            For l = 1 To ix
                ' Sorting by Z puts the nodes in ascending level, so each consecutive pair is one
                ' column segment.
                For jj = l + 1 To ix
                    If mnodes(colnodes(jj)).Z < mnodes(colnodes(l)).Z Then
                        tmpnode = colnodes(jj)
                        colnodes(jj) = colnodes(l)
                        colnodes(l) = tmpnode
                    End If
                Next
            Next

            ' Each segment gets its own stiffness I/L with the length in cm. The lower node
            ' records the segment above it as KFU and the upper node the segment below it as KFD,
            ' each with one angle and stiffness pair per bending axis.
            For l = 2 To ix
                colseglen = Dist3d(mnodes(colnodes(l)), mnodes(colnodes(l - 1)))
                fixity_k = ixx / (colseglen * 100)
                fixity_kv = iyy / (colseglen * 100)
                mbeamstart(colnodes(l - 1)) = mbeamstart(colnodes(l - 1)) + "KFU^" + Format(a2(k), "#0") + "^" + Format(fixity_k, "#0") + "^" +
                    Format(bangle2(k), "#0") + "^" + Format(fixity_kv, "#0") + "^"
                mbeamstart(colnodes(l)) = mbeamstart(colnodes(l)) + "KFD^" + Format(a2(k), "#0") + "^" + Format(fixity_k, "#0") + "^" +
                    Format(bangle2(k), "#0") + "^" + Format(fixity_kv, "#0") + "^"
            Next
        Next

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++     Distribution factors at each node                   ++
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim mdistfact(5000) As String
        ' Each factor is the member stiffness divided by SumKfStiffness for its angle at the node. A
        ' zero sum gives a factor of 0 rather than a division by zero. Column records carry two
        ' angle-stiffness pairs, so each gives two factors after one DFD or DFU code.
        For k = 1 To m
            mdistfact(k) = ""

            ' Each KFB record gives one DFB record with the same angle, in the order the stiffness
            ' records were written.
            ssf = InStr(1, mbeamstart(k), "KFB", CompareMethod.Text)
            Do While ssf <> 0
                parts = NEXTSTR(mbeamstart(k), ssf + 4, "^")
                memberangle = CSng(parts(1))
                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                fixity_k = CSng(parts(1))
                ssf = parts(0)
                kfmsum = SumKfStiffness(memberangle, mbeamstart(k))
                'calculate k/∑k
                If kfmsum = 0 Then
                    distfactor1 = 0
                End If
                If kfmsum <> 0 Then
                    distfactor1 = fixity_k / kfmsum
                End If
                mdistfact(k) = mdistfact(k) + "DFB^" + Format(memberangle, "#0") + "^" +
                    Format(distfactor1, "#0.000") + "^"
                'find next stage
                ssf = InStr(ssf, mbeamstart(k), "KFB", CompareMethod.Text)
            Loop

            ' A KFD record holds two angle and stiffness pairs. The second pair is read on from
            ' where the first ended, becomes a second factor in the same DFD record, and scanning
            ' resumes only after it; KFU records below are handled the same way.
            ssf = InStr(1, mbeamstart(k), "KFD", CompareMethod.Text)
            Do While ssf <> 0

                parts = NEXTSTR(mbeamstart(k), ssf + 4, "^")
                memberangle = CSng(parts(1))
                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                fixity_k = CSng(parts(1))

                kfmsum = SumKfStiffness(memberangle, mbeamstart(k))

                'k/∑k
                If kfmsum = 0 Then
                    distfactor2 = 0
                End If
                If kfmsum <> 0 Then
                    distfactor2 = fixity_k / kfmsum
                End If

                mdistfact(k) = mdistfact(k) + "DFD^" + Format(memberangle, "#0") + "^" +
                    Format(distfactor2, "#0.000") + "^"

                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                memberangle = CSng(parts(1))
                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                fixity_k = CSng(parts(1))
                kfmsum = SumKfStiffness(memberangle, mbeamstart(k))

                If kfmsum = 0 Then
                    distfactor2 = 0
                End If
                If kfmsum <> 0 Then
                    distfactor2 = fixity_k / kfmsum
                End If

                mdistfact(k) = mdistfact(k) + Format(memberangle, "#0") + "^" +
                    Format(distfactor2, "#0.000") + "^"

                ssf = parts(0)
                ssf = InStr(ssf, mbeamstart(k), "KFD", CompareMethod.Text)

            Loop

            ssf = InStr(1, mbeamstart(k), "KFU", CompareMethod.Text)
            Do While ssf <> 0

                parts = NEXTSTR(mbeamstart(k), ssf + 4, "^")
                memberangle = CSng(parts(1))
                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                fixity_k = CSng(parts(1))

                kfmsum = SumKfStiffness(memberangle, mbeamstart(k))

                If kfmsum = 0 Then
                    distfactor2 = 0
                End If
                If kfmsum <> 0 Then
                    distfactor2 = fixity_k / kfmsum
                End If

                mdistfact(k) = mdistfact(k) + "DFU^" + Format(memberangle, "#0") + "^" +
                    Format(distfactor2, "#0.000") + "^"

                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                memberangle = CSng(parts(1))
                parts = NEXTSTR(mbeamstart(k), parts(0), "^")
                fixity_k = CSng(parts(1))
                kfmsum = SumKfStiffness(memberangle, mbeamstart(k))

                If kfmsum = 0 Then
                    distfactor2 = 0
                End If
                If kfmsum <> 0 Then
                    distfactor2 = fixity_k / kfmsum
                End If

                mdistfact(k) = mdistfact(k) + Format(memberangle, "#0") + "^" +
                    Format(distfactor2, "#0.000") + "^"

                ssf = parts(0)
                ssf = InStr(ssf, mbeamstart(k), "KFU", CompareMethod.Text)

            Loop
        Next

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++     Moment distribution, once for each pair of end moments         ++
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        kmo = 1
        ' kmo selects the load case: pass 1 distributes the first-case fixed-end moments and pass
        ' 2 the second. Everything down to the loop end repeats for each case, with mbeamend
        ' rebuilt from empty.
        Do
            For l = 1 To m
                mbeamend(l) = ""
            Next

            'Fixed end moments at each node
            For k = 1 To nbeams
                ssf = InStr(1, mbeamdata(k), "FEM", CompareMethod.Text)
                parts = NEXTSTR(mbeamdata(k), ssf + 4, "^")
                If kmo = 1 Then
                    ' Fixed-end moments enter the distribution with their sign reversed. All four
                    ' FEM fields are read to step past them, but only the pair for the current
                    ' case is kept.
                    lend = CSng(parts(1)) * -1
                End If
                parts = NEXTSTR(mbeamdata(k), parts(0), "^")
                If kmo = 1 Then
                    rend = CSng(parts(1)) * -1
                End If
                parts = NEXTSTR(mbeamdata(k), parts(0), "^")
                If kmo = 2 Then
                    lend = CSng(parts(1)) * -1
                End If
                parts = NEXTSTR(mbeamdata(k), parts(0), "^")
                If kmo = 2 Then
                    rend = CSng(parts(1)) * -1
                End If
                ssf = parts(0)

                For l = 1 To m
                    ' Each end moment is tagged with the beam's direction at that node, a1 at the
                    ' start node and bangle1 at the end node, the same angles the KFB and DFB
                    ' records carry.
                    If mnodes(l) = x1(k) Then
                        mbeamend(l) = mbeamend(l) + "CFB^" + Format(a1(k), "#0") + "^" + Format(lend, "#0.00") + "^"
                    End If
                    If mnodes(l) = y1(k) Then
                        mbeamend(l) = mbeamend(l) + "CFB^" + Format(bangle1(k), "#0") + "^" + Format(rend, "#0.00") + "^"
                    End If
                Next
            Next

            ' tempstring6 holds the moments distributed at each node in the current round; it is
            ' rebuilt every round and is what the carry-over steps read.
            Dim tempstring6(5000) As String
            iter = 0
            Do
                For k = 1 To m
                    tempstring6(k) = ""

                    ssf = InStr(1, mdistfact(k), "DFB", CompareMethod.Text)
                    Do While ssf <> 0
                        parts = NEXTSTR(mdistfact(k), ssf + 4, "^")
                        memberangle = CSng(parts(1))
                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        distfactor = CSng(parts(1))
                        ssf = parts(0)

                        ' The distributed moment is minus the factor times the value
                        ' SumCosineContributions derives for this direction from the node's
                        ' current end moments.
                        sum2 = SumCosineContributions(memberangle, mbeamend(k))

                        'DMB
                        kfmsum1 = distfactor * sum2 * -1

                        tempstring6(k) = tempstring6(k) + "DMB^" + Format(memberangle, "#0") + "^" +
                            Format(kfmsum1, "#0.00") + "^"

                        'find next statement
                        ssf = InStr(ssf, mdistfact(k), "DFB", CompareMethod.Text)
                    Loop

                    ssf = InStr(1, mdistfact(k), "DFD", CompareMethod.Text)
                    Do While ssf <> 0
                        parts = NEXTSTR(mdistfact(k), ssf + 4, "^")
                        memberangle = CSng(parts(1))
                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        distfactor = CSng(parts(1))

                        sum2 = SumCosineContributions(memberangle, mbeamend(k))
                        kfmsum2 = distfactor * sum2 * -1

                        tempstring6(k) = tempstring6(k) + "DMD^" +
                            Format(memberangle, "#0") + "^" +
                            Format(kfmsum2, "#0.00") + "^"

                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        memberangle = CSng(parts(1))
                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        distfactor = CSng(parts(1))
                        ssf = parts(0)

                        sum2 = SumCosineContributions(memberangle, mbeamend(k))
                        kfmsum2 = distfactor * sum2 * -1

                        tempstring6(k) = tempstring6(k) + Format(memberangle, "#0") + "^" +
                            Format(kfmsum2, "#0.00") + "^"
                        'find next statement
                        ssf = InStr(ssf, mdistfact(k), "DFD", CompareMethod.Text)
                    Loop

                    ssf = InStr(1, mdistfact(k), "DFU", CompareMethod.Text)
                    Do While ssf <> 0
                        parts = NEXTSTR(mdistfact(k), ssf + 4, "^")
                        memberangle = CSng(parts(1))
                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        distfactor = CSng(parts(1))

                        sum2 = SumCosineContributions(memberangle, mbeamend(k))
                        kfmsum2 = distfactor * sum2 * -1

                        tempstring6(k) = tempstring6(k) + "DMU^" + Format(memberangle, "##0") + "^" +
                            Format(kfmsum2, "#0.00") + "^"

                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        memberangle = CSng(parts(1))
                        parts = NEXTSTR(mdistfact(k), parts(0), "^")
                        distfactor = CSng(parts(1))
                        ssf = parts(0)

                        sum2 = SumCosineContributions(memberangle, mbeamend(k))
                        kfmsum2 = distfactor * sum2 * -1

                        tempstring6(k) = tempstring6(k) + Format(memberangle, "#0") + "^" +
                            Format(kfmsum2, "#0.00") + "^"
                        ssf = InStr(ssf, mdistfact(k), "DFU", CompareMethod.Text)
                    Loop

                    '++ Transfer distributed moments to the end forces ++
                    FORADD(tempstring6(k), mbeamend(k))
                Next

                ' The exit sits after distribution, so each case gets ten distribution steps and
                ' nine carry-over steps, and the last round's distributed moments are added to the
                ' ends but not carried over.
                iter = iter + 1
                If iter = 10 Then Exit Do

                'Carry over along the beams
                For k = 1 To nbeams
                    ' Carry-over runs only after every node has distributed, so each node's
                    ' tempstring6 for the round is complete before any of it is passed along a
                    ' member.
                    For l = 1 To m
                        If x1(k) = mnodes(l) Then
                            startnode = l
                        End If
                        If y1(k) = mnodes(l) Then
                            endnode = l
                        End If
                    Next
                    CARADD1(a1(k), bangle1(k), tempstring6(startnode), tempstring6(endnode), mbeamend(startnode), mbeamend(endnode))
                Next

                'Carry over along the columns
                If ncolumns > 0 Then
                    ' Column nodes are found and sorted exactly as in the stiffness step, so each
                    ' consecutive pair here is the segment that received those KFU and KFD
                    ' records.
                    For k = 1 To ncolumns
                        ix = 0
                        For l = 1 To m
                            If ApproximatelyEqual(x2(k).X, mnodes(l).X) And ApproximatelyEqual(x2(k).Y, mnodes(l).Y) Then
                                ix = ix + 1
                                colnodes(ix) = l
                            End If
                        Next

                        For l = 1 To ix
                            For jj = l + 1 To ix
                                If mnodes(colnodes(jj)).Z < mnodes(colnodes(l)).Z Then
                                    tmpnode = colnodes(jj)
                                    colnodes(jj) = colnodes(l)
                                    colnodes(l) = tmpnode
                                End If
                            Next
                        Next

                        For l = 2 To ix
                            lowernode = colnodes(l - 1)
                            uppernode = colnodes(l)
                            CARADD2(a2(k), bangle2(k), tempstring6(lowernode), tempstring6(uppernode), mbeamend(lowernode), mbeamend(uppernode))
                        Next
                    Next
                End If
            Loop

            'Store the member end forces with each beam
            For k = 1 To nbeams
                For l = 1 To m
                    If x1(k) = mnodes(l) Then
                        startnode = l
                    End If
                    If y1(k) = mnodes(l) Then
                        endnode = l
                    End If
                Next

                ' cbeamln now holds the 3D length; the plan span it held earlier is no longer
                ' needed once the fixed-end moments are stored in mbeamdata.
                cbeamln = Dist3d(x1(k), y1(k))
                If is1(k) = 0 Or is2(k) = 0 Then
                    bothendsfixed = 0
                Else
                    bothendsfixed = 1
                End If
                ' bothendsfixed is 1 only when neither fixity flag is 0; CARADD3 receives it
                ' together with the beam's record, its two node end strings, the case number and
                ' the 3D length.
                CARADD3(a1(k), bangle1(k), mbeamdata(k), mbeamend(startnode), mbeamend(endnode), kmo, cbeamln, bothendsfixed, 1)
            Next

            tempstring1 = ""
            tempstring2 = ""
            tempstring3 = ""

            If kmo <= 2 Then
                For l = 1 To m
                    tempstring1 = ""
                    ' tempstring1 is cleared before each node, so each call's output is appended
                    ' to noderesults once; the first case's output comes before the second's.
                    FORADD5(mbeamend(l), tempstring1, kmo)
                    noderesults(l) = noderesults(l) + tempstring1
                Next
            End If

            kmo = kmo + 1
        Loop While kmo <= 2

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++     Maximum values along each beam                            ++
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        For k = 1 To nbeams
            tempstring2 = ""
            tempstring3 = ""
            ' The code below reads fields 1 to 21 of tempstring3 and places field i at (i − 1) ×
            ' 0.05 of the 3D length, so the series is taken as 21 samples at twentieths of the
            ' span.
            ComputeDiagramSeries(x1(k), y1(k), mbeamsect(k), mbeamdata(k), tempstring2, tempstring3)
            If is1(k) = 0 Or is2(k) = 0 Then
                ' For a beam with a released end, field 11 is taken as the value, and (11 − 1) ×
                ' 0.05 = 0.5 puts it at mid-span.
                maxvd = CSng(NthField(tempstring3, 11, "^"))
                maxvl = 0.5 * Dist3d(x1(k), y1(k))
            End If
            If is1(k) = 1 And is2(k) = 1 Then
                l = 1
                Do
                    maxvi = CSng(NthField(tempstring3, l, "^"))
                    'first value
                    If l = 1 Then
                        maxv = maxvi
                        ix = 1
                    End If
                    'find max value and its position
                    If l > 1 Then
                        ' A strict greater-than keeps the first of equal maxima. A peak at field 8
                        ' on a 6 m beam is reported at 7 × 0.05 × 6 = 2.10 m.
                        If maxvi > maxv Then
                            maxv = maxvi
                            ix = l
                        End If
                    End If
                    l = l + 1
                Loop While l <= 21
                maxvd = maxv
                maxvl = (ix - 1) * 0.05 * Dist3d(x1(k), y1(k))
            End If
            ' FMM is appended after the KFL, FEM and SFS records, so the string written to the
            ' drawing carries the position and value of the peak.
            mbeamdata(k) = mbeamdata(k) + "FMM^" + Format(maxvl, "#0.00") + "^" + Format(maxvd, "#0.00") + "^"
        Next

        'Write the results to the beams' extended data
        acTrans = db.TransactionManager.StartTransaction()
        ' Beams were numbered only among themselves, so each BEAM line's rounded endpoints are
        ' matched against x1 and y1 to recover its slot k before writing.
        For j = 0 To (nselected - 1)
            If selectedmembers(j).ObjectId.ObjectClass.DxfName = "LINE" Then
                acObj = acTrans.GetObject(selectedmembers(j).ObjectId, OpenMode.ForRead)
                Dim beamLine As Line = acObj
                selectionpoint1 = beamLine.StartPoint
                selectionpoint2 = beamLine.EndPoint
                selectionpoint1 = New Point3d(Format(selectionpoint1.X, "#0.000"), Format(selectionpoint1.Y, "#0.000"), Format(selectionpoint1.Z, "#0.000"))
                selectionpoint2 = New Point3d(Format(selectionpoint2.X, "#0.000"), Format(selectionpoint2.Y, "#0.000"), Format(selectionpoint2.Z, "#0.000"))
                GETEXTDATA(acObj, packets, outputs, "VALLETRO")
                If NthField(outputs(1), 1, "^") = "BEAM" Then
                    For k = 1 To nbeams
                        If x1(k) = selectionpoint1 And y1(k) = selectionpoint2 Then
                            ' UpgradeOpen switches the line to write mode inside this transaction.
                            ' The new buffer holds the ELTAVIO application name followed by one
                            ' ASCII string with the whole beam record.
                            acObj.UpgradeOpen()
                            Dim rb As ResultBuffer = New ResultBuffer()
                            RegApp("ELTAVIO")
                            rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "ELTAVIO"))
                            rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, mbeamdata(k)))
                            acObj.XData = rb
                            ' Matching stops at the first beam with these endpoints, so each line
                            ' receives one record.
                            Exit For
                        End If
                    Next
                End If
            End If
        Next

        '++     Total loads at each node                                   ++
        Dim mnodeloads(5000) As String
        load1 = 0
        load2 = 0
        ' Each node's load sums, over the beams meeting there, the value FORADD4 extracts from
        ' mbeamdata, with selector 1 at a start node and 2 at an end node, keeping one total per
        ' case.
        For l = 1 To m
            sumload1 = 0
            sumload2 = 0
            For k = 1 To nbeams
                If x1(k) = mnodes(l) Then
                    FORADD4(mbeamdata(k), load1, load2, 1)
                    sumload1 = sumload1 + load1
                    sumload2 = sumload2 + load2
                End If
                If y1(k) = mnodes(l) Then
                    FORADD4(mbeamdata(k), load1, load2, 2)
                    sumload1 = sumload1 + load1
                    sumload2 = sumload2 + load2
                End If
            Next
            mnodeloads(l) = "TLD^" + Format(sumload1, "#0.00") + "^" + Format(sumload2, "#0.00") + "^"
        Next

        '++     Vertical transfer down the columns                         ++
        For k = 1 To ncolumns
            ' Working down from the highest node, each node's TLD is replaced by the running total
            ' of its own load and those of every higher node on the same column line. Loads of 10,
            ' 20 and 30 from top to bottom become 10, 30 and 60.
            ix = 0
            For l = 1 To m
                If ApproximatelyEqual(x2(k).X, mnodes(l).X) And ApproximatelyEqual(x2(k).Y, mnodes(l).Y) Then
                    ix = ix + 1
                    colnodes(ix) = l
                End If
            Next

            For l = 1 To ix
                For jj = l + 1 To ix
                    If mnodes(colnodes(jj)).Z < mnodes(colnodes(l)).Z Then
                        tmpnode = colnodes(jj)
                        colnodes(jj) = colnodes(l)
                        colnodes(l) = tmpnode
                    End If
                Next
            Next

            acc1 = 0
            acc2 = 0
            For l = ix To 1 Step -1
                'get the node values
                parts = NEXTSTR(mnodeloads(colnodes(l)), 5, "^")
                ' Reading from position 5 skips the four characters of the TLD tag and its caret,
                ' so val1 and val2 are the two case totals.
                val1 = CSng(parts(1))
                parts = NEXTSTR(mnodeloads(colnodes(l)), parts(0), "^")
                val2 = CSng(parts(1))

                'add them to the values from above
                acc1 = acc1 + val1
                acc2 = acc2 + val2

                mnodeloads(colnodes(l)) = "TLD^" + Format(acc1, "#0.00") + "^" + Format(acc2, "#0.00") + "^"
            Next
        Next

        'Write out text for each node
        acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead)
        ' Model space is opened for write in the same transaction as the extended-data changes, so
        ' the single Commit below saves the beam results and the node text together.
        acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        For l = 1 To m
            ' Each node's text is its TLD record followed by the moment output of both cases.
            mnodeloads(l) = mnodeloads(l) + noderesults(l)
            JOINTX(mnodes(l).X, mnodes(l).Y, mnodes(l).Z, mnodeloads(l), acBlkTblRec, acTrans)
        Next
        acTrans.Commit()

    End Sub

End Class
