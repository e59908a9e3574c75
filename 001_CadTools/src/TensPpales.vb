Option Strict Off
Option Explicit On
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' Arrays here are indexed from 1; slot 0 of s, Inv, U1, U2, U3 and of the matrices is left unused.
''' </summary>
Module TensPpales
	
	'====================================
	' Este módulo obtiene los valores
	' principales y las direcciones
	' principales a partir del tensor
	' de tensiones o de datos en función
	' de ficheros creados previamente.
	' Escribe resultados a ficheros.
	'====================================
    Private Snx As Double
    Private Sny As Double
    Private Snz As Double
    Private txy As Double
    Private txz As Double
    Private tyz As Double
    Private valoresPropios() As Double
    Private vectoresPropios(,) As Double
    Private s(3) As Double
    Private Inv(3) As Double
    Private U1(3) As Double
    Private U2(3) As Double
    Private U3(3) As Double
    Private lecturaOK As Boolean = False
    Private tempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp

    ''' <summary>
    ''' Reads tensor.ddd from the temp folder and, when its header matches, overwrites tensor.rrr
    ''' there with twelve lines. First come the three principal stresses in descending order, then
    ''' the three components each of U1, U2 and U3. Another header leaves tensor.rrr as it was.
    ''' </summary>
    Public Sub CalculaValoresPrincipales()
        Dim i As Integer
        Dim fichero_datos As String
        Dim matriz_tensor(,) As Double
        Dim fichero_resultados As String
        fichero_datos = "\tensor.ddd"
        fichero_resultados = "\tensor.rrr"

        leer_datos(tempDir, fichero_datos)
        If lecturaOK = False Then Return

        ' Definimos el tensor de tensiones como una matriz de 3x3
        ReDim matriz_tensor(3, 3)
        ' The tensor is symmetric, so each shear term fills two mirrored cells.
        matriz_tensor(1, 1) = Snx
        matriz_tensor(1, 2) = txy
        matriz_tensor(1, 3) = txz
        matriz_tensor(2, 1) = txy
        matriz_tensor(2, 2) = Sny
        matriz_tensor(2, 3) = tyz
        matriz_tensor(3, 1) = txz
        matriz_tensor(3, 2) = tyz
        matriz_tensor(3, 3) = Snz

        ' Obtenemos los valores y vectores propios
        vectoresPropios = MatEigenvector_Jacobi(matriz_tensor, valoresPropios, 100)

        ' y los ordenamos en orden descendente
        OrdenarTensionesPrincipales(valoresPropios, vectoresPropios)

        ' Obtenemos las 3 tensiones principales
        s(1) = Math.Round(valoresPropios(1), 12)
        s(2) = Math.Round(valoresPropios(2), 12)
        s(3) = Math.Round(valoresPropios(3), 12)

        ' ... y los vectores propios o directores principales
        For i = 1 To 3
            U1(i) = Math.Round(vectoresPropios(i, 1), 12)
            U2(i) = Math.Round(vectoresPropios(i, 2), 12)
            U3(i) = Math.Round(vectoresPropios(i, 3), 12)
        Next i

        ' Los sentidos de los ejes se pueden invertir
        ' sin alterar los esfuerzos principales.
        ' Elegimos como positivos los semiejes en los
        ' que están el 3er componente, o en el caso
        ' de que esté en el origen, en el semieje con
        ' primera componente positiva.
        For i = 3 To 1 Step -1
            ' Flipping a whole vector keeps it a unit eigenvector of the same stress. A nonzero
            ' third component decides the sign; only when it is 0 do the passes for i = 2 and 1
            ' act, so the first component is then never negative.
            If U1(i) < 0 And (i = 3 Or U1(3) = 0) Then
                U1(3) = -(U1(3))
                U1(2) = -(U1(2))
                U1(1) = -(U1(1))
            End If
            If U2(i) < 0 And (i = 3 Or U2(3) = 0) Then
                U2(3) = -(U2(3))
                U2(2) = -(U2(2))
                U2(1) = -(U2(1))
            End If
            If U3(i) < 0 And (i = 3 Or U3(3) = 0) Then
                U3(3) = -(U3(3))
                U3(2) = -(U3(2))
                U3(1) = -(U3(1))
            End If
        Next i

        ' Los valores principales tienen un ángulo
        ' de Lode que es notable y del que se pueden
        ' obtener valiosas informaciones si lo fuéramos
        ' modelizando, pero en nuestro caso, tan
        ' sólo calculamos los invariantes:
        Inv(1) = s(1) + s(2) + s(3)
        ' Example: s = 3, 2, 1 gives I1 = 6, I2 = 11, I3 = 6.
        Inv(2) = s(1) * s(2) + s(1) * s(3) + s(2) * s(3)
        Inv(3) = s(1) * s(2) * s(3)

        ' guardamos los resultados finales en disco.
        escribir_resultados(tempDir, fichero_resultados)
    End Sub

    Private Sub leer_datos(ByVal camino As String, ByVal fichero As String)
        Dim numfichero As Integer
        Dim dato As String
        lecturaOK = False
        numfichero = FreeFile()
        ' camino has no trailing separator; fichero supplies the leading backslash. A missing file
        ' makes FileOpen throw.
        FileOpen(numfichero, camino & fichero, OpenMode.Input)
        Input(numfichero, dato)
        If dato = "FICHERO DE DATOS MATRIZ TENSIONES" Then
            ' Expected order after the header is Snx, Sny, Snz, txy, txz, tyz. Val reads a leading
            ' number with a dot as decimal separator and returns 0 for empty text.
            Input(numfichero, dato) : Snx = Val(dato)
            Input(numfichero, dato) : Sny = Val(dato)
            Input(numfichero, dato) : Snz = Val(dato)
            Input(numfichero, dato) : txy = Val(dato)
            Input(numfichero, dato) : txz = Val(dato)
            Input(numfichero, dato) : tyz = Val(dato)
            lecturaOK = True
        End If
        FileClose(numfichero)
    End Sub

    Private Sub escribir_resultados(ByVal camino As String, ByVal fichero As String)
        Dim numfichero As Integer
        Dim i As Integer
        numfichero = FreeFile()
        FileOpen(numfichero, camino & fichero, OpenMode.Output)
        For i = 1 To 3
            ' ToString follows the current culture, so the decimal separator may be a comma.
            PrintLine(numfichero, s(i).ToString)
        Next i
        For i = 1 To 3
            PrintLine(numfichero, U1(i).ToString)
        Next i
        For i = 1 To 3
            PrintLine(numfichero, U2(i).ToString)
        Next i
        For i = 1 To 3
            PrintLine(numfichero, U3(i).ToString)
        Next i
        FileClose(numfichero)
    End Sub

    ''' <summary>
    ''' Untyped parameter, resolved late under Option Strict Off.
    ''' </summary>
    Function Arccos(ByVal x)
        ' arcocoseno de un número cualquiera x
        ' en grados, oscilará entre 180 y 0
        If Math.Abs(x) < 1 Then
            ' Uses arccos(x) = atan(-x / sqrt(1 - x^2)) + pi/2, with 2 * Atan(1) = pi/2 and
            ' 57.29577951 converting to degrees. Example: x = 0.5 gives -30 + 90 = 60.
            Arccos = 57.29577951 * (Math.Atan(-x / Math.Sqrt(-x * x + 1)) + 2 * Math.Atan(1))
        Else
            ' Exactly 1 gives 0 and exactly -1 gives 180; any other x with |x| > 1 shows the message
            ' and returns 0.
            If x = 1 Then
                Arccos = 0
            ElseIf x = -1 Then
                Arccos = 180
            Else ' en principio, nunca debería llegar aquí, dada la sencillez del programa
                MsgBox("Caso imposible. Se está tratando de encontrar el arco cuyo coseno vale " & x & " que es mayor que la unidad. Se asimilará " & x & "  a  1.00000")
                Arccos = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Sorts in place from LBound + 1, so the first slot is left out, matching the 1-based arrays
    ''' here. Each pass stops before the last swap of the previous one, so the range shrinks until
    ''' no swap occurs.
    ''' </summary>
    Public Sub BubbleSort(ByRef arr() As Double, Optional ByVal descending As Boolean = False)
        Dim nFirst As Long
        Dim nCounter As Long
        Dim nLoop As Long
        Dim nRev As Long
        Dim t As Double
        nRev = UBound(arr, 1)
        nFirst = LBound(arr, 1) + 1
        Do
            nLoop = nRev - 1
            nRev = 0
            For nCounter = nFirst To nLoop
                t = arr(nCounter)
                ' With descending set, equal neighbours are swapped as well; their values are
                ' identical, so the result is unchanged.
                If t > arr(nCounter + 1) Xor descending Then
                    arr(nCounter) = arr(nCounter + 1)
                    arr(nCounter + 1) = t
                    nRev = nCounter
                End If
            Next
        Loop Until nRev = 0
    End Sub

    ''' <summary>
    ''' Sorts eigenvalues into descending order and moves each eigenvector column with its value.
    ''' Exact equality works because val_Ord holds copies of the same numbers. With repeated values,
    ''' the first match from position k is taken.
    ''' </summary>
    Public Sub OrdenarTensionesPrincipales(ByRef valores() As Double, ByRef vect(,) As Double)
        Dim n As Short
        Dim j As Short
        Dim k As Short
        Dim i As Short
        Dim temp As Double
        Dim val_Ord() As Double
        Dim vect_Ord(,) As Double

        n = UBound(valores)
        val_Ord = CType(VB6.CopyArray(valores), Double())
        vect_Ord = CType(VB6.CopyArray(vect), Double(,))
        BubbleSort(val_Ord, True)
        k = 1
        Do
            ' Positions 1 to n - 1 are placed; the last one is then already right.
            For i = k To n
                If val_Ord(k) = valores(i) Then
                    temp = valores(i)
                    valores(i) = valores(k)
                    valores(k) = temp
                    For j = 1 To n
                        vect_Ord(j, k) = vect(j, i)
                        vect_Ord(j, i) = vect(j, k)
                    Next j
                    Exit For
                End If
            Next i
            k = k + 1
            ' vect is refreshed each pass so the next swap reads columns in their current order.
            vect = CType(VB6.CopyArray(vect_Ord), Double(,))
        Loop While k < n
        valores = CType(VB6.CopyArray(val_Ord), Double())
    End Sub

    ''' <summary>
    ''' Counts divisions by 10 until the value is at most 1. Thus 250 gives 3 and 100 gives 2, while
    ''' anything at most 1, zero or negative, gives 0.
    ''' </summary>
    Public Function CalcularPotencia(ByVal escala As Double) As Integer
        Dim potencia As Integer
        potencia = 0
        While escala > 1
            escala = escala / 10.0#
            potencia = potencia + 1
        End While
        CalcularPotencia = potencia
    End Function

    ''' <summary>
    ''' Row and column 0 of the result stay 0. m2 needs at least UBound(m1, 2) rows.
    ''' </summary>
    Public Function MMult(ByVal m1(,) As Double, ByVal m2(,) As Double) As Double(,)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim sum As Double
        Dim res(,) As Double

        t1 = UBound(m1, 1)
        t2 = UBound(m2, 2)
        t3 = UBound(m1, 2)
        ReDim res(t1, t2)
        For i = 1 To t1
            For k = 1 To t2
                sum = 0.0#
                For j = 1 To t3
                    sum = sum + (m1(i, j) * m2(j, k))
                Next j
                res(i, k) = sum
            Next k
        Next i
        MMult = res
    End Function

    ''' <summary>
    ''' Expects a symmetric matrix indexed from 1 with n at least 3, since three diagonal entries
    ''' are tracked. Returns the accumulated rotation, whose columns are the eigenvectors;
    ''' rtnEigenvalues(i) pairs with column i. Stops after maxLoops rotations or when no diagonal
    ''' entry moved by 1e-7 or more in one rotation.
    ''' </summary>
    Public Function MatEigenvector_Jacobi(ByVal Mat(,) As Double, ByRef rtnEigenvalues() As Double, Optional ByVal maxLoops As Integer = 100) As Double(,)


        'My Routine was based of the FORTRAN code from Wikipedia "Jacobi eigenvalue algorithm"
        'Indexes start with [1,1] so make sure that your matrix contains it's first element in (1,1)
        'and is square.
        'The rotation matrix RM starts as an identity matrix

        Dim A(,) As Double
        ' A is only ever replaced by new arrays, never written to, so the caller's matrix is left
        ' unchanged.
        A = Mat

        Dim n As Integer
        Dim p As Integer
        Dim Q As Integer
        Dim i As Integer
        Dim j As Integer


        Dim S As Double
        Dim C As Double
        Dim t As Double
        Dim phi As Double

        Dim tolerance As Double
        Dim loopy As Integer
        Dim isConverged As Boolean

        n = UBound(A, 1)

        Dim B(,) As Double
        Dim RM(,) As Double

        ReDim RM(n, n)
        loopy = 1

        Dim J_RM(,) As Double
        Dim J_RMt(,) As Double
        Dim a_IP As Double

        If IsNothing(maxLoops) Then maxLoops = 100

        ' Starts at zero, so the first convergence check compares against zero.
        ReDim rtnEigenvalues(n)

        tolerance = 0.0000001
        isConverged = False

        For i = 1 To n
            For j = 1 To n
                RM(i, j) = 0.0#
                If i = j Then RM(i, i) = 1.0#
            Next j
        Next i

        While Not (loopy > maxLoops Or isConverged)
            loopy = loopy + 1

            Mat_Jacobi_Find_Max(A, p, Q)

            a_IP = A(Q, Q) - A(p, p)
            If a_IP = 0.0# Then
                ' Equal diagonal entries call for a 45 degree rotation: phi = 1 gives C = S =
                ' 0.7071.
                phi = 1
            Else
                If A(p, Q) = 0.0# Then
                    phi = 0.0#
                Else
                    ' t = (a_qq - a_pp) / (2 a_pq), and phi is the smaller root of phi^2 + 2 t phi
                    ' - 1 = 0, the tangent of the rotation angle, so |phi| <= 1. Example: t = 0.75
                    ' gives phi = 1 / (0.75 + 1.25) = 0.5, C = 0.894, S = 0.447.
                    t = a_IP / A(p, Q) / 2
                    phi = Math.Sign(t) / (Math.Abs(t) + Math.Sqrt(t ^ 2 + 1))
                End If
            End If
            C = 1 / Math.Sqrt(phi ^ 2 + 1)
            S = phi * C

            'Add the new rotatiion as a Jacobi_Rotation_Matrix
            'to the current rotation matrix
            ' because I am going to multiply the RM and J_RM together
            ' I wish the result a increamental rotation with each loop
            ' so, set J_RM and its transpose to identity matrices each loop.
            ReDim J_RM(n, n)
            ReDim J_RMt(n, n)
            For i = 1 To n
                J_RM(i, i) = 1.0#
                J_RMt(i, i) = 1.0#
            Next i

            J_RM(p, p) = C
            J_RM(p, Q) = S
            J_RM(Q, p) = -S
            J_RM(Q, Q) = C

            J_RMt(p, p) = C
            J_RMt(p, Q) = -S
            J_RMt(Q, p) = S
            J_RMt(Q, Q) = C

            ' Rotations accumulate on the right, so the columns of RM track the eigenvectors.
            RM = MMult(RM, J_RM)

            ' Together with the next line this forms J^T A J, a similarity transform that keeps
            ' the eigenvalues of A.
            B = MMult(A, J_RM) 'rotate it col major
            B = MMult(J_RMt, B) 'rotate it row back major

            A = B

            For i = 1 To n
                For j = 1 To n
                    ' Entries below 1e-7 in magnitude are set to exactly 0, so tiny eigenvector
                    ' components are reported as 0.
                    If Math.Abs(RM(i, j)) < tolerance Then RM(i, j) = 0
                Next j
            Next i

            If (Math.Abs(rtnEigenvalues(1) - B(1, 1)) < tolerance) Then
                If (Math.Abs(rtnEigenvalues(2) - B(2, 2)) < tolerance) Then
                    If (Math.Abs(rtnEigenvalues(3) - B(3, 3)) < tolerance) Then
                        isConverged = True
                    End If
                End If
            End If

            rtnEigenvalues(1) = B(1, 1)
            rtnEigenvalues(2) = B(2, 2)
            rtnEigenvalues(3) = B(3, 3)

        End While

        MatEigenvector_Jacobi = RM

    End Function

    ''' <summary>
    ''' Because the test is &gt;= starting from 0, i and j always land off the diagonal, on the last
    ''' maximum scanned. With all off-diagonal entries 0, that is (n, n - 1).
    ''' </summary>
    Private Sub Mat_Jacobi_Find_Max(ByVal a(,) As Double, ByRef i As Integer, ByRef j As Integer)
        Dim k As Integer
        Dim kk As Integer
        Dim aSize As Integer

        Dim aMax As Double

        aSize = UBound(a, 1)  '   aSize = Number of Columns
        aMax = 0
        i = 1
        j = 1

        For k = 1 To aSize
            For kk = 1 To aSize
                If (k <> kk) And (Math.Abs(a(k, kk)) >= aMax) Then
                    aMax = Math.Abs(a(k, kk))
                    i = k
                    j = kk
                End If
            Next kk
        Next k
    End Sub

    ''' <summary>
    ''' Rebuilds s from the invariants by the trigonometric solution of the characteristic cubic,
    ''' then sorts it descending. Example: Inv = 6, 11, 6 gives p = 1, q = 0, alfa = 0 and teta =
    ''' 30, hence about 3, 2, 1 after sorting.
    ''' </summary>
    Private Sub AnguloLode()
        'Calculamos y guardamos el ángulo de Lode ( teta )'

        Dim I1, I2, I3 As Double

        Dim p, q, rr, alfa As Double

        Dim teta As Double

        'Los invariantes de tensiones son:
        I1 = Inv(1)
        I2 = Inv(2)
        I3 = Inv(3)

        'Además, valen:
        p = 0.333333333 * I1 * I1 - I2
        q = -0.074074074 * I1 * I1 * I1 + 0.333333333 * I1 * I2 - I3
        rr = 2 * Math.Sqrt(0.333333333 * p)
        alfa = -(3 * q) / (p * rr)

        teta = 0.333333333 * Arccos(alfa)

        'Valores principales de tensiones:
        s(1) = 0.333333333 * I1 + rr * Math.Cos(0.017453292 * teta) 'S1
        s(2) = 0.333333333 * I1 + rr * Math.Cos(0.017453292 * teta + 2.094395100572272) 'S2
        s(3) = 0.333333333 * I1 + rr * Math.Cos(0.017453292 * teta + 4.188790204286136) 'S3

        'Ordenamos las tensiones principales de Mayor a menor
        BubbleSort(s, True)

    End Sub

End Module
