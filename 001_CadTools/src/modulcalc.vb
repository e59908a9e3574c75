' Sizes the reinforcement of a continuous one-way floor beam from a data file and writes the
' results to another file. IniciarCalculoForjado drives the run: llig reads AveForj.ddd from the
' temporary folder into datg and vanos, and cross03 (several spans) or unvano (one span) gives end
' moments for three load cases. diagmom03 turns those into diagrams and factored envelopes at 37
' points per span in momcal. arma03 and arma1 pick steel areas, diameters from the gr table and
' bar lengths into armat; repasneg and repasext adjust them, and tallant03 builds the shear in
' tallcal. escriu writes AveForj.rrr and dib_diagr draws the diagrams; all steps share the module
' arrays, so each must run after the steps whose output it reads.
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility

Module Modulcalc
    ''' <summary>
    ''' General data as llig fills it: 0 is the span count, 1 and 2 the strengths that become fcd
    ''' and fyd after division by 1.5 and 1.15, 3 the factor tallant03 applies to shears, 5 to 8 the
    ''' section values (11, 30, 70 and 5 replace a 0), and 10 the smallest diameter busfi and arma03
    ''' allow.
    ''' </summary>
    Private datg() As Single
    ''' <summary>
    ''' Moment diagrams as [span, column, point], with points 0 to 36 a 36th of the span apart.
    ''' Columns 1 to 3 hold diagmom03's three load cases, column 4 the most negative factored moment
    ''' and column 5 the most positive; either stays 0 where no combination has that sign.
    ''' </summary>
    Private momcal(,,) As Single
    ''' <summary>
    ''' Shear per span at the same 37 points as momcal, filled by tallant03 from minus the left
    ''' reaction times datg(3).
    ''' </summary>
    Private tallcal(,) As Single
    ''' <summary>
    ''' Per-span moment (1.35·vanos(,2) + 1.5·vanos(,3))·L²/16 from momiso; escriu uses it as the
    ''' floor of a span's reported positive moment.
    ''' </summary>
    Private misost() As Single
    ''' <summary>
    ''' Bar-group table from grupos: column 0 is the total area of the row's bars as areafi sums
    ''' them, columns 1 to 3 their diameters, 0 meaning no bar.
    ''' </summary>
    Private gr(,) As Single
    ''' <summary>
    ''' Holds datg(1) at index 1 and datg(2) at index 3 once llig has read them.
    ''' </summary>
    Private fk(3) As Single
    ''' <summary>
    ''' Load factors: index 1 multiplies the vanos column 2 load and index 2 the column 3 load, in
    ''' momiso, diagmom03 and the end curves of diagmom03.
    ''' </summary>
    Private gamma(2) As Single
    ''' <summary>
    ''' Per-span data as [span, column]: 0 the end-support code, 1 the span length, 2 and 3 the two
    ''' uniform loads, 4 the point load (these three stored times 100), 5 the point load's distance
    ''' from the left end, 6 the width of the span's right support. vanos(1,7) is the first
    ''' support's width and vanos(1,8) a single span's far-end code.
    ''' </summary>
    Private vanos(,) As Single
    ''' <summary>
    ''' Drawing frame from encuadre, read by dib_diagr.
    ''' </summary>
    Private param() As Single
    Private historia(,) As Single
    Private mcolor(,) As Integer
    ''' <summary>
    ''' Mode read by llig when the file has it; "P" makes IniciarCalculoForjado open dib_diagr's
    ''' window.
    ''' </summary>
    Private modocalc As String
    Private tipfor As String
    ''' <summary>
    ''' Row 0 of armat covers the first support; row va covers the support at the right end of span
    ''' va. Column 0 is the steel area and columns 1 to 3 the bar diameters; −3 in column 1 marks a
    ''' section over the reduced-moment limit, or an area that no bar group holds. Columns 4 to 6
    ''' are bar lengths reaching into the span on the left, columns 7 to 9 lengths into the span on
    ''' the right. Columns 10 and 11 are the shear extension lengths at the left and right end of
    ''' span va.
    ''' </summary>
    Private armat(,) As Single

    ''' <summary>
    ''' Runs one whole calculation from data file to result file; each step reads module arrays
    ''' written by the steps before it, so the call order below is fixed.
    ''' </summary>
    Public Sub IniciarCalculoForjado()
        '
        ' senyalemos variable que contiene simetria de vanos
        Dim t As String
        ' llig replaces t with the symmetry word from the data file; repasext matches bar lengths
        ' across interior supports only when it equals "SIMETRICA".
        t = "SIMETRICA"
        '
        ' dimensionamos tabla de datos generales, de momentos, de cortantes
        ' y tabla de grupos de diámetros
        ReDim datg(20)
        ' llig reads datg(1), datg(2) and datg(3) from the file, replacing these preset values.
        datg(1) = 250.0!
        datg(2) = 5100.0!
        datg(3) = 1.6!
        ' Placeholder only: diagmom03 re-dimensions momcal to (numva, 5, 36), as tallant03 does
        ' for tallcal.
        ReDim momcal(1, 1, 1) '(0 a numva)*(0 a 5)*(0 a 36),donde el 1er elemento indica el vano,
        '               el 2do la columna y el 3er elemento el punto
        ReDim tallcal(1, 1)
        ' Rows 0 to 20; grupos fills rows 1 to 18, so rows 19 and 20 stay 0 and busfi reaches row
        ' 20 only for an area no group holds.
        ReDim gr(20, 3)
        ' llig re-dimensions vanos to (span count, 8).
        ReDim vanos(1, 1)

        ' leemos los datos de obra y rellenamos vanos
        Call llig(datg, vanos, t)
        '
        Dim numva As Short

        ' CShort rounds the stored count; every later loop runs spans 1 to numva.
        numva = CShort(datg(0))
        '
        ' rellenamos array de coeficientes parciales de seguridad
        gamma(1) = 1.35!
        gamma(2) = 1.5!
        ' y de resistencias de cálculo
        fk(1) = datg(1)
        fk(3) = datg(2)
        '
        Dim mom00(0 To numva, 0 To 3, 0 To 2) As Single    ' aquí almacenaremos momentos de extremo
        ' para cada vano
        ReDim armat(numva, 11)
        ReDim misost(numva)
        ' Runs before ajustaluz, so misost uses the span lengths as read, not the rounded ones.
        Call momiso(misost, vanos, datg)
        '
        Call ajustaluz(vanos, numva)
        '
        If numva > 1 Then
            Call cross03(vanos, mom00, numva)
        Else
            Call unvano(vanos, mom00, numva)

        End If
        '
        Call diagmom03(numva, vanos, mom00, momcal)

        ' Must run before dib_diagr, which reads param.
        Call encuadre(numva, vanos)

        ' busfi, called from arma03, searches gr, so grupos must fill it first.
        Call grupos(gr)

        ' arma03 sets areas and diameters per support; arma1 reads them to set bar lengths, and
        ' the two review steps then adjust diameters and lengths.
        Call arma03(datg, vanos, momcal, gr, armat)
        Call arma1(datg, vanos, momcal, gr, armat)

        Call repasneg(datg, vanos, armat)
        Call repasext(vanos, datg, armat, t)
        '
        Call tallant03(datg, vanos, momcal, armat, tallcal)
        Call escriu(datg, armat, momcal, tallcal, misost)
        ' Drawing runs only after the result file has been written.
        If modocalc = "P" Then Call dib_diagr(datg, vanos, momcal, tallcal)


    End Sub


    Public Sub definecolor(ByRef mcolor(,) As Integer)

    End Sub
    ' dibuja un apoyo puntual
    Public Sub dib_apoy(ByRef xx As Single, ByRef yy As Single, ByRef an1 As Single, ByRef tipo As Short)

    End Sub
    ''' <summary>
    ''' Fills historia for one of eight cases nn: each case writes pairs into columns 1 and 2 of
    ''' consecutive rows from row 0 and its own number into historia(31, 1). Any other nn leaves the
    ''' array unchanged. The caller's array must reach row 31 and column 2, or the assignments
    ''' throw.
    ''' </summary>
    Public Sub feshistoria(ByRef nn As Short, ByRef historia(,) As Single)

        Select Case nn
            Case 1
                historia(0, 1) = 6
                historia(0, 2) = 90
                historia(1, 1) = 43
                historia(1, 2) = 28
                historia(2, 1) = 15
                historia(2, 2) = 60
                historia(3, 1) = 14
                historia(3, 2) = 90
                historia(4, 1) = 28
                historia(4, 2) = 140
                historia(5, 1) = -28
                historia(5, 2) = 142
                historia(6, 1) = 28
                historia(6, 2) = 5000
                historia(31, 1) = 1
            Case 2
                historia(0, 1) = 6
                historia(0, 2) = 60
                historia(1, 1) = 43
                historia(1, 2) = 14
                historia(2, 1) = 15
                historia(2, 2) = 40
                historia(3, 1) = 14
                historia(3, 2) = 60
                historia(4, 1) = 28
                historia(4, 2) = 130
                historia(5, 1) = -28
                historia(5, 2) = 132
                historia(6, 1) = 28
                historia(6, 2) = 5000
                historia(31, 1) = 2
            Case 3
                historia(0, 1) = 8
                historia(0, 2) = 120
                historia(1, 1) = 64.5!
                historia(1, 2) = 14
                historia(2, 1) = 32.2!
                historia(2, 2) = 28
                historia(3, 1) = -53.75!
                historia(3, 2) = 42
                historia(4, 1) = 15
                historia(4, 2) = 100
                historia(5, 1) = 14
                historia(5, 2) = 120
                historia(6, 1) = 28
                historia(6, 2) = 200
                historia(7, 1) = -28
                historia(7, 2) = 202
                historia(8, 1) = 28
                historia(8, 2) = 5000
                historia(31, 1) = 3
            Case 4
                historia(0, 1) = 8
                historia(0, 2) = 80
                historia(1, 1) = 64.5!
                historia(1, 2) = 7
                historia(2, 1) = 32.2!
                historia(2, 2) = 14
                historia(3, 1) = -53.75!
                historia(3, 2) = 21
                historia(4, 1) = 15
                historia(4, 2) = 50
                historia(5, 1) = 14
                historia(5, 2) = 80
                historia(6, 1) = 28
                historia(6, 2) = 200
                historia(7, 1) = -28
                historia(7, 2) = 202
                historia(8, 1) = 28
                historia(8, 2) = 5000
                historia(31, 1) = 4
            Case 5
                historia(0, 1) = 10
                historia(0, 2) = 120
                historia(1, 1) = 53.75!
                historia(1, 2) = 14
                historia(2, 1) = 13.33!
                historia(2, 2) = 28
                historia(3, 1) = 16.77!
                historia(3, 2) = 42
                historia(4, 1) = 21.07!
                historia(4, 2) = 56
                historia(5, 1) = -61.92!
                historia(5, 2) = 70
                historia(6, 1) = 15
                historia(6, 2) = 100
                historia(7, 1) = 14
                historia(7, 2) = 120
                historia(8, 1) = 28
                historia(8, 2) = 200
                historia(9, 1) = -28
                historia(9, 2) = 202
                historia(10, 1) = 28
                historia(10, 2) = 5000
                historia(31, 1) = 5
            Case 6
                historia(0, 1) = 10
                historia(0, 2) = 80
                historia(1, 1) = 53.75!
                historia(1, 2) = 7
                historia(2, 1) = 13.33!
                historia(2, 2) = 14
                historia(3, 1) = 16.77!
                historia(3, 2) = 21
                historia(4, 1) = 21.07!
                historia(4, 2) = 28
                historia(5, 1) = -61.92!
                historia(5, 2) = 35
                historia(6, 1) = 15
                historia(6, 2) = 65
                historia(7, 1) = 14
                historia(7, 2) = 80
                historia(8, 1) = 28
                historia(8, 2) = 200
                historia(9, 1) = -28
                historia(9, 2) = 202
                historia(10, 1) = 28
                historia(10, 2) = 5000
                historia(31, 1) = 6
            Case 7
                historia(0, 1) = 6
                historia(0, 2) = 110
                historia(1, 1) = 45
                historia(1, 2) = 28
                historia(2, 1) = 14
                historia(2, 2) = 80
                historia(3, 1) = 14
                historia(3, 2) = 110
                historia(4, 1) = 27
                historia(4, 2) = 140
                historia(5, 1) = -27
                historia(5, 2) = 142
                historia(6, 1) = 27
                historia(6, 2) = 5000
                historia(31, 1) = 7
            Case 8
                historia(0, 1) = 6
                historia(0, 2) = 80
                historia(1, 1) = 45
                historia(1, 2) = 28
                historia(2, 1) = 14
                historia(2, 2) = 80
                historia(3, 1) = 14
                historia(3, 2) = 110
                historia(4, 1) = 27
                historia(4, 2) = 140
                historia(5, 1) = -27
                historia(5, 2) = 142
                historia(6, 1) = 27
                historia(6, 2) = 5000
                historia(31, 1) = 8
        End Select
    End Sub
    ''' <summary>
    ''' Frames the beam for dib_diagr: param(0) is the beam's total length, param(1) the horizontal
    ''' scale in pixels per unit of length, so that the beam spans 700 pixels, and param(2) the
    ''' horizontal origin of the drawing in pixels.
    ''' </summary>
    Public Sub encuadre(ByRef nva As Short, ByRef vanos As Single(,))
        Dim va As Short
        ' ReDim clears param, so the sum below starts from 0 on every call.
        ReDim param(2)
        For va = 1 To nva
            param(0) = param(0) + vanos(va, 1)
        Next
        ' Example: spans 4.00 and 3.00 give param(0) = 7 and param(1) = 100 pixels per unit of
        ' length.
        param(1) = 700 / param(0)
        param(2) = 50
    End Sub

    ''' <summary>
    ''' Rounds a length to a multiple of 0.05: it truncates to hundredths, then moves by the
    ''' remainder mod 5, up for 3 or 4 and down for 1 or 2. Example: 2.437 gives 243, remainder 3,
    ''' plus 2 is 245, so 2.45; 2.41 gives 241, remainder 1, so 2.40.
    ''' </summary>
    Public Function ajust(ByRef llarg As Single) As Single

        Dim no51, ras, r, nou As Single
        ' Int truncates, so 2.429 becomes 242 and ends at 2.40, although 2.45 is closer.
        no51 = Int(llarg * 100)
        ras = no51 Mod 5
        Select Case ras
            Case 0
            Case Is > 2
                r = 5 - ras
            Case Else
                r = -ras
        End Select
        no51 = no51 + r
        nou = no51 / 100
        Return nou
    End Function
    ''' <summary>
    ''' Rounds each span length to hundredths: CShort rounds to the nearest integer, halves going to
    ''' the even one, so 4.237 becomes 424 and then 4.24. A length over 327.67 overflows the Short
    ''' and throws.
    ''' </summary>
    Public Sub ajustaluz(ByRef vanos As Single(,), ByRef nva As Short)

        Dim va, entera As Short
        For va = 1 To nva
            entera = CShort(vanos(va, 1) * 100)
            vanos(va, 1) = CSng(entera / 100)
        Next
    End Sub
    ''' <summary>
    ''' Returns 15 for diameters 6, 8 and 10, 20 for 12 and 30 for 16; any other diameter gets the
    ''' default return value of 0.
    ''' </summary>
    Public Function ancla(ByRef fi As Single) As Single
        Select Case fi
            Case 6.0!, 8.0!, 10.0!
                ancla = 15
            Case 12.0!
                ancla = 20
            Case 16.0!
                ancla = 30
        End Select
    End Function

    ''' <summary>
    ''' Looks up a factor from fck within a band of fyk: 3900 to 4200, 4900 to 5200, or exactly
    ''' 6100. In each band the tests run from loosest to tightest bound, so the last true one wins:
    ''' fck = 210 in the first band passes up to ≤ 225 and returns 13. An fck over 500 or an fyk
    ''' outside the bands returns 0, and lb then falls back on its fyk·di/2000 floor.
    ''' </summary>
    Public Function anclm(ByRef fck As Single, ByRef fyk As Single) As Single
        If fyk >= 390 * 10 And fyk <= 420 * 10 Then
            If fck <= 500 Then anclm = 7
            If fck <= 400 Then anclm = 8
            If fck <= 350 Then anclm = 9
            If fck <= 300 Then anclm = 10
            If fck <= 250 Then anclm = 12
            If fck <= 225 Then anclm = 13
            If fck <= 200 Then anclm = 14
            If fck <= 175 Then anclm = 16
            If fck <= 150 Then anclm = 18
            If fck <= 125 Then anclm = 19
        ElseIf fyk >= 490 * 10 And fyk <= 520 * 10 Then
            If fck <= 500 Then anclm = 10
            If fck <= 400 Then anclm = 11
            If fck <= 350 Then anclm = 12
            If fck <= 300 Then anclm = 13
            If fck <= 250 Then anclm = 15
            If fck <= 225 Then anclm = 17
            If fck <= 200 Then anclm = 19
            If fck <= 175 Then anclm = 21
        ElseIf fyk = 610 * 10 Then
            If fck <= 500 Then anclm = 14
            If fck <= 400 Then anclm = 15
            If fck <= 350 Then anclm = 16
            If fck <= 300 Then anclm = 17
            If fck <= 250 Then anclm = 19
            If fck <= 225 Then anclm = 21
            If fck <= 200 Then anclm = 23
        Else
            anclm = 0
        End If

    End Function

    ''' <summary>
    ''' Area of one bar from its diameter, 0.0078539·fi², that is π/4·(fi/10)²: a 10 bar gives 0.785
    ''' and a 12 bar 1.131, the same scale as gr's column 0.
    ''' </summary>
    Public Function areafi(ByRef fi As Single) As Single
        areafi = CSng(0.0078539 * (fi ^ 2))
    End Function


    ''' <summary>
    ''' Sets steel area and diameters per support row of armat from momcal column 4: row 0 from the
    ''' first-end code, interior rows from the moments at the support faces, the last row from the
    ''' far-end code. A reduced moment over its limit marks the row with −3. IniciarCalculoForjado
    ''' calls arma03 instead.
    ''' </summary>
    Public Sub arma(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, _
                    ByRef gr(,) As Single, ByRef armat(,) As Single)


        Dim as1, as2, mcalc As Single
        Dim fes1, fes2, fes3 As Short
        Dim mcen, momneg, ls As Single
        Dim va, numva As Short

        Dim vmpos, vmneg, xc, xc0 As Single
        Dim pe1, hor, esw As Single
        Dim alfadif As Single

        numva = CShort(datg(0))
        Dim fcd, fyd, anchs, heig, rc, rh As Single
        '
        '
        fcd = CSng(datg(1) / 1.5)
        fyd = CSng(datg(2) / 1.15)
        alfadif = datg(3) / 1000
        alfadif = 1.0!

        anchs = datg(5)
        heig = datg(6)
        rc = datg(7)
        rh = datg(8)
        alfadif = rc / 100

        ' calculo del area teorica
        ' caso voladizo
        Dim ver As Single
        ' ver = 15 gives fesdim1 the depth-ratio limit xd = (1 − 0.15 − 0.44)/1.25 = 0.328.
        ver = 15.0!

        Select Case vanos(1, 0)
            Case 0
                ' sin voladizo
                mcalc = 0
                armat(0, 0) = 0
                armat(0, 1) = 0
                armat(0, 2) = 0
                armat(0, 3) = 0
            Case 1, 2, 3
                ' voladizo
                mcalc = -alfadif * momcal(1, 4, 0) / 1000
        End Select
        ' Reduced moment mcalc·100000/(fcd·anchs·(heig − 2)²); only a positive value leads to
        ' bars, so a code-0 first end, with mcalc = 0, leaves row 0 at zero.
        esw = CSng(mcalc * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
        If esw > 0 Then
            If esw < 0.36 Then
                fes1 = 1
                Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                             mcalc, as1, as2)
                ' Small areas are raised to fixed minimums with two equal bars: under 0.28 becomes
                ' 0.28 with diameter 6, up to 0.5 becomes 0.5 with 8, each diameter raised to
                ' datg(10) when that is larger.
                Select Case as1
                    Case Is < 0.28!
                        armat(0, 0) = 0.28!
                        If 6.0! < datg(10) Then
                            armat(0, 1) = datg(10)
                        Else
                            armat(0, 1) = 6.0!
                        End If
                        armat(0, 2) = armat(0, 1)
                    Case 0.28! To 0.5!
                        armat(0, 0) = 0.5!
                        If 8.0! < datg(10) Then
                            armat(0, 1) = datg(10)
                        Else
                            armat(0, 1) = 8.0!
                        End If
                        armat(0, 2) = armat(0, 1)
                    Case Else
                        armat(0, 0) = as1
                        Call busfi(as1, gr, fes1, fes2, fes3)

                        armat(0, 1) = fes1
                        armat(0, 2) = fes2
                        armat(0, 3) = fes3
                End Select
            Else
                armat(0, 0) = 0
                armat(0, 1) = -3
                armat(0, 2) = 0
            End If
        End If

        If numva > 1 Then
            For va = 1 To numva - 1
                mcen = vanos(va, 1)
                ' pe1 and hor are envelope moments a distance vanos(va,6)/400 from support va in
                ' the two spans it joins, read by vmom; the more negative one becomes momneg.
                ls = vanos(va, 6) / 400
                pe1 = vmom(va, 4, mcen, mcen - ls, momcal)
                ls = vanos(va, 6) / 400
                hor = vmom(CShort(va + 1), 4, mcen, ls, momcal)
                If pe1 < hor Then
                    momneg = -rc * alfadif * pe1 / 100
                    vmneg = pe1
                Else
                    momneg = -rc * alfadif * hor / 100
                    vmneg = hor
                End If
                vmpos = momcal(va, 4, 36)
                ' mcalc averages that face moment with the support moment momcal(va,4,36), scaled
                ' like momneg.
                mcalc = CSng(-rc * alfadif * 0.5 * (vmneg + vmpos) / 100.0)
                xc0 = CSng(momneg * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
                xc = CSng(mcalc * 100000.0! / (fcd * rc * ((heig - 2.0!) ^ 2)))
                ' Either reduced moment over 0.35 marks the support with −3 and no bars.
                If xc0 > 0.35 Or xc > 0.35 Then
                    armat(va, 0) = 0
                    armat(va, 1) = -3
                    armat(va, 2) = 0
                    armat(va, 3) = 0
                Else
                    ' Two designs follow: fes1 = 1 on the flanged section and fes1 = 0 on a
                    ' rectangle of width rc; the larger area is kept.
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 momneg, as1, as2)
                    armat(va, 0) = as1
                    fes1 = 0
                    Call fesdim1(fes1, rc, heig, rc, 0, fcd, fyd, ver, _
                                     mcalc, as1, as2)
                    If armat(va, 0) < as1 Then

                        armat(va, 0) = as1
                    End If
                    hor = armat(va, 0)
                    Call busfi(hor, gr, fes1, fes2, fes3)
                    armat(va, 1) = fes1
                    armat(va, 2) = fes2
                    armat(va, 3) = fes3
                End If
            Next
            ' fin del calculo del vano intermedio
            ' inicio del ultimo vano
            If vanos(numva, 0) = 0 Then
                mcalc = 0
            ElseIf vanos(numva, 0) = 1 Or vanos(numva, 0) = 2 Or vanos(numva, 0) = 3 Then
                mcalc = -rc * alfadif * momcal(numva, 4, 36) / 100
            End If
            If mcalc > 0 Then
                xc = CSng(mcalc * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
                If xc > 0.35 Then
                    armat(numva, 0) = 0
                    armat(numva, 1) = -3
                    armat(numva, 2) = 0
                    armat(numva, 3) = 0
                Else
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 mcalc, as1, as2)
                    armat(numva, 0) = as1
                    Call busfi(as1, gr, fes1, fes2, fes3)
                    armat(numva, 1) = fes1
                    armat(numva, 2) = fes2
                    armat(numva, 3) = fes3
                End If
            End If
        Else
            ' caso vano aislado + posible volado
            If vanos(1, 8) = 0 Then
                mcalc = 0
                armat(1, 0) = 0
                armat(1, 1) = 0
                armat(1, 2) = 0
                armat(1, 3) = 0
            ElseIf vanos(1, 8) = 1 Or vanos(1, 8) = 2 Or vanos(1, 8) = 3 Then
                mcalc = -rc * alfadif * momcal(1, 4, 36) / 100
            End If
            If mcalc > 0 Then
                xc = CSng(mcalc * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
                If xc > 0.35 Then
                    armat(1, 0) = 0
                    armat(1, 1) = -3
                    armat(1, 2) = 0
                    armat(1, 3) = 0
                Else
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 mcalc, as1, as2)
                    armat(1, 0) = as1
                    Call busfi(as1, gr, fes1, fes2, fes3)
                    armat(1, 1) = fes1
                    armat(1, 2) = fes2
                    armat(1, 3) = fes3
                End If
            End If

        End If
        '
    End Sub

    ''' <summary>
    ''' Sets steel area and diameters for every support row of armat from momcal column 4. Each
    ''' row's moment is −(rc/100)·M/1000, M being the envelope at that support; its reduced moment
    ''' is checked against a limit, then fesdim1 gives the area and busfi the bars. Over the limit,
    ''' the row gets −3 in column 1 and area 0.
    ''' </summary>
    Public Sub arma03(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, _
                    ByRef gr(,) As Single, ByRef armat(,) As Single)

        Dim as1, as2, mcalc As Single
        Dim fes1, fes2, fes3 As Short
        Dim mcen, hor, esw, xc As Single
        Dim va, numva As Short
        Dim fcd, fyd, anchs, heig, rc, rh, alfadif, depc As Single

        numva = CShort(datg(0))
        fcd = CSng(datg(1) / 1.5)
        fyd = CSng(datg(2) / 1.15)
        anchs = datg(5)
        heig = datg(6)
        rc = datg(7)
        rh = datg(8)
        alfadif = rc / 100
        ' depc is the depth in the reduced moments of row 0 and of interior supports; the far-end
        ' checks use heig − 2.
        depc = CSng(heig - 2.5)

        Dim ver As Single
        ver = 15.0!

        Select Case vanos(1, 0)
            Case 0
                ' sin voladizo
                mcalc = 0
                armat(0, 0) = 0
                armat(0, 1) = 0
                armat(0, 2) = 0
                armat(0, 3) = 0
            ' Row 0 takes point 0 of span 1's negative envelope; column 4 is never positive, so
            ' mcalc is 0 or positive.
            Case 1, 2, 3
                ' voladizo
                mcalc = -alfadif * momcal(1, 4, 0) / 1000
        End Select
        ' Math.Abs makes esw positive for any nonzero moment, so only a zero moment skips row 0;
        ' 0.38 or more marks it with −3.
        esw = CSng(Math.Abs(mcalc * 100000.0! / (fcd * anchs * (depc ^ 2))))
        If esw > 0 Then
            If esw < 0.38 Then
                fes1 = 1
                Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                             mcalc, as1, as2)
                ' Same minimums as in arma: under 0.28 becomes 0.28 with two 6 bars, up to 0.5
                ' becomes 0.5 with two 8 bars, each raised to datg(10) when larger.
                Select Case as1
                    Case Is < 0.28!
                        armat(0, 0) = 0.28!
                        If 6.0! < datg(10) Then
                            armat(0, 1) = datg(10)
                        Else
                            armat(0, 1) = 6.0!
                        End If
                        armat(0, 2) = armat(0, 1)
                    Case 0.28! To 0.5!
                        armat(0, 0) = 0.5!
                        If 8.0! < datg(10) Then
                            armat(0, 1) = datg(10)
                        Else
                            armat(0, 1) = 8.0!
                        End If
                        armat(0, 2) = armat(0, 1)
                    Case Else
                        armat(0, 0) = as1
                        Call busfi(as1, gr, fes1, fes2, fes3)
                        armat(0, 1) = fes1
                        armat(0, 2) = fes2
                        armat(0, 3) = fes3
                End Select
            Else
                armat(0, 0) = 0
                armat(0, 1) = -3
                armat(0, 2) = 0
            End If
        End If

        If numva > 1 Then
            For va = 1 To numva - 1
                ' Row va is the support at the right end of span va, hence point 36. Example: M =
                ' −2000 with rc = 70 gives mcalc = 1.4; with datg(1) = 250 and heig = 30, esw =
                ' 140000/(166.67·70·27.5²) ≈ 0.016, far under 0.38.
                mcalc = -alfadif * momcal(va, 4, 36) / 1000
                esw = CSng(Math.Abs(mcalc * 100000.0! / (fcd * rc * (depc ^ 2))))
                mcen = vanos(va, 1)
                ' Only esw over 0.38 marks the support; a zero moment still passes through fesdim1
                ' and busfi.
                If esw > 0.38 Then
                    armat(va, 0) = 0
                    armat(va, 1) = -3
                    armat(va, 2) = 0
                    armat(va, 3) = 0
                Else
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 mcalc, as1, as2)
                    armat(va, 0) = as1
                    hor = armat(va, 0)
                    Call busfi(hor, gr, fes1, fes2, fes3)
                    armat(va, 1) = fes1
                    armat(va, 2) = fes2
                    armat(va, 3) = fes3
                End If
            Next
            ' ultimo vano
            Select Case vanos(numva, 0)
                Case 0
                    mcalc = 0
                Case 1, 2, 3
                    mcalc = -alfadif * momcal(numva, 4, 36) / 1000
            End Select
            If mcalc > 0 Then
                xc = CSng(mcalc * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
                ' The far-end check uses heig − 2 and a limit of 0.36.
                If xc > 0.36 Then
                    armat(numva, 0) = 0
                    armat(numva, 1) = -3
                    armat(numva, 2) = 0
                    armat(numva, 3) = 0
                Else
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 mcalc, as1, as2)
                    armat(numva, 0) = as1
                    Call busfi(as1, gr, fes1, fes2, fes3)
                    armat(numva, 1) = fes1
                    armat(numva, 2) = fes2
                    armat(numva, 3) = fes3
                End If
            End If
        Else
            ' caso vano aislado + posible volado
            Select Case vanos(1, 8)
                Case 0
                    mcalc = 0
                    armat(1, 0) = 0
                    armat(1, 1) = 0
                    armat(1, 2) = 0
                    armat(1, 3) = 0
                Case 1, 2, 3
                    mcalc = CSng(-alfadif * momcal(1, 4, 36) * 0.001)
            End Select
            If mcalc > 0 Then
                xc = CSng(mcalc * 100000.0! / (fcd * anchs * ((heig - 2.0!) ^ 2)))
                If xc > 0.35 Then
                    armat(1, 0) = 0
                    armat(1, 1) = -3
                    armat(1, 2) = 0
                    armat(1, 3) = 0
                Else
                    fes1 = 1
                    Call fesdim1(fes1, anchs, heig, rc, rh, fcd, fyd, ver, _
                                 mcalc, as1, as2)
                    armat(1, 0) = as1
                    Call busfi(as1, gr, fes1, fes2, fes3)
                    armat(1, 1) = fes1
                    armat(1, 2) = fes2
                    armat(1, 3) = fes3
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets bar lengths in armat columns 4 to 9: each group runs to where the negative envelope
    ''' crosses zero, or to where it drops to the moment the longer bars carry alone. Each length
    ''' adds depc and an anchorage length lb, is raised to 15 % of the span, rounded by ajust and
    ''' capped at the span. Rows marked −3 have area 0 and are skipped.
    ''' </summary>
    Public Sub arma1(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, _
                ByRef gr(,) As Single, ByRef armat(,) As Single)

        Dim as1, as2, as3, nper As Single
        Dim fes1, fes2 As Short
        Dim mcen As Single
        Dim va, numva As Short
        Dim depc As Single
        Dim fcd, fyd, allucen, allumax As Single
        Dim alpos, alneg As Single
        Dim apos1, apos2 As Single
        Dim area As Single
        Dim anclman As Single
        Dim faci As Single
        Dim salto As Single
        Dim depot As Single
        Dim allum11, allum12, allum21, allum22 As Single
        numva = CShort(datg(0))
        fcd = datg(1)
        fyd = datg(2)
        depc = datg(6) - 2.0!
        ' anclm takes the read strengths datg(1) and datg(2), not fcd and fyd; with 250 and 5100
        ' it gives 15.
        anclman = anclm(fcd, fyd)

        For va = 1 To numva
            allucen = vanos(va, 1)
            ' Row va is the support at the right end of span va: its left lengths go into span va
            ' and its right lengths into span va + 1.
            as1 = armat(va, 1)
            as2 = armat(va, 2)
            as3 = armat(va, 3)
            nper = armat(va, 0)
            ' Total area of the row's bars, used to share the support moment between groups.
            area = areafi(as1) + areafi(as2) + areafi(as3)

            If nper > 0 Then
                ' hay armadura
                If as1 > 0 Then
                    apos1 = areafi(as1)
                End If
                If as2 > 0 Then
                    apos2 = areafi(as2)
                End If
                If as3 > 0 Then
                    apos1 = areafi(as1) + areafi(as2)
                    apos2 = areafi(as3)
                End If
                mcen = 0
                fes1 = 4
                ' With mcen = 0, dmom gives the first and last sign changes of span va's negative
                ' envelope; allum11 measures the last one back from the right support.
                Call dmom(va, fes1, allucen, mcen, momcal, alpos, alneg)
                If alneg > 0 Then
                    allum11 = allucen - alneg
                Else
                    allum11 = allucen
                End If

                ' In the next span the first sign change, alpos, is measured from its left
                ' support. The last span has no next span, so allumax = 0 and its right lengths
                ' end at 0 after the caps below.
                If va < numva Then
                    allumax = vanos(va + 1, 1)
                    fes1 = 4
                    Call dmom(CShort(va + 1), fes1, allumax, mcen, momcal, alpos, alneg)
                    If alpos > 0 Then
                        allum12 = alpos
                    Else
                        allum12 = allumax
                    End If
                Else
                    allumax = 0
                    allum12 = 0
                End If
                ' The moment the longer bars carry alone, as their area share of the support
                ' moment. Example: bars 12 and 10 give apos1 = 1.131 of 1.916, so mcen ≈ 0.59·M;
                ' the shorter bar stops where the envelope rises to that value.
                mcen = apos1 * momcal(va, 4, 36) / area
                fes1 = 4
                Call dmom(va, fes1, allucen, mcen, momcal, alpos, alneg)
                If alneg > 0 Then
                    allum21 = allucen - alneg
                Else
                    allum21 = allucen
                End If

                If va < numva Then
                    allumax = vanos(va + 1, 1)
                    fes1 = 4
                    Call dmom(CShort(va + 1), fes1, allumax, mcen, momcal, alpos, alneg)
                    If alpos > 0 Then
                        allum22 = alpos
                    Else
                        allum22 = allumax
                    End If
                Else
                    allumax = 0
                    allum22 = 0
                End If


                ' With three bars the first two run to the zero crossings (columns 4, 5, 7, 8) and
                ' the third to the share point (6, 9); with two bars the first runs to the zero
                ' crossings (4, 7) and the second to the share point (5, 8).
                If as3 > 0 Then
                    faci = depc
                    fes1 = 2
                    fes2 = 1
                    ' Example: depc = 28 and lb = 30.6 for a 12 bar give salto = 0.586; with
                    ' allum11 = 1.2, depot = 1.786, which ajust makes 1.80.
                    salto = (faci + lb(as1, anclman, fes1, fes2, fyd)) / 100
                    depot = allum11 + salto
                    ' A length under 15 % of the span is raised to it.
                    If depot < 0.15 * allucen Then depot = CSng(0.15 * allucen)
                    armat(va, 4) = ajust(depot)
                    armat(va, 5) = ajust(depot)
                    depot = allum12 + salto
                    If depot < 0.15 * allumax Then depot = CSng(0.15 * allumax)
                    armat(va, 7) = ajust(depot)
                    armat(va, 8) = ajust(depot)
                    faci = depc
                    fes1 = 2
                    fes2 = 1
                    salto = (faci + lb(as3, anclman, fes1, fes2, fyd)) / 100
                    depot = allum21 + salto
                    If depot < 0.15 * allucen Then depot = CSng(0.15 * allucen)
                    armat(va, 6) = ajust(depot)
                    depot = allum22 + salto
                    If depot < 0.15 * allumax Then depot = CSng(0.15 * allumax)
                    armat(va, 9) = ajust(depot)
                Else
                    faci = depc
                    fes1 = 2
                    fes2 = 1
                    salto = (faci + lb(as1, anclman, fes1, fes2, fyd)) / 100
                    depot = allum11 + salto
                    If depot < 0.15 * allucen Then depot = CSng(0.15 * allucen)
                    armat(va, 4) = ajust(depot)
                    depot = allum12 + salto
                    If depot < 0.15 * allumax Then depot = CSng(0.15 * allumax)
                    armat(va, 7) = ajust(depot)
                    faci = depc
                    fes1 = 2
                    fes2 = 1
                    salto = (faci + lb(as2, anclman, fes1, fes2, fyd)) / 100
                    depot = allum21 + salto
                    If depot < 0.15 * allucen Then depot = CSng(0.15 * allucen)
                    armat(va, 5) = ajust(depot)
                    depot = allum22 + salto
                    If depot < 0.15 * allumax Then depot = CSng(0.15 * allumax)
                    armat(va, 8) = ajust(depot)
                End If
                ' No bar may run past the far support of the span it enters.
                If armat(va, 4) > allucen Then
                    armat(va, 4) = allucen
                End If
                If armat(va, 5) > allucen Then
                    armat(va, 5) = allucen
                End If
                If armat(va, 6) > allucen Then
                    armat(va, 6) = allucen
                End If
                If armat(va, 7) > allumax Then
                    armat(va, 7) = allumax
                End If
                If armat(va, 8) > allumax Then
                    armat(va, 8) = allumax
                End If
                If armat(va, 9) > allumax Then
                    armat(va, 9) = allumax
                End If
            End If
        Next
        '
        ' armadura del voladizo inicial
        allucen = vanos(1, 1)
        ' Only a row 0 with area gets lengths here; codes 1 to 3 run its bars into span 1 as
        ' above, without the 15 % minimum.
        If armat(0, 0) > 0 Then
            Select Case vanos(1, 0)
                Case 0
                    ' sin voladizo
                    armat(1, 4) = ajust(allucen)
                    If armat(1, 3) > 0 Then
                        armat(1, 5) = ajust(allucen)
                    End If
                    armat(0, 1) = 0
                Case 1, 2, 3
                    ' voladizo
                    allucen = vanos(1, 1)
                    as1 = armat(0, 1)
                    as2 = armat(0, 2)
                    as3 = armat(0, 3)
                    nper = armat(0, 0)
                    area = areafi(as1) + areafi(as2) + areafi(as3)

                    If nper > 0 Then
                        ' hay armadura
                        If as1 > 0 Then
                            apos1 = areafi(as1)
                        End If
                        If as2 > 0 Then
                            apos2 = areafi(as2)
                        End If
                        If as3 > 0 Then
                            apos1 = areafi(as1) + areafi(as2)
                            apos2 = areafi(as3)
                        End If
                        mcen = 0
                        fes2 = 4
                        Call dmom(1, fes2, allucen, mcen, momcal, alpos, alneg)
                        If alpos > 0 Then
                            allum12 = alpos
                        Else
                            allum12 = allucen
                        End If
                        ' When the share comes out 0, allum22 keeps the value it last had in the
                        ' span loop.
                        mcen = apos1 * momcal(1, 4, 0) / area
                        If Not mcen = 0 Then
                            fes2 = 4
                            Call dmom(1, fes2, allucen, mcen, momcal, alpos, alneg)
                            If alpos > 0 Then
                                allum22 = alpos
                            Else
                                allum22 = allucen
                            End If
                        End If
                        If as3 > 0 Then
                            faci = depc
                            fes1 = 2
                            fes2 = 1
                            salto = (faci + lb(as1, anclman, fes1, fes2, fyd)) / 100
                            armat(0, 7) = ajust(allum12 + salto)
                            armat(0, 8) = ajust(allum12 + salto)
                            faci = depc
                            fes1 = 2
                            fes2 = 1
                            salto = (faci + lb(as3, anclman, fes1, fes2, fyd)) / 100
                            armat(0, 9) = ajust(allum22 + salto)
                        Else
                            faci = depc
                            fes1 = 2
                            fes2 = 1
                            salto = (faci + lb(as1, anclman, fes1, fes2, fyd)) / 100
                            armat(0, 7) = ajust(allum12 + salto)

                            faci = depc
                            fes1 = 2
                            fes2 = 1
                            salto = (faci + lb(as2, anclman, fes1, fes2, fyd)) / 100
                            armat(0, 8) = ajust(allum22 + salto)
                        End If
                        If armat(0, 7) > allucen Then
                            armat(0, 7) = allucen
                        End If
                        If armat(0, 8) > allucen Then
                            armat(0, 8) = allucen
                        End If
                        If armat(0, 9) > allucen Then
                            armat(0, 9) = allucen
                        End If

                    End If
            End Select
        End If

        ' A code-0 end never keeps a first diameter in its support row. A single span keeps its
        ' far-end code in vanos(1,8).
        If vanos(1, 0) = 0 Then
            armat(0, 1) = 0
        End If
        If If(numva > 1, vanos(numva, 0), vanos(1, 8)) = 0 Then
            armat(numva, 1) = 0
        End If

    End Sub
    ''' <summary>
    ''' Takes the first row of gr whose area exceeds as1. It returns that row's diameters, each
    ''' raised to datg(10) when nonzero and smaller. Rows 7 and 8 hold 0, so they never match.
    ''' Example: as1 = 1.5 gives row 4 (1.57) → 10, 10, 0. An area of 9.42 or more matches no row
    ''' and gets −3, 0, 0, the mark of a section over the limit.
    ''' </summary>
    Public Sub busfi(ByRef as1 As Single, ByRef gr(,) As Single, _
                 ByRef f1 As Short, ByRef f2 As Short, ByRef f3 As Short)
        Dim i, incre As Short

        incre = 0
        i = 0
        Do
            i = CShort(i + 1)
            ' The first row whose area exceeds as1 wins, so gr must be in rising order of area.
            If as1 < gr(i, 0) Then
                incre = 1
                f1 = CShort(gr(i, 1))
                f2 = CShort(gr(i, 2))
                f3 = CShort(gr(i, 3))
            ElseIf i = UBound(gr, 1) Then
                incre = 1
                f1 = -3
                f2 = 0
                f3 = 0
            End If
            ' Only diameters above 0 are raised to datg(10), so the −3 mark and empty slots stay
            ' as they are.
            If f1 < datg(10) And f1 > 0 Then
                f1 = CShort(datg(10))
            End If
            If f2 < datg(10) And f2 > 0 Then
                f2 = CShort(datg(10))
            End If
            If f3 < datg(10) And f3 > 0 Then
                f3 = CShort(datg(10))
            End If
        Loop While Not incre = 1
    End Sub

    ''' <summary>
    ''' Finds where momcal column ps of span va meets moment m: d1 is the first abscissa found and
    ''' d2 the last. Both are −3 when none is found, and a single crossing gives d1 = d2.
    ''' </summary>
    Public Sub dmom(ByRef va As Short, ByRef ps As Short, _
                    ByRef l As Single, ByRef m As Single, _
                    ByRef momcal(,,) As Single, ByRef d1 As Single, ByRef d2 As Single)

        Dim c0, z, d, lc As Single
        Dim i, sco0 As Short

        d1 = -3.0!
        d2 = -3.0!

        Select Case m
            Case 0
                '
                ' buscamos los puntos de cambio de signo del momento
                c0 = momcal(va, ps, 0)
                If c0 = 0 Then
                    sco0 = 0
                Else
                    sco0 = 1
                End If

                For i = 1 To 36
                    z = (i - 1) * l / 36
                    d = momcal(va, ps, i)
                    ' Math.Sign(0) is 0, so a step from a negative value to an exact 0 counts as a
                    ' change, which is how column 4's zero middle part is found. The abscissa is
                    ' the step's midpoint: L = 3.6, negative up to point 5 and 0 from point 6,
                    ' gives z = 5·0.1 + 0.05 = 0.55.
                    If Not Math.Sign(c0) = Math.Sign(d) Then
                        'cambio de signo
                        z = (i - 1) * l / 36 + l / 72
                        If d1 < 0.0! Then
                            d1 = z
                        Else
                            d2 = z
                        End If
                    End If
                    c0 = d
                Next
                If d2 < 0.0! Then d2 = d1
            Case Else
                c0 = momcal(va, ps, 0)
                For i = 1 To 36
                    d = momcal(va, ps, i)
                    ' Equal neighbours are skipped, which keeps lc from being 0 below.
                    If Not c0 = d Then
                        ' A step whose ends bracket m is interpolated linearly: lc is the moment
                        ' change per unit length, so z = start of the step + (m − c0)/lc.
                        If (c0 <= m And m < d) Or (c0 >= m And m > d) Then
                            lc = (d - c0) * 36 / l
                            z = (i - 1) * l / 36 + (m - c0) / lc
                            If d1 < 0.0! Then
                                d1 = z
                            Else
                                d2 = z
                            End If
                        End If
                    End If
                    c0 = d
                Next
                If d2 < 0.0! Then d2 = d1
        End Select
    End Sub

    ''' <summary>
    ''' Writes AveForj.rrr in the temporary folder, one value per line: for each support row 0 to
    ''' numva three groups of diameter, left length and right length (lengths times 100); then per
    ''' span the largest positive moment, the two shear extension lengths and the two end shears,
    ''' moments and shears divided by 100.
    ''' </summary>
    Public Sub escriu(ByRef datg() As Single, ByRef armat(,) As Single, ByRef momcal(,,) As Single, ByRef tallcal(,) As Single, ByRef misost() As Single)
        '
        ' este modulo crea un archivo con datos a exportar
        Dim camin, strnom, strinterm As String
        Dim maxim As Single
        Dim ii, xx, x1 As Short
        camin = My.Computer.FileSystem.SpecialDirectories.Temp
        x1 = CShort(datg(0))

        ' File number 1 is also used by llig, which closes it before this runs.
        FileOpen(1, camin & "\AveForj.rrr", OpenMode.Output)
        ' escribe cada barra
        For xx = 0 To x1
            ' Str puts a leading space before non-negative numbers, which LTrim removes; a −3 mark
            ' is written as it is.
            strinterm = LTrim(Str(armat(xx, 1)))
            PrintLine(1, strinterm)
            PrintLine(1, LTrim(Str(armat(xx, 4) * 100)))
            PrintLine(1, LTrim(Str(armat(xx, 7) * 100)))
            strinterm = LTrim(Str(armat(xx, 2)))
            PrintLine(1, strinterm)
            PrintLine(1, LTrim(Str(armat(xx, 5) * 100)))
            PrintLine(1, LTrim(Str(armat(xx, 8) * 100)))
            strinterm = LTrim(Str(armat(xx, 3)))
            PrintLine(1, strinterm)
            PrintLine(1, LTrim(Str(armat(xx, 6) * 100)))
            PrintLine(1, LTrim(Str(armat(xx, 9) * 100)))
        Next
        ' escribe los momentos
        For xx = 1 To x1
            maxim = 0
            For ii = 0 To 36
                If maxim < momcal(xx, 5, ii) Then
                    maxim = momcal(xx, 5, ii)
                End If
            Next ii
            ' A positive maximum below misost is raised to it; a span with no positive moment
            ' writes a zero.
            If maxim > 0 And maxim < misost(xx) Then
                maxim = misost(xx)
            End If
            ' The format prints values under 1 without a leading zero, as ".50".
            strnom = VB6.Format(maxim / 100, "#####.00")
            PrintLine(1, strnom)
        Next xx
        For xx = 1 To x1
            strnom = LTrim(Str(armat(xx, 10)))
            PrintLine(1, strnom)
            strnom = LTrim(Str(armat(xx, 11)))
            PrintLine(1, strnom)
        Next
        For xx = 1 To x1
            strnom = VB6.Format(tallcal(xx, 0) / 100, "######.00")
            PrintLine(1, strnom)
            strnom = VB6.Format(tallcal(xx, 36) / 100, "######.00")
            PrintLine(1, strnom)
        Next
        FileClose(1)
    End Sub
    '
    Public Sub fesdim1(ByRef s As Short, ByRef b As Single, ByRef h As Single, ByRef b0 As Single, _
                        ByRef h0 As Single, ByRef fcd As Single, ByRef fyd As Single, _
                        ByRef red As Single, ByRef md As Single, ByRef as1 As Single, ByRef as2 As Single)
        ' Converts a moment into tension and compression steel areas: it sets up the section for
        ' flexdim and divides flexdim's steel forces by fyd. With s = 1 the section has width b0
        ' plus an extra width up to b over depth h − h0; with s = 0 width b plus an extra width up
        ' to b0 over depth h0. Any other s leaves the sizes at 0.
        Dim t, bz, hz, h0z As Single
        '
        Dim us1, us2, xd, r1, r2, sigmacl As Single
        ' Both steel layers sit 2.5 from their faces.
        r1 = 2.5!
        r2 = 2.5!
        If red > 0 Then
            ' red > 0 limits the neutral-axis ratio: red = 15 gives (1 − 0.15 − 0.44)/1.25 =
            ' 0.328; red ≤ 0 allows 0.65.
            xd = CSng((1.0! - red / 100 - 0.44) / 1.25)
        Else
            xd = 0.65!
        End If
        '
        Select Case s
            Case 0
                bz = b
                hz = h
                h0z = b0
                t = h0
            Case 1
                bz = b0
                hz = h
                h0z = b
                t = h - h0
        End Select
        '
        Call flexdim(bz, hz, h0z, t, r1, r2, fcd, fyd, _
                     xd, md, sigmacl, us1, us2)
        as1 = us1 / fyd
        as2 = us2 / fyd
    End Sub
    '
    Public Sub flexdim(ByRef b As Single, ByRef h As Single, ByRef b0 As Single, _
            ByRef h0 As Single, ByRef r1 As Single, ByRef r2 As Single, _
            ByRef fcd As Single, ByRef fyd As Single, ByRef xd As Single, _
            ByRef md As Single, ByRef x As Single, ByRef us1 As Single, ByRef us2 As Single)
        '
        ' a partir del momento conocido se calcula el area de acero
        ' a traccion requerida
        '
        Dim d, mc, xlim1, nt, mt, dm1 As Single
        Dim xmin, xmax, ec, bb, dumm As Single
        ' mc scales md by 100000 to match nczc's moment units. The method first tries the deepest
        ' allowed axis, x = min(xlim1, xd·d): if the concrete there resists more than mc,
        ' bisection finds the x that just matches; if less, compression steel takes the excess.
        mc = md * 100000.0!
        d = h - r1
        ' xlim1 is where a top strain of 0.0035 and a steel strain of fyd/2100000, the constants
        ' nczc uses, occur together: x/d = 0.0035/(0.0035 + fyd/2100000) = 1/(1 + fyd/7350).
        xlim1 = d / (1.0! + fyd / 7350.0!)
        If xlim1 < xd * d Then
            x = xlim1
        Else
            x = xd * d
        End If
        nt = 0.0!
        mt = 0.0!

        Call nczc(b, h, b0, h0, fcd, fyd, 0, 0, r1, r2, x, dumm, nt, mt)

        dm1 = mc - mt
        If dm1 = 0.0! Then
            us1 = bb
            us2 = 0.0!
        ElseIf dm1 < 0.0! Then
            ' hay que buscar x con biseccion
            xmin = 0.0!
            xmax = d
            x = CSng(0.4 * d)
            Do
                Call nczc(b, h, b0, h0, fcd, fyd, 0, 0, r1, r2, x, dumm, bb, mt)

                ec = mt - mc
                If ec < 0.0! Then
                    xmin = x
                    x = (xmin + xmax) / 2.0!
                ElseIf ec > 0.0! Then
                    xmax = x
                    x = (xmin + xmax) / 2.0!
                End If
            Loop Until Math.Abs(ec) < 30.0!
            us1 = bb
            us2 = 0.0!
        ElseIf dm1 > 0.0! Then
            ' Compression steel takes the excess moment at lever d − r2, and the tension steel
            ' carries the concrete force plus that same force.
            us2 = dm1 / (d - r2)
            us1 = nt + us2
        End If
    End Sub
    '
    Public Sub grupos(ByRef gr(,) As Single)
        ' Fills rows 1 to 18 in rising order of area, column 0 being the sum of areafi over the
        ' row's diameters: row 3, bars 10 and 8, gives 0.785 + 0.503 = 1.29. Rows 7 and 8 hold 0
        ' and never match in busfi.
        gr(1, 0) = 0.57!
        gr(1, 1) = 6
        gr(1, 2) = 6
        gr(1, 3) = 0
        gr(2, 0) = 1.07!
        gr(2, 1) = 8
        gr(2, 2) = 8
        gr(2, 3) = 0
        gr(3, 0) = 1.29!
        gr(3, 1) = 10
        gr(3, 2) = 8
        gr(3, 3) = 0
        gr(4, 0) = 1.57!
        gr(4, 1) = 10
        gr(4, 2) = 10
        gr(4, 3) = 0
        gr(5, 0) = 1.92!
        gr(5, 1) = 12
        gr(5, 2) = 10
        gr(5, 3) = 0
        gr(6, 0) = 2.26!
        gr(6, 1) = 12
        gr(6, 2) = 12
        gr(6, 3) = 0
        gr(7, 0) = 0
        gr(7, 1) = 0
        gr(7, 2) = 0
        gr(7, 3) = 0
        gr(8, 0) = 0
        gr(8, 1) = 0
        gr(8, 2) = 0
        gr(8, 3) = 0
        gr(9, 0) = 3.14!
        gr(9, 1) = 16
        gr(9, 2) = 12
        gr(9, 3) = 0
        gr(10, 0) = 3.39!
        gr(10, 1) = 12
        gr(10, 2) = 12
        gr(10, 3) = 12
        gr(11, 0) = 4.02!
        gr(11, 1) = 16
        gr(11, 2) = 16
        gr(11, 3) = 0
        gr(12, 0) = 5.15!
        gr(12, 1) = 16
        gr(12, 2) = 16
        gr(12, 3) = 12
        gr(13, 0) = 6.03!
        gr(13, 1) = 16
        gr(13, 2) = 16
        gr(13, 3) = 16
        gr(14, 0) = 6.28!
        gr(14, 1) = 20
        gr(14, 2) = 20
        gr(14, 3) = 0
        gr(15, 0) = 7.16!
        gr(15, 1) = 16
        gr(15, 2) = 16
        gr(15, 3) = 20
        gr(16, 0) = 7.38!
        gr(16, 1) = 20
        gr(16, 2) = 20
        gr(16, 3) = 12
        gr(17, 0) = 8.29!
        gr(17, 1) = 20
        gr(17, 2) = 20
        gr(17, 3) = 16
        gr(18, 0) = 9.42!
        gr(18, 1) = 20
        gr(18, 2) = 20
        gr(18, 3) = 20

    End Sub

    ''' <summary>
    ''' Anchorage length of bar di with factor mm: (di/10)²·mm, times 1.4 when |posic| = 2, at least
    ''' fyk·di/2000, then times 1.3, 1.4 or 1.6 for grup 2, 3 or 4. A negative posic takes a third,
    ''' floored at 15 and at di. Example: di = 12, mm = 15, posic = 2, grup = 1, fyk = 5100:
    ''' 1.44·15·1.4 = 30.24, raised to the floor 30.6.
    ''' </summary>
    Public Function lb(ByRef di As Single, ByRef mm As Single, ByRef posic As Short, ByRef grup As Short, _
                       ByRef fyk As Single) As Single
        '
        Dim ser2 As Single
        ser2 = CSng(((di / 10) ^ 2) * mm)
        If Math.Abs(posic) = 2 Then ser2 = CSng(1.4 * ser2)
        If ser2 < fyk * di / 2000 Then
            ser2 = fyk * di / 2000
        End If
        If grup = 2 Then ser2 = CSng(ser2 * 1.3)
        If grup = 3 Then ser2 = CSng(ser2 * 1.4)
        If grup = 4 Then ser2 = CSng(ser2 * 1.6)
        If posic < 0 Then
            ser2 = ser2 / 3
            If ser2 < 15 Then
                ser2 = 15
            End If
            If ser2 < di Then
                ser2 = di
            End If
        End If
        lb = ser2
    End Function
    ''' <summary>
    ''' Reads AveForj.ddd from the temporary folder in a fixed order into datg and vanos, so the
    ''' Input calls must match the file item by item. It then turns the two end letters into support
    ''' codes and gives defaults to section values read as 0.
    ''' </summary>
    Public Sub llig(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef sim As String)
        '
        ' lee parametros y mediciones del fichero de datos de obra
        '
        Dim carp, no, des1, des2 As String
        Dim nu, nva As Short
        Dim trad As Single
        carp = My.Computer.FileSystem.SpecialDirectories.Temp

        FileOpen(1, carp & "\AveForj.ddd", OpenMode.Input)
        Input(1, no)
        '
        Input(1, nva)
        datg(0) = nva
        '
        ReDim vanos(nva, 8)
        Input(1, datg(5))
        Input(1, datg(6))
        Input(1, datg(7))
        Input(1, datg(8))
        Input(1, datg(1))
        Input(1, datg(2))
        Input(1, datg(3))
        ' sim receives the word repasext compares with "SIMETRICA".
        Input(1, sim)
        '
        For nu = 1 To nva
            Input(1, vanos(nu, 1))
        Next
        '
        Input(1, vanos(1, 7))
        For nu = 1 To nva
            Input(1, vanos(nu, 6))
        Next
        '
        For nu = 1 To nva
            Input(1, trad)
            ' Loads are stored times 100; escriu and dib_diagr divide moments and shears by 100
            ' again.
            vanos(nu, 2) = trad * 100
        Next

        For nu = 1 To nva
            Input(1, trad)
            vanos(nu, 3) = trad * 100
        Next


        For nu = 1 To nva
            Input(1, trad)
            vanos(nu, 4) = trad * 100
        Next
        For nu = 1 To nva

            Input(1, vanos(nu, 5))
        Next
        ' tipo de apoyo en los extremos
        Input(1, des1)
        Input(1, des2)
        Input(1, datg(10))

        ' tipo de forjado y modo de calculo
        If Not EOF(1) Then
            Input(1, tipfor)
            Input(1, modocalc)
        End If
        FileClose(1)

        ' Every span starts at code 2; letters V, A, E and P, in either case, give 0, 1, 2 and 3
        ' at the ends, and any other letter gives 1.
        For nu = 1 To nva
            vanos(nu, 0) = 2
        Next
        Select Case des1
            Case "V", "v"
                vanos(1, 0) = 0
            Case "A", "a"
                vanos(1, 0) = 1
            Case "E", "e"
                vanos(1, 0) = 2
            Case "P", "p"
                vanos(1, 0) = 3
            Case Else
                vanos(1, 0) = 1
        End Select
        ' With several spans the far-end code replaces the last span's column 0; one span keeps
        ' column 0 for its first end and column 8 for its far end.
        Select Case nva
            Case Is > 1
                Select Case des2
                    Case "V", "v"
                        vanos(nva, 0) = 0
                    Case "A", "a"
                        vanos(nva, 0) = 1
                    Case "E", "e"
                        vanos(nva, 0) = 2
                    Case "P", "p"
                        vanos(nva, 0) = 3
                    Case Else
                        vanos(nva, 0) = 1
                End Select
            Case Else
                Select Case des2
                    Case "V", "v"
                        vanos(1, 8) = 0
                    Case "A", "a"
                        vanos(1, 8) = 1
                    Case "E", "e"
                        vanos(1, 8) = 2
                    Case "P", "p"
                        vanos(1, 8) = 3
                    Case Else
                        vanos(1, 8) = 1
                End Select
        End Select
        '
        '
        If datg(5) = 0.0! Then
            datg(5) = 11
        End If
        '
        If datg(6) = 0 Then
            datg(6) = 30
        End If
        '
        If datg(8) = 0 Then
            datg(8) = 5
        End If
        '
        If datg(7) = 0 Then
            datg(7) = 70
        End If
    End Sub
    ''' <summary>
    ''' Fills misost with (1.35·G + 1.5·Q)·L²/16 per span, G and Q being vanos columns 2 and 3.
    ''' Example: G = 300, Q = 200, L = 5 give 705·25/16 ≈ 1101.6.
    ''' </summary>
    Public Sub momiso(ByRef misost() As Single, ByRef vanos(,) As Single, ByRef datg() As Single)
        '
        ' calculamos el momento isostatico de cada vano
        Dim li, pi As Single
        Dim i, nva As Short
        nva = CShort(datg(0))
        For i = 1 To nva
            li = vanos(i, 1)
            pi = CSng((vanos(i, 2) * gamma(1) + vanos(i, 3) * gamma(2)) * (li ^ 2) / 16.0)
            misost(i) = pi

        Next
    End Sub


    ''' <summary>
    ''' For a neutral-axis depth x, returns the concrete compression force nt and its moment mt
    ''' about the tension steel, plus the compression steel's share when as2 &gt; 0. Up to strain
    ''' 0.002, reached at ebb from the neutral axis, the stress follows a parabola; above it the
    ''' stress is 0.85·fcd. An extra width b0 − b over the top h0 adds its own share, and xlim
    ''' returns the same limit depth as flexdim.
    ''' </summary>
    Public Sub nczc(ByRef b As Single, ByRef h As Single, ByRef b0 As Single, _
                ByRef h0 As Single, ByRef fcd As Single, ByRef fyd As Single, _
                ByRef as1 As Single, ByRef as2 As Single, ByRef r1 As Single, _
                ByRef r2 As Single, ByRef x As Single, ByRef xlim As Single, _
                ByRef nt As Single, ByRef mt As Single)
        Dim a, d, eb, es2, es, gama, dife, cn, mn, num, ca, nn As Single
        Dim ebb, efin, eini, xg As Single
        nn = 0.0!
        mn = 0.0!
        ca = 0.0!
        cn = 0.0!
        d = h - r1
        xlim = d / (1.0! + fyd / 7350.0!)
        es = fyd / 2100000.0!
        ' At x/d = 0.259 both strain rules agree, 0.01·x/(d − x) = 0.0035; shallower axes take
        ' 0.01 in the steel, deeper ones 0.0035 at the top.
        If x / d <= 0.259 Then
            eb = CSng(0.01 * x / (d - x))
        Else
            eb = 0.0035!
        End If
        ' Example: d = 27.5 and x = 10 give eb = 0.0035 and ebb = 5.71, so the top 4.29 works at
        ' constant stress.
        ebb = CSng(x * 0.002 / eb)

        ' gama is the strain per unit depth, passed to parabola.
        gama = eb / x
        If as2 > 0 Then
            'armadura comprimida
            es2 = eb * (x - r2) / x
            ' The compression steel's stress is capped at fyd once its strain passes the yield
            ' strain es; below that it is strain times 2100000.
            If Math.Abs(es2) >= es Then
                nn = fyd * as2
            Else
                nn = as2 * es2 * 2100000.0!
            End If
            mn = nn * (d - r2)
        End If
        'hormigon comprimido
        efin = 0.0!
        ' When eb is at most 0.002, ebb ≥ x and the parabola covers the whole compressed depth; xg
        ' + (d − x) is its lever from the tension steel.
        If ebb >= x Then
            ' toda la seccion esta comprimida
            eini = x
            Call parabola(fcd, gama, efin, eini, num, xg)
            nt = num * b + nn
            mt = mn + num * b * (xg + (d - x))
        Else
            eini = ebb
            Call parabola(fcd, gama, efin, eini, num, xg)
            ca = CSng(0.85 * fcd * b * (x - ebb))
            ' The constant-stress block of depth x − ebb has its centroid half that depth below
            ' the top, so its lever is d − (x − ebb)/2.
            cn = CSng(ca * (d - (x - ebb) * 0.5))
            nt = num * b + nn + ca
            mt = num * b * (xg + (d - x)) + mn + cn
        End If

        If h0 > 0 Then
            a = b0 - b

            If ebb >= x Then

                'toda la seccion esta comprimida
                eini = x
                ' Only the top h0 is widened: its parabola part starts x − h0 above the neutral
                ' axis, or at 0 when the whole compressed depth lies inside it.
                If x <= h0 Then
                    efin = 0
                Else
                    efin = x - h0
                End If
                Call parabola(fcd, gama, efin, eini, num, xg)

                nt = nt + num * a
                mt = mt + num * a * (xg + (d - x))

            Else
                ' solo parte de la seccion esta comprimida
                dife = x - ebb
                ' When the constant-stress block is shallower than h0 the widened band also holds
                ' part of the parabola; otherwise the whole band is at 0.85·fcd with its centroid
                ' h0/2 below the top.
                If dife < h0 Then
                    nt = CSng(nt + 0.85 * fcd * a * dife)
                    mt = CSng(mt + 0.85 * fcd * a * dife * (d - 0.5 * dife))

                    eini = ebb
                    If x <= h0 Then
                        efin = 0
                    Else
                        efin = x - h0
                    End If
                    Call parabola(fcd, gama, efin, eini, num, xg)

                    nt = nt + num * a
                    mt = mt + num * a * (xg + (d - x))

                Else
                    nt = CSng(nt + 0.85 * fcd * a * h0)
                    mt = CSng(mt + 0.85 * fcd * a * h0 * (d - 0.5 * h0))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Integrates the stress 0.85·fcd·(1000ε − 250000ε²), with ε = gama·y, over y from aa to bb
    ''' measured from the neutral axis; this stress reaches 0.85·fcd at ε = 0.002. nn is the force
    ''' per unit width and znn its centroid from the neutral axis, set to 0 when nn is 0 so nothing
    ''' is divided by zero.
    ''' </summary>
    Public Sub parabola(ByRef fcd As Single, ByRef gama As Single, _
        ByRef aa As Single, ByRef bb As Single, _
        ByRef nn As Single, ByRef znn As Single)
        nn = CSng(85.0! * fcd * (10.0! * gama * 0.5 * ((bb ^ 2) - _
             (aa ^ 2)) - 2500.0 * (gama ^ 2) * ((bb ^ 3) - (aa ^ 3)) / 3.0))
        znn = CSng(85.0! * fcd * (10.0! * gama * ((bb ^ 3) - (aa ^ 3)) / 3.0 - _
                2500.0 * (gama ^ 2) * ((bb ^ 4) - (aa ^ 4)) / 4.0))
        If Not nn = 0.0! Then
            znn = znn / nn
        Else
            znn = 0.0!
        End If
    End Sub
    ''' <summary>
    ''' Reviews armat after repasneg: clears diameters at code-0 ends, gives the second group the
    ''' first group's length at code-1 and code-3 ends when it is under half the span, sets lengths
    ''' back into the end supports, and with sim = "SIMETRICA" gives each group one length on both
    ''' sides of every interior support.
    ''' </summary>
    Public Sub repasext(ByRef vanos(,) As Single, ByRef datg() As Single, ByRef armat(,) As Single, ByRef sim As String)
        ' repasamos la armadura calculada
        Dim mm As Single
        Dim ind, ind1 As Short
        Dim vg, vv, v2, lb1, anclman As Single
        Dim nva, nope, ldmes, sim1 As Short
        Dim va, col As Short
        Dim mm1, mm2, v3, v4, v5max As Single
        nva = CShort(datg(0))
        vg = datg(1)
        vv = datg(2)
        anclman = anclm(vg, vv)
        ' iniciando variables de adaptacion de armaduras a longitudes minimas en apoyos
        ind = 0
        ind1 = 0
        Select Case vanos(1, 0)
            Case 0
                armat(0, 1) = 0
                armat(0, 2) = 0
                armat(0, 3) = 0
            ' When the first bars reach less than half of span 1, the second group gets the same
            ' length.
            Case 1, 3
                mm = vanos(1, 1)
                If armat(0, 7) < 0.5 * mm Then
                    armat(0, 8) = armat(0, 7)
                End If
        End Select
        ' A code-3 first end anchors its bars into the support: lb in position 2, group 1, plus
        ' half the support width, divided by 100 and rounded; ind = 1 skips the fallback further
        ' down.
        If vanos(1, 0) = 3 Then
            ind = 1
            v2 = armat(0, 1)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(1, 7) * 0.5)) / 100.0)
                armat(0, 4) = ajust(lb1)
            End If
            v2 = armat(0, 2)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(1, 7) * 0.5)) / 100.0)
                armat(0, 5) = ajust(lb1)
            End If

            v2 = armat(0, 3)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(1, 7) * 0.5)) / 100.0)
                armat(0, 6) = ajust(lb1)
            End If


        End If

        If nva > 1 Then

            sim1 = CShort(vanos(nva, 0))
        Else
            sim1 = CShort(vanos(1, 8))
        End If

        ' The far end's code comes from the last span's column 0, or from column 8 for one span.
        Select Case sim1
            Case 0

                armat(nva, 1) = 0
                armat(nva, 2) = 0
                armat(nva, 3) = 0


            Case 1, 3

                mm = vanos(nva, 1)

                If armat(nva, 4) < 0.5 * mm Then
                    armat(nva, 5) = armat(nva, 4)
                End If
        End Select
        If sim1 = 3 Then
            ind1 = 1

            v2 = armat(nva, 1)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(nva, 6) * 0.5)) / 100.0)
                armat(nva, 7) = ajust(lb1)
            End If

            v2 = armat(nva, 2)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(nva, 6) * 0.5)) / 100.0)
                armat(nva, 8) = ajust(lb1)
            End If

            v2 = armat(nva, 3)
            If v2 > 0.0! Then
                ldmes = 2
                nope = 1
                lb1 = CSng((lb(v2, anclman, ldmes, nope, vv) + (vanos(nva, 6) * 0.5)) / 100.0)
                armat(nva, 9) = ajust(lb1)
            End If
        End If
        ' Otherwise bars run half the support width less 3 into the support. Example: width 30
        ' gives (15 − 3)/100 = 0.12, which ajust rounds to 0.10.
        If ind = 0 Then
            lb1 = (vanos(1, 7) / 2 - 3) / 100
            If armat(0, 1) > 0 Then
                armat(0, 4) = ajust(lb1)
            End If
            If armat(0, 2) > 0 Then
                armat(0, 5) = ajust(lb1)
            End If
            If armat(0, 3) > 0 Then
                armat(0, 6) = ajust(lb1)
            End If
        End If
        If ind1 = 0 Then
            lb1 = (vanos(nva, 6) / 2 - 3) / 100
            If armat(nva, 1) > 0 Then
                armat(nva, 7) = ajust(lb1)
            End If
            If armat(nva, 2) > 0 Then
                armat(nva, 8) = ajust(lb1)
            End If
            If armat(nva, 3) > 0 Then
                armat(nva, 9) = ajust(lb1)
            End If
        End If
        ' comparem part dreta d'un vano amb part esq del seguent
        If nva > 1 And sim = "SIMETRICA" Then
            ' Example: spans 4 and 5 with 1.2 left and 1.5 right of a support both get 1.5, as 1.5
            ' is under both spans and each side is under 0.8 of its span.
            For va = 1 To nva - 1
                mm1 = vanos(va, 1)
                mm2 = vanos(va + 1, 1)
                For col = 4 To 6

                    v3 = armat(va, col)
                    v4 = armat(va, col + 3)
                    v5max = v3
                    If v4 > v5max Then
                        v5max = v4
                    End If
                    If v5max < mm1 And v5max < mm2 Then
                        If v3 < 0.8 * mm1 And v4 < 0.8 * mm2 Then
                            armat(va, col) = v5max
                            armat(va, col + 3) = v5max
                        End If
                    End If
                Next col
            Next va
        End If
    End Sub

    ''' <summary>
    ''' Makes the first diameter equal at both supports of a span when their bars nearly meet inside
    ''' it, then sets minimum lengths for bars at code-1 and code-3 ends.
    ''' </summary>
    Public Sub repasneg(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef armat(,) As Single)
        '
        Dim cen, apoyo, lmin As Single
        Dim vence3, vence4 As Single
        Dim es, i, im, ip As Short
        es = CShort(datg(0))

        For i = 1 To es
            cen = vanos(i, 1)
            im = CShort(armat(i - 1, 1))
            ip = CShort(armat(i, 1))
            vence3 = armat(i - 1, 7)

            vence4 = armat(i, 4)
            ' In span i, vence3 is the left support's length into it and vence4 the right
            ' support's. Example: span 4 with 2.0 and 1.8 gives 3.8 > 3.6, so both supports take
            ' the larger first diameter; a −3 mark gives way to a larger diameter from the other
            ' side.
            If vence3 > 0.8 * cen Or vence4 > 0.8 * cen Or _
                vence3 + vence4 > 0.9 * cen Then

                If im > ip Then
                    armat(i - 1, 1) = im
                    armat(i, 1) = im
                Else
                    armat(i - 1, 1) = ip
                    armat(i, 1) = ip
                End If
            End If
        Next i
        ' longitud minima de la armadura en voladizos
        If vanos(1, 0) = 1 Or vanos(1, 0) = 3 Then
            apoyo = vanos(1, 7) / 200
            cen = vanos(1, 1)
            ' Minimum is half the first support's width over 100 plus 0.17 of span 1: width 30 and
            ' span 5 give 0.15 + 0.85 = 1.00, applied only to groups with a diameter.
            lmin = CSng(apoyo + 0.17 * cen)
            If armat(0, 1) > 0 Then
                If armat(0, 7) < lmin Then armat(0, 7) = ajust(lmin)
            End If
            If armat(0, 2) > 0 Then
                If armat(0, 8) < lmin Then armat(0, 8) = ajust(lmin)
            End If
            If armat(0, 3) > 0 Then
                If armat(0, 9) < lmin Then armat(0, 9) = ajust(lmin)
            End If
        End If
        ' A single span keeps its far-end code in vanos(1,8).
        Dim fin As Single = If(es > 1, vanos(es, 0), vanos(1, 8))
        If fin = 1 Or fin = 3 Then
            ' Same minimum at the far end, from the last span's right support width and its
            ' length.
            apoyo = vanos(es, 6) / 200
            cen = vanos(es, 1)
            lmin = CSng(apoyo + 0.17 * cen)
            If armat(es, 1) > 0 Then
                If armat(es, 4) < lmin Then armat(es, 4) = ajust(lmin)
            End If
            If armat(es, 2) > 0 Then
                If armat(es, 5) < lmin Then armat(es, 5) = ajust(lmin)
            End If
            If armat(es, 3) > 0 Then
                If armat(es, 6) < lmin Then armat(es, 6) = ajust(lmin)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds tallcal and the shear extensions in armat columns 10 and 11 like tallant03, but its
    ''' shear along the span grows with the uniform loads only. IniciarCalculoForjado calls
    ''' tallant03.
    ''' </summary>
    Public Sub tallant(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, _
                   ByRef armat(,) As Single, ByRef tallcal(,) As Single)
        '
        ' dimensionamos vector de cortantes
        '
        Dim nva, i1, v, ansobre As Short
        Dim fcd, aas, ac1y, de, hor, rab, vsw As Single
        Dim ac1, vcx, ol1, ol2, luz, ol3, ac2 As Single
        Dim mfvi, mfvu, asy, asx, rr1, mic, cortheo, sob, up As Single

        nva = CShort(datg(0))
        ReDim tallcal(nva, 36)
        fcd = CSng(datg(1) / 1.5)
        aas = datg(3)
        ac1y = datg(5)
        de = datg(7) / 100
        hor = CSng(datg(6) - 2.6)
        rab = vanos(1, 7) / 200
        ' cortante que el hormigon tolera
        vsw = CSng(Math.Sqrt(fcd) * ac1y * hor)
        For i1 = 1 To nva
            ac1 = vanos(i1, 2)
            vcx = vanos(i1, 3)
            ol1 = vanos(i1, 4)
            ol2 = vanos(i1, 5)
            luz = vanos(i1, 1)
            ol3 = luz - ol2
            ac2 = vanos(i1, 6) / 200

            Select Case vanos(i1, 0)
                Case 0
                    ' monolitico
                    mfvi = -momcal(i1, 4, 0)
                    mfvu = momcal(i1, 4, 36)

                    If Not mfvi = 0 Then
                        asy = (ac1 + vcx) * luz + ol1
                    Else
                        asy = 0
                    End If
                    If Not mfvu = 0 Then
                        asx = (ac1 + vcx) * luz + ol1
                    Else
                        asx = 0
                    End If
                    tallcal(i1, 0) = -Int(Math.Abs(asy) * aas)
                    tallcal(i1, 36) = Int(Math.Abs(asx) * aas)

                Case Else
                    mfvi = -momcal(i1, 4, 0)
                    mfvu = momcal(i1, 4, 36)
                    ' Left and right reactions: half the uniform load, the point load's share by
                    ' lever, and the end-moment difference over the span, added on one side and
                    ' taken off the other.
                    asy = CSng((ac1 + vcx) * luz * 0.5 + ol1 * ol3 / luz + (mfvi + mfvu) / luz)
                    asx = CSng((ac1 + vcx) * luz * 0.5 + ol1 * ol2 / luz - (mfvi + mfvu) / luz)
                    rr1 = (asy + asx) / luz
                    ansobre = 0
                    mic = rab
                    tallcal(i1, 0) = -Int(Math.Abs((asy - rr1 * mic) * aas))
                    ' Steps 0.2 in from the face until the scaled shear falls within vsw; the
                    ' distance walked is the extension.
                    Do
                        cortheo = (asy - rr1 * mic) * de * aas
                        If Math.Abs(cortheo) <= vsw Then
                            ansobre = 1
                        Else
                            mic = CSng(mic + 0.2)
                        End If
                    Loop Until ansobre = 1
                    sob = mic - rab
                    armat(i1, 10) = ajust(sob) * 100
                    If armat(i1, 10) < 0.05 Then
                        armat(i1, 10) = 0
                    End If
                    ansobre = 0
                    mic = luz - ac2
                    tallcal(i1, 36) = Int(Math.Abs((asy - rr1 * mic) * aas))
                    Do
                        cortheo = (asy - rr1 * mic) * de * aas
                        If Math.Abs(cortheo) <= vsw Then
                            ansobre = 1
                        Else
                            mic = CSng(mic - 0.2)
                        End If
                    Loop Until ansobre = 1
                    sob = luz - ac2 - mic
                    armat(i1, 11) = ajust(sob) * 100
                    If armat(i1, 11) < 0.05 Then
                        armat(i1, 11) = 0
                    End If
            End Select

            rab = ac2
            up = luz / 36
            For v = 1 To 36
                tallcal(i1, v) = tallcal(i1, v - 1) + (ac1 + vcx) * up * aas
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sets a single span's end moments for the code pairs 1–2, 2–1, 2–2 and 1–1; any other pair,
    ''' including any end coded 0 or 3, leaves them all at 0.
    ''' </summary>
    Public Sub unvano(ByRef vanos(,) As Single, ByRef momcros(,,) As Single, ByRef nva As Short)
        ' momentos de extremo para un unico vano segun el tipo de apoyo en cada extremo
        Dim tfin, tini As Short
        Dim ac As Single

        tini = CShort(vanos(1, 0))
        tfin = CShort(vanos(1, 8))
        Dim eix1, extx1, store, exty1, storp, lx As Single
        eix1 = vanos(1, 1)
        extx1 = vanos(1, 2)
        store = vanos(1, 3)

        exty1 = extx1 + store

        storp = vanos(1, 4)
        ac = vanos(1, 5)
        lx = eix1 - ac
        ' Pinned left, fixed right: the right end gets wL²/8 plus the point load's share in cases
        ' 1 and 2, and the pinned left end a small hogging moment of a quarter of the total
        ' uniform load times L²/14 in case 1.
        If tini = 1 And tfin = 2 Then
            momcros(1, 1, 2) = CSng((extx1 * eix1 ^ 2) / 8.0 + 0.5 * (storp * ac * _
             (eix1 ^ 2 - ac ^ 2)) / eix1 ^ 2)
            momcros(1, 2, 2) = CSng((store * eix1 ^ 2) / 8.0 + 0.5 * (storp * ac * _
            (eix1 ^ 2 - ac ^ 2)) / eix1 ^ 2)
            momcros(1, 3, 2) = 0.0!
            momcros(1, 1, 1) = CSng(-0.25 * (extx1 + store) * eix1 ^ 2 / 14.0)

        ElseIf tini = 2 And tfin = 1 Then
            momcros(1, 1, 1) = CSng(-(extx1 * eix1 ^ 2) / 8.0 - 0.5 * (storp * lx * _
                (eix1 ^ 2 - lx ^ 2)) / eix1 ^ 2)
            momcros(1, 2, 1) = CSng(-(store * eix1 ^ 2) / 8.0 - 0.5 * (storp * lx * _
                (eix1 ^ 2 - lx ^ 2)) / eix1 ^ 2)
            momcros(1, 3, 1) = 0.0!
            momcros(1, 1, 2) = CSng(0.25 * (extx1 + store) * eix1 ^ 2 / 14.0)

        ElseIf tini = 2 And tfin = 2 Then
            ' Both fixed: wL²/12 at each end plus P·a·b²/L² on the left and P·a²·b/L² on the
            ' right, a being ac and b being lx.
            momcros(1, 1, 1) = CSng((-extx1 * eix1 ^ 2 / 12.0) - storp * ac * _
          (lx ^ 2) / eix1 ^ 2)
            momcros(1, 1, 2) = CSng(extx1 * eix1 ^ 2 / 12.0 + storp * (ac ^ 2) * lx / eix1 ^ 2)
            momcros(1, 2, 1) = CSng(-store * eix1 ^ 2 / 12.0 - storp * ac * _
                                    (lx ^ 2) / eix1 ^ 2)
            momcros(1, 2, 2) = CSng(store * eix1 ^ 2 / 12.0 + storp * (ac ^ 2) * lx / _
                eix1 ^ 2)
            momcros(1, 3, 1) = 0
            momcros(1, 3, 2) = 0
        ElseIf tini = 1 And tfin = 1 Then
            ' Both pinned: small end moments of 0.05·wL²/8 in cases 1 and 2, and 0.25·wL²/8 of the
            ' column 2 load in case 3.
            momcros(1, 1, 1) = CSng(-0.05 * extx1 * eix1 ^ 2 / 8.0)
            momcros(1, 1, 2) = CSng(0.05 * extx1 * eix1 ^ 2 / 8.0)
            momcros(1, 2, 1) = CSng(-0.05 * store * eix1 ^ 2 / 8.0)
            momcros(1, 2, 2) = CSng(0.05 * store * eix1 ^ 2 / 8.0)
            momcros(1, 3, 1) = CSng(-0.25 * extx1 * eix1 ^ 2 / 8.0)
            momcros(1, 3, 2) = CSng(0.25 * extx1 * eix1 ^ 2 / 8.0)
        End If
    End Sub

    ''' <summary>
    ''' Interpolates momcal column ps of span va at abscissa d: pto is the point at or before d and
    ''' the slope comes from the next point. d must lie from 0 up to but not including l, since d =
    ''' l would read point 37. Example: l = 4.5, d = 2.1 gives 16.8, so pto = 16 and the result is
    ''' m16 + 0.8·(m17 − m16).
    ''' </summary>
    Public Function vmom(ByRef va As Short, ByRef ps As Short, ByRef l As Single, _
                          ByRef d As Single, ByRef momcal(,,) As Single) As Single
        '
        ' devuelve el momento para una determinada abscisa mediante el diagrama de calculo
        ' entradas: vano, num seccion, long vano, abscisa de calculo
        Dim pto As Short
        Dim dife, m1, m2 As Single
        pto = CShort(Int(d * 36 / l))
        m1 = momcal(va, ps, pto)
        m2 = momcal(va, ps, pto + 1)
        dife = (m2 - m1) * 36 / l
        Return m1 + dife * (d - pto * l / 36)
    End Function


    ''' <summary>
    ''' Shows a window with the beam's axis on encuadre's frame and a mark at each support. Under
    ''' it come the moment envelope (momcal columns 4 and 5, positive downwards) and the shear
    ''' (tallcal) at the 37 points of each span, each scaled to its largest value. Returns when the
    ''' user closes the window.
    ''' </summary>
    Public Sub dib_diagr(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, ByRef tallcal(,) As Single)
        Dim va, pt, col As Short
        Dim x0, mmax, tmax As Single
        Dim linea(36) As PointF
        Dim lamina As New Bitmap(800, 460)
        Dim g As Graphics = Graphics.FromImage(lamina)
        Dim ventana As New Form

        ' The scales start at 1, so a beam without load still draws flat lines.
        mmax = 1
        tmax = 1
        For va = 1 To CShort(datg(0))
            For pt = 0 To 36
                mmax = Math.Max(mmax, Math.Max(Math.Abs(momcal(va, 4, pt)), Math.Abs(momcal(va, 5, pt))))
                tmax = Math.Max(tmax, Math.Abs(tallcal(va, pt)))
            Next
        Next

        g.Clear(Color.White)
        ' Beam axis at y = 40 and the zero lines of the moment and shear plots at 200 and 360,
        ' each as long as the framed beam.
        g.DrawLine(Pens.Black, param(2), 40, param(2) + param(0) * param(1), 40)
        g.DrawLine(Pens.Gray, param(2), 200, param(2) + param(0) * param(1), 200)
        g.DrawLine(Pens.Gray, param(2), 360, param(2) + param(0) * param(1), 360)
        ' Labels divide by 100, undoing the factor llig applied to the loads.
        g.DrawString("Momentos (máx. " & (mmax / 100).ToString("0.00") & ")", SystemFonts.DefaultFont, Brushes.Blue, 5, 90)
        g.DrawString("Cortantes (máx. " & (tmax / 100).ToString("0.00") & ")", SystemFonts.DefaultFont, Brushes.Red, 5, 270)
        x0 = param(2)
        ' A triangle under the axis marks each support: this one at the origin, then one at the
        ' end of every span in the loop.
        g.DrawPolygon(Pens.Black, {New PointF(x0, 40), New PointF(x0 - 6, 52), New PointF(x0 + 6, 52)})
        For va = 1 To CShort(datg(0))
            For col = 4 To 5
                For pt = 0 To 36
                    ' Each value is drawn 80 pixels times its ratio to the maximum, so the largest
                    ' one sits 80 pixels from its zero line.
                    linea(pt) = New PointF(x0 + pt * vanos(va, 1) * param(1) / 36, 200 + 80 * momcal(va, col, pt) / mmax)
                Next
                g.DrawLines(Pens.Blue, linea)
            Next
            For pt = 0 To 36
                linea(pt) = New PointF(x0 + pt * vanos(va, 1) * param(1) / 36, 360 - 80 * tallcal(va, pt) / tmax)
            Next
            g.DrawLines(Pens.Red, linea)
            ' x0 moves on to the next support, so each span's curves start where the last ones
            ' ended.
            x0 = x0 + vanos(va, 1) * param(1)
            g.DrawPolygon(Pens.Black, {New PointF(x0, 40), New PointF(x0 - 6, 52), New PointF(x0 + 6, 52)})
        Next
        ' g is released before the window shows the bitmap; lamina lives until the window closes.
        g.Dispose()

        ventana.Text = "Diagramas de momentos y cortantes"
        ventana.ClientSize = lamina.Size
        ventana.BackgroundImage = lamina
        ventana.ShowDialog()
        ventana.Dispose()
        lamina.Dispose()
    End Sub

    ''' <summary>
    ''' Builds each span's shear diagram in tallcal and the lengths past each support face over
    ''' which the shear exceeds the concrete limit, stored times 100 in armat columns 10 (left) and
    ''' 11 (right). The shear starts at minus the left reaction times datg(3) and rises with the
    ''' uniform loads and, once, the point load.
    ''' </summary>
    Public Sub tallant03(ByRef datg() As Single, ByRef vanos(,) As Single, ByRef momcal(,,) As Single, _
                   ByRef armat(,) As Single, ByRef tallcal(,) As Single)
        '
        ' dimensionamos vector de cortantes
        '
        Dim nva, v, xen, ansobre As Short
        Dim i1 As Integer
        Dim fcd, aas, ac1y, de, hor, rab, vsw As Single
        Dim ac1, vcx, ol1, ol2, luz, ol3, ac2 As Single
        Dim mfvi, mfvu, asw, asx, delta, mic, pos, cortheo, sob, up As Single

        nva = CShort(datg(0))
        ReDim tallcal(nva, 36)
        fcd = CSng(datg(1) / 1.5)
        aas = datg(3)
        ac1y = datg(5)
        de = datg(7) / 100
        hor = CSng(datg(6) - 2.6)
        ' Half the first support's width over 100: the distance from the first support to span 1's
        ' left face.
        rab = vanos(1, 7) / 200

        ' cortante que el hormigon tolera
        vsw = CSng(Math.Sqrt(fcd) * ac1y * hor)
        For i1 = 1 To nva
            ac1 = vanos(i1, 2)
            vcx = vanos(i1, 3)
            ol1 = vanos(i1, 4)
            ol2 = vanos(i1, 5)
            luz = vanos(i1, 1)
            ol3 = luz - ol2
            ac2 = vanos(i1, 6) / 200
            Select Case vanos(i1, 0)
                ' Code 0 only reaches the first or last span, whose column 0 llig sets from an end
                ' letter.
                Case 0
                    ' monolitico
                    mfvi = -momcal(i1, 4, 0)
                    mfvu = momcal(i1, 4, 36)

                    If Not mfvi = 0 Then
                        asw = (ac1 + vcx) * luz + ol1
                    Else
                        asw = 0
                    End If
                    If Not mfvu = 0 Then
                        asx = (ac1 + vcx) * luz + ol1
                    Else
                        asx = 0
                    End If

                    ' For a code-0 span, the left shear is the whole load of the span, including
                    ' the point load, when its left end carries a moment, and 0 at a free left end.
                    tallcal(i1, 0) = -Int(Math.Abs(asw) * aas)
                Case Else
                    mfvi = -momcal(i1, 4, 0)
                    mfvu = momcal(i1, 4, 36)
                    ' Left reaction from statics: half the uniform load, the point load times its
                    ' distance to the right end over the span, and the end-moment difference, mfvi
                    ' being minus the left envelope moment and mfvu the right one.
                    asw = CSng((ac1 + vcx) * luz * 0.5 + ol1 * ol3 / luz + (mfvi + mfvu) / luz)
                    delta = (asw + asx) / luz
                    ansobre = 0
                    mic = rab
                    tallcal(i1, 0) = -Int(asw * aas)
            End Select
            ' cortantes a lo largo del vano, con la carga puntual
            up = luz / 36
            ' Example: a span of 3.6 has steps of 0.1, and a point load at 1.25 is added once, at
            ' point 13, the first whose abscissa passes it; xen stops it being added twice.
            xen = 0
            pos = up
            For v = 1 To 36
                tallcal(i1, v) = tallcal(i1, v - 1) + (ac1 + vcx) * up * aas
                If pos > ol2 And xen = 0 Then
                    tallcal(i1, v) = tallcal(i1, v) + ol1 * aas
                    xen = 1
                End If
                pos += up
            Next
            ' delta is the average slope of the shear over the span, point load included; each
            ' search follows the straight line from the left shear with this slope.
            delta = (tallcal(i1, 36) - tallcal(i1, 0)) / luz
            Select Case vanos(i1, 0)
                Case 0
                    ' A code-0 first span is searched from its right face only, any other code-0
                    ' span from its left face only; each steps 0.2 until |shear·datg(7)/100| ≤
                    ' vsw.
                    If i1 = 1 Then
                        ansobre = 0
                        mic = luz - ac2
                        asw = -tallcal(i1, 0)
                        Do
                            cortheo = (asw - delta * mic) * de
                            If Math.Abs(cortheo) <= vsw Then
                                ansobre = 1
                            Else
                                mic = CSng(mic - 0.2)
                            End If
                        Loop Until ansobre = 1
                        ' Example: right face at 3.45 and the search stopping at 2.85 give sob =
                        ' 0.60, stored as 60; a result under 0.05 is stored as 0.
                        sob = luz - ac2 - mic
                        armat(i1, 11) = ajust(sob) * 100
                        If armat(i1, 11) < 0.05 Then
                            armat(i1, 11) = 0
                        End If
                    Else
                        ansobre = 0
                        mic = rab
                        asw = -tallcal(i1, 0)
                        Do
                            cortheo = (asw - delta * mic) * de
                            If Math.Abs(cortheo) <= vsw Then
                                ansobre = 1
                            Else
                                mic = CSng(mic + 0.2)
                            End If
                        Loop Until ansobre = 1
                        sob = mic - rab
                        armat(i1, 10) = ajust(sob) * 100
                        If armat(i1, 10) < 0.05 Then
                            armat(i1, 10) = 0
                        End If
                    End If
                Case Else
                    ' Each search stops at the far face when the shear stays over vsw along the
                    ' whole span.
                    ansobre = 0
                    mic = rab
                    asw = -tallcal(i1, 0)
                    Do
                        cortheo = (asw - delta * mic) * de
                        If Math.Abs(cortheo) <= vsw Then
                            ansobre = 1
                        Else
                            mic = CSng(mic + 0.2)
                        End If
                    Loop Until ansobre = 1 Or mic > luz - ac2
                    sob = mic - rab
                    armat(i1, 10) = ajust(sob) * 100
                    If armat(i1, 10) < 0.05 Then
                        armat(i1, 10) = 0
                    End If
                    ansobre = 0
                    mic = luz - ac2
                    asw = -tallcal(i1, 0)
                    Do
                        cortheo = (asw - delta * mic) * de
                        If Math.Abs(cortheo) <= vsw Then
                            ansobre = 1
                        Else
                            mic = CSng(mic - 0.2)
                        End If
                    Loop Until ansobre = 1 Or mic < rab
                    sob = luz - ac2 - mic
                    armat(i1, 11) = ajust(sob) * 100
                    If armat(i1, 11) < 0.05 Then
                        armat(i1, 11) = 0
                    End If
            End Select
            ' The right support's half width becomes the next span's left face.
            rab = ac2
        Next
        '
    End Sub


    ''' <summary>
    ''' Moment distribution over nva spans for three load cases: case 1 is the column 2 load plus
    ''' the point load on every span, cases 2 and 3 the column 3 load on odd and even spans in turn.
    ''' It sets end conditions, fixed-end moments, stiffnesses and carry-over factors per span, then
    ''' balances each interior support 16 times. Left-end moments are stored negative and right-end
    ''' moments positive in momcros(span, case, end).
    ''' </summary>
    Public Sub cross03(ByRef vanos(,) As Single, ByRef momcros(,,) As Single, ByRef nva As Short)
        Dim c01, d01, gir As Single
        Dim lx As Single
        Dim mizq1, mder1, mizq2, mder2 As Single
        Dim contm01(nva, 2) As Short
        Dim k01, j01, vano01 As Short
        Dim i As Short
        Dim ei1, cx1, pi1, spa1 As Single
        Dim ln As Single
        Dim cc01(nva, 2), cd01(nva, 2), co01(nva) As Single
        'metodo de cross
        For i = 1 To nva
            ' leemos el tipo de vano
            If i = 1 Then
                ' Code 0 frees the left end of span 1, codes 1 and 3 pin it and code 2 fixes it;
                ' ends of interior spans are fixed.
                Select Case vanos(1, 0)
                    Case 0
                        contm01(1, 1) = 0
                        contm01(1, 2) = 2
                    Case 1
                        contm01(1, 1) = 1
                        contm01(1, 2) = 2
                    Case 2
                        contm01(1, 1) = 2
                        contm01(1, 2) = 2
                    Case 3
                        contm01(1, 1) = 1
                        contm01(1, 2) = 2
                End Select


            ElseIf i = nva Then
                '
                ' tipo de ult vano
                Select Case vanos(nva, 0)
                    Case 0
                        contm01(nva, 2) = 0
                        contm01(nva, 1) = 2
                    Case 1
                        contm01(nva, 2) = 1
                        contm01(nva, 1) = 2
                    Case 2
                        contm01(nva, 2) = 2
                        contm01(nva, 1) = 2
                    Case 3
                        contm01(nva, 2) = 1
                        contm01(nva, 1) = 2
                End Select
            Else
                '
                ' tipo de cada vano intermedio
                contm01(i, 1) = 2
                contm01(i, 2) = 2

            End If

        Next


        '
        ' momentos de empotramiento perfecto; la sobrecarga se alterna entre vanos
        Dim sig01, iii01 As Short
        sig01 = -1
        For iii01 = 1 To nva
            ' sig01 runs +1, −1, … from span 1, so odd spans put their column 3 load in case 2 and
            ' even spans in case 3.
            sig01 = -sig01
            lx = vanos(iii01, 1)
            ei1 = vanos(iii01, 2)
            cx1 = vanos(iii01, 3)
            spa1 = vanos(iii01, 4)
            pi1 = vanos(iii01, 5)
            ln = lx - pi1
            ' A free end makes the span a cantilever: wL²/2 plus the point load times its lever at
            ' the fixed end, with no stiffness and no carry-over, so balancing never gives it
            ' moment.
            If contm01(iii01, 1) = 0 Then
                mizq1 = 0
                mizq2 = 0
                mder1 = CSng(ei1 * (lx ^ 2) / 2.0 + spa1 * (lx - pi1))
                mder2 = CSng(cx1 * (lx ^ 2) / 2.0)
                cd01(iii01, 1) = 0
                cd01(iii01, 2) = 0
                co01(iii01) = 0

            End If
            If contm01(iii01, 2) = 0 Then
                mder1 = 0
                mder2 = 0
                mizq1 = CSng(ei1 * (lx ^ 2) / 2.0 + spa1 * pi1)
                mizq2 = CSng(cx1 * (lx ^ 2) / 2.0)
                cd01(iii01, 1) = 0
                cd01(iii01, 2) = 0
                co01(iii01) = 0

            End If
            ' cd01(i,1) carries from the left end to the right end and cd01(i,2) the other way;
            ' the pinned end gets 0. The fixed-end moment is wL²/8 plus P·a·(L² − a²)/(2L²), a
            ' measured from the pinned end.
            If contm01(iii01, 1) = 1 And contm01(iii01, 2) = 2 Then
                ' apoyado-empotrado
                mizq1 = 0
                mizq2 = 0
                mder1 = CSng(ei1 * (lx ^ 2) / 8.0 + spa1 * pi1 * (lx ^ 2 - pi1 ^ 2) / (2.0 * lx ^ 2))
                mder2 = CSng(cx1 * (lx ^ 2) / 8.0)
                cd01(iii01, 1) = 0.5!
                cd01(iii01, 2) = 0
                ' co01 is the relative stiffness: 3/(4L) with one pinned end, 1/L with both fixed,
                ' 0 for a cantilever.
                co01(iii01) = 3 / (4 * lx)
            End If
            If contm01(iii01, 1) = 2 And contm01(iii01, 2) = 1 Then
                ' empotrado-apoyado
                mder1 = 0
                mder2 = 0
                mizq1 = CSng(ei1 * (lx ^ 2) / 8.0 + spa1 * ln * (lx ^ 2 - ln ^ 2) / _
                               (2.0 * lx ^ 2))
                mizq2 = CSng(cx1 * (lx ^ 2) / 8.0)
                cd01(iii01, 2) = 0.5!
                cd01(iii01, 1) = 0
                co01(iii01) = 3 / (4 * lx)
            End If
            ' empotrado-empotrado
            If contm01(iii01, 1) = 2 And contm01(iii01, 2) = 2 Then
                mizq1 = CSng(ei1 * (lx ^ 2) / 12.0 + spa1 * pi1 * ln ^ 2 / lx ^ 2)
                mder1 = CSng(ei1 * (lx ^ 2) / 12.0 + spa1 * (pi1 ^ 2) * ln / lx ^ 2)
                mizq2 = CSng(cx1 * (lx ^ 2) / 12.0)
                mder2 = mizq2
                cd01(iii01, 1) = 0.5!
                cd01(iii01, 2) = 0.5!
                co01(iii01) = 1 / (lx)
            End If
            momcros(iii01, 1, 1) = -mizq1
            momcros(iii01, 1, 2) = mder1
            If sig01 > 0 Then
                momcros(iii01, 2, 1) = -mizq2
                momcros(iii01, 2, 2) = mder2
            Else
                momcros(iii01, 3, 1) = -mizq2
                momcros(iii01, 3, 2) = mder2
            End If
        Next

        ' coeficientes de reparto
        For i = 1 To nva - 1
            ' Each side's share at support i is its stiffness over their sum. Example: span 1 of 4
            ' pinned–fixed (0.1875) and span 2 of 6 fixed–pinned (0.125) give 0.6 and 0.4; a
            ' cantilever side gets 0 and the other side 1.
            cc01(i, 2) = co01(i) / (co01(i) + co01(i + 1))
            cc01(i + 1, 1) = co01(i + 1) / (co01(i) + co01(i + 1))
        Next

        ' 16 iteraciones de cross
        For k01 = 1 To 16
            For vano01 = 1 To nva - 1
                For j01 = 1 To 3
                    ' c01 is the unbalanced moment at the support between vano01 and vano01 + 1;
                    ' its negative is shared by the factors, and each share carries to the far end
                    ' of its span through cd01.
                    c01 = momcros(vano01, j01, 2) + momcros(vano01 + 1, j01, 1)
                    d01 = -c01
                    gir = d01 * cc01(vano01, 2)
                    momcros(vano01, j01, 2) = momcros(vano01, j01, 2) + gir
                    momcros(vano01, j01, 1) = momcros(vano01, j01, 1) + _
                        gir * cd01(vano01, 2)
                    gir = d01 * cc01(vano01 + 1, 1)
                    momcros(vano01 + 1, j01, 1) = momcros(vano01 + 1, j01, 1) + gir
                    momcros(vano01 + 1, j01, 2) = momcros(vano01 + 1, j01, 2) + _
                        gir * cd01(vano01 + 1, 1)
                Next
            Next
        Next
        ' fin
        Array.Clear(contm01, 0, contm01.Length)
        Array.Clear(cc01, 0, cc01.Length)
        Array.Clear(cd01, 0, cd01.Length)
        Array.Clear(co01, 0, co01.Length)
    End Sub

    ''' <summary>
    ''' Builds momcal from the end moments: for each span and case, M(x) = M_left + V·x − w·x²/2 −
    ''' P·(x − a) at 37 points, then a linear cut of the end moments, then three factored
    ''' combinations kept as envelopes in columns 4 and 5, and last, extra hogging curves at code-1
    ''' ends.
    ''' </summary>
    Public Sub diagmom03(ByRef nva As Short, ByRef vanos(,) As Single, ByRef momcros(,,) As Single, _
                         ByRef momcal(,,) As Single)
        Dim mcalc, lx, x, m10, m12, pos_puntual As Single
        Dim m13, m11, t1, t2 As Single
        Dim i1, i2, pt As Short
        Dim puntual, tf1, tf2 As Single
        ReDim momcal(nva, 5, 36)
        Dim tini As Short
        tini = -1
        For i1 = 1 To nva
            tini = -tini
            lx = vanos(i1, 1)
            m10 = vanos(i1, 2)
            t1 = vanos(i1, 3)
            puntual = vanos(i1, 4)
            pos_puntual = vanos(i1, 5)
            '
            For i2 = 1 To 3
                m12 = momcros(i1, i2, 1)
                m13 = momcros(i1, i2, 2)
                ' cargas de cada hipotesis
                Select Case i2 - 1
                    Case 0
                        tf1 = m10
                        tf2 = puntual
                    Case 1
                        ' The live load alternates by span as in cross03: odd spans in case 2,
                        ' even spans in case 3.
                        If tini > 0 Then
                            tf1 = t1
                        Else
                            tf1 = 0
                        End If
                        tf2 = 0
                    Case 2
                        tf2 = 0
                        If tini < 0 Then
                            tf1 = t1
                        Else
                            tf1 = 0
                        End If

                End Select
                ' t2 is the left shear, chosen so that M(L) equals minus the right-end moment,
                ' which momcros stores positive. Example: w = 10, L = 4 with no end moments or
                ' point load gives t2 = 20 and M(2) = 40 − 20 = 20 = wL²/8.
                t2 = tf1 * lx / 2.0! - (m12 + m13) / lx + tf2 * (lx - pos_puntual) / lx
                momcal(i1, i2, 0) = m12
                For pt = 0 To 36
                    x = pt * lx / 36
                    mcalc = CSng(m12 + t2 * x - tf1 * (x ^ 2) / 2.0)
                    If x > pos_puntual Then
                        mcalc = mcalc - tf2 * (x - pos_puntual)
                    End If
                    momcal(i1, i2, pt) = mcalc
                Next
            Next
        Next

        ' tf toma el valor del coeficiente de empotramiento en cada apoyo
        Dim ppos As Short
        Dim tf(nva) As Single
        Dim pma(3), pmi(3) As Single
        Dim mpn, mpx, ma, mp As Single
        ' End moments are cut by 15 % times each support's factor tf: 1 at interior supports, 0.95
        ' at a code-2 end with several spans, 0.7 at a code-2 end of one span, 0 at code 1. Code 0
        ' zeroes both supports of its end span, and code 3 keeps 1 when there are several spans.
        mpn = 0.15!
        mpx = 0.15!
        If nva > 1 Then
            For ppos = 0 To nva
                tf(ppos) = 1
            Next
            Select Case vanos(1, 0)
                Case 0
                    tf(0) = 0
                    tf(1) = 0
                Case 1
                    tf(0) = 0
                Case 2
                    tf(0) = 0.95!
            End Select
            Select Case vanos(nva, 0)
                Case 0
                    tf(nva) = 0
                    tf(nva - 1) = 0
                Case 1
                    tf(nva) = 0
                Case 2
                    tf(nva) = 0.95!
            End Select
        Else
            '
            ' vano unico
            '
            Select Case vanos(1, 0)
                Case 1, 3
                    tf(0) = 0
                Case 2
                    tf(0) = 0.7!
            End Select
            Select Case vanos(1, 8)
                Case 1, 3
                    tf(1) = 0
                Case 2
                    tf(1) = 0.7!
            End Select
        End If
        '
        For i1 = 1 To nva
            lx = vanos(i1, 1)
            '
            ma = mpn * tf(i1 - 1)

            mp = mpx * tf(i1)

            For i2 = 1 To 3
                ' pma and pmi are the cuts at the left and right ends, joined by a straight line
                ' along the span. Example: M(0) = −100 with tf = 1 gives pma = 15, so the left end
                ' becomes −85.
                pma(i2) = -ma * momcal(i1, i2, 0)
                pmi(i2) = -mp * momcal(i1, i2, 36)
            Next

            ' para cada punto
            For pt = 0 To 36
                x = pt * lx / 36
                m10 = momcal(i1, 1, pt) + pma(1) + (pmi(1) - pma(1)) * x / lx
                m11 = momcal(i1, 2, pt) + pma(2) + (pmi(2) - pma(2)) * x / lx
                m12 = momcal(i1, 3, pt) + pma(3) + (pmi(3) - pma(3)) * x / lx
                ' m13 takes both live cases, m23 case 2 only and m13u case 3 only; column 4 keeps
                ' the most negative and column 5 the most positive.
                m13 = gamma(1) * m10 + gamma(2) * (m11 + m12)
                Dim m23 As Single
                Dim m13u As Single
                ' tres combinaciones posibles
                m23 = gamma(1) * m10 + gamma(2) * m11
                m13u = gamma(1) * m10 + gamma(2) * m12
                If m13 < 0.0! Then
                    momcal(i1, 4, pt) = m13
                Else
                    momcal(i1, 5, pt) = m13
                End If
                If m23 < 0.0! Then
                    If Math.Abs(m23) > Math.Abs(momcal(i1, 4, pt)) Then
                        momcal(i1, 4, pt) = m23
                    End If
                Else
                    If m23 > momcal(i1, 5, pt) Then
                        momcal(i1, 5, pt) = m23
                    End If
                End If
                If m13u < 0.0! Then
                    If Math.Abs(m13u) > Math.Abs(momcal(i1, 4, pt)) Then
                        momcal(i1, 4, pt) = m13u
                    End If
                Else
                    If m13u > momcal(i1, 5, pt) Then
                        momcal(i1, 5, pt) = m13u
                    End If
                End If
            Next
        Next
        '
        '   ajuste de momentos negativos en los extremos
        Dim mpil, mphi As Single
        Dim t0 As Single
        Dim pi As Single
        ' At a code-1 first end, a curve from −0.26 times span 1's largest positive moment to the
        ' envelope at its right end is drawn under the factored uniform load only, and replaces
        ' column 4 where it is more negative. Example: a maximum of 50 starts it at −13.
        If vanos(1, 0) = 1 Then
            mpil = -10000.0!
            For pt = 0 To 36
                If mpil < momcal(1, 5, pt) Then
                    mpil = momcal(1, 5, pt)

                End If
            Next
            lx = vanos(1, 1)
            mphi = CSng(-mpil * 0.26)
            mpil = mphi
            pi = momcal(1, 4, 36)
            t0 = gamma(1) * vanos(1, 2) + gamma(2) * vanos(1, 3)
            tf1 = t0 * lx / 2.0! - (mpil - pi) / lx
            For pt = 0 To 36
                x = pt * lx / 36
                mcalc = CSng(mphi + tf1 * x - 0.5 * t0 * (x ^ 2))
                If mcalc < 0.0! Then
                    If Math.Abs(mcalc) > Math.Abs(momcal(1, 4, pt)) Then
                        momcal(1, 4, pt) = mcalc
                    End If
                End If
            Next
        End If

        ' extremo final (a single span keeps its far-end code in vanos(1,8))
        If If(nva > 1, vanos(nva, 0), vanos(1, 8)) = 1 Then
            mpil = -10000.0!
            For pt = 0 To 36
                If mpil < momcal(nva, 5, pt) Then
                    mpil = momcal(nva, 5, pt)
                End If
            Next
            lx = vanos(nva, 1)
            ' Mirror of the first end: the curve runs from the envelope at the last span's left
            ' end to −0.26 times its largest positive moment at the far end.
            mphi = CSng(-mpil * 0.26)
            pi = mphi
            mpil = momcal(nva, 4, 0)
            t0 = gamma(1) * vanos(nva, 2) + gamma(2) * vanos(nva, 3)
            tf1 = t0 * lx / 2.0! - (mpil - pi) / lx
            For pt = 0 To 36
                x = pt * lx / 36
                mcalc = CSng(mpil + tf1 * x - 0.5 * t0 * (x ^ 2))
                If mcalc < 0.0! Then
                    If Math.Abs(mcalc) > Math.Abs(momcal(nva, 4, pt)) Then
                        momcal(nva, 4, pt) = mcalc
                    End If
                End If
            Next
        End If
        Array.Clear(tf, 0, tf.Length)
        Array.Clear(pma, 0, pma.Length)
        Array.Clear(pmi, 0, pmi.Length)
    End Sub


End Module
