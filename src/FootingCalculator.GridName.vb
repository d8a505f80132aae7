' Builds a grid label for a point string of the form "x^y^..." by finding each coordinate's
' position in two grid files. Gname reads GRIDX.TXT and then GRIDY.TXT on file number 2, closing
' each before the next opens. ApproximatelyEqual is a separate tolerance check that Gname does not
' call.
Imports System.Math
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

    ''' <summary>
    ''' With a tolerance of 0.0001, the values 2.5 and 2.50005 count as equal.
    ''' </summary>
    Function ApproximatelyEqual(ByRef V1 As Object, ByRef V2 As Object) As Boolean
        If Math.Abs(V1 - V2) < 0.0001 Then Return True Else Return False
    End Function
    Function Gname(ByRef pt) As Object
        Dim X1, Y1 As String
        Dim I1, I2, II As Integer
        Dim Z1 As Integer = 0
        Dim Z2 As Integer = 0

        Dim Element As String = ""

        FileOpen(2, "GRIDX.TXT", Microsoft.VisualBasic.OpenMode.Input)
        I1 = LineInput(2)
        ' The first line of GRIDX.TXT holds the label mode; above 3, the result is an empty
        ' string.
        If (I1 > 3) Then
            FileClose(2)
        Else
            II = 0
            ' Positions count from 1, starting at the first line after the mode line. Matching
            ' uses exact Single equality, so 2.5 in the point does not match 2.50001 in the file.
            Do Until EOF(2)
                X1 = LineInput(2)
                Dim Grd = CSng(X1)
                II = II + 1
                If (CSng(NthField(CStr(pt), 1, "^"))) = Grd Then
                    Z1 = II
                    Exit Do
                End If
            Loop
            FileClose(2)
            '----------- GET VERTICAL -----------------
            FileOpen(2, "GRIDY.TXT", Microsoft.VisualBasic.OpenMode.Input)
            I2 = LineInput(2)
            II = 0
            Do Until EOF(2)
                Y1 = LineInput(2)
                Dim Gr = CSng(Y1)
                II = II + 1
                If (CSng(NthField(CStr(pt), 2, "^"))) = Gr Then
                    Z2 = II
                    Exit Do
                End If
            Loop
            FileClose(2)


            ' An unmatched coordinate falls back to position 1, so the label cannot tell "not
            ' found" apart from "first grid line".
            If Z2 = 0 Then Z2 = 1

            If Z1 = 0 Then Z1 = 1
            ' Mode 3, x on the 2nd line, y unmatched gives "3^2^1^".
            Element = CStr(I1) & "^" & Z1 & "^" & Z2 & "^"
        End If
        Return Element
    End Function
End Class
