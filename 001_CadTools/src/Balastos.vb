''' <summary>
''' Reads a face list from calcd.ddd in the temp folder, merges nearby vertices into a shared node
''' table, and writes the result as mesh input files. PosicionarBalastos reads the file on file
''' number 1 and chooses a path from the second value it reads. Type 1 writes only the nodes through
''' escriu_balast. Type 2 splits non-planar quads with cuad_triang, then writes nodes and faces
''' through escriu_smesh. nodos_caras fills both arrays and the counts that the later steps read:
''' node rows start at 1, face corners sit in columns 0 to 3, and a zero in column 3 marks a
''' triangle.
''' </summary>
Public Module Balastos
    Private tempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp
    Public Sub PosicionarBalastos()
        Dim mm As New Mensaje
        mm.Show()
        mm.Text = "Espere por favor. Se está buscando la posición de los muelles."
        Dim tipo As Integer, ncaras As Integer, nnudos As Integer
        Dim variable As String
        ' Fixed capacity of 100000 nodes and 100000 faces; row 0 of both arrays is never filled.
        Dim nodos(100000, 3) As Single
        Dim caras(100000, 4) As Integer
        FileOpen(1, tempDir & "\calcd.ddd", OpenMode.Input)
        ' The first value read is discarded; only the second one selects the output type.
        Input(1, variable)
        Input(1, variable)
        Dim vv As String
        Select Case variable
            Case "1"
                Input(1, vv)
                tipo = 1
                ' vv already holds the first face line, because nodos_caras parses its current
                ' value before reading the next one.
                nodos_caras(nodos, caras, vv, nnudos, ncaras, tipo)
                ' The input has to be closed first, because the writers reopen file number 1 for
                ' output.
                FileClose(1)
                escriu_balast(nodos, nnudos)
            Case "2"
                Input(1, vv)
                tipo = 2
                nodos_caras(nodos, caras, vv, nnudos, ncaras, tipo)
                FileClose(1)
                cuad_triang(nodos, caras, nnudos, ncaras)
                escriu_smesh(nodos, caras, nnudos, ncaras)
        End Select
        ' Closes every file still open, including the input when the type is neither 1 nor 2.
        FileClose()
        Array.Clear(nodos, 0, nodos.Length)
        Array.Clear(caras, 0, caras.Length)
        mm.Close()
    End Sub


    Sub nodos_caras(ByRef nodos(,) As Single, ByRef caras(,) As Integer, ByRef vv As String, ByRef nucs As Integer, ByRef n_faces As Integer, ByRef tipo As Integer)
        Dim encontrado As Boolean
        Dim vec1() As String, vec2() As String, f_x(3, 3) As Single, icod As Integer, punto_encaje As Single
        Dim kk As Integer
        punto_encaje = 0.008
        nucs = 0
        n_faces = 0
        Do
            n_faces = n_faces + 1

            ' Each line must hold at least four space-separated corners; from each corner, fields
            ' 1 to 3 after splitting on colons are taken as x, y and z.
            vec1 = Split(vv, " ", , vbBinaryCompare)

            For kk = 0 To 3
                vec2 = Split(vec1(kk), ":", , vbBinaryCompare)
                f_x(kk, 1) = Val(vec2(1))
                f_x(kk, 2) = Val(vec2(2))
                f_x(kk, 3) = Val(vec2(3))
            Next
            ' Seeds node 1 from the first corner of the first face so that the search below has
            ' something to match.
            If nucs = 0 Then
                nodos(1, 1) = f_x(0, 1)
                nodos(1, 2) = f_x(0, 2)
                nodos(1, 3) = f_x(0, 3)
                nucs = 1
                caras(1, 1) = 1
            End If
            Dim auh As Integer, i As Integer
            auh = -1
            For i = 0 To 3
                encontrado = False
                For kk = 1 To nucs
                    ' A corner joins an existing node only when it is within 0.008 on every axis:
                    ' (0,0,0) and (0.005,0.002,0) share a node, but (0.01,0,0) gets a new one.
                    If Math.Abs(nodos(kk, 1) - f_x(i, 1)) < punto_encaje And Math.Abs(nodos(kk, 2) - f_x(i, 2)) < punto_encaje And Math.Abs(nodos(kk, 3) - f_x(i, 3)) < punto_encaje Then
                        encontrado = True
                        icod = kk
                        caras(n_faces, i) = kk
                        Exit For
                    End If
                Next kk
                If encontrado = False Then
                    nucs = nucs + 1
                    nodos(nucs, 1) = f_x(i, 1)
                    nodos(nucs, 2) = f_x(i, 2)
                    nodos(nucs, 3) = f_x(i, 3)
                    icod = nucs
                    caras(n_faces, i) = nucs
                End If
            Next i
            encontrado = False

            ' These steps remove repeated corners by shifting indices left and zeroing column 3,
            ' which turns the face into a triangle. For example, [5,5,7,9] becomes [5,7,9,0].
            If caras(n_faces, 2) = caras(n_faces, 3) Then caras(n_faces, 3) = 0
            If caras(n_faces, 0) = caras(n_faces, 1) Then
                caras(n_faces, 1) = caras(n_faces, 2)
                caras(n_faces, 2) = caras(n_faces, 3)
                caras(n_faces, 3) = 0
                encontrado = True
            End If
            If caras(n_faces, 1) = caras(n_faces, 2) And encontrado = False Then
                caras(n_faces, 2) = caras(n_faces, 3)
                caras(n_faces, 3) = 0
                encontrado = True
            End If
            If caras(n_faces, 0) = caras(n_faces, 3) Then caras(n_faces, 3) = 0
            ' A face that still repeats a node, or is left with fewer than three, is dropped;
            ' lowering the count lets the next line overwrite this row.
            If caras(n_faces, 0) = caras(n_faces, 1) Or caras(n_faces, 1) = caras(n_faces, 2) Or caras(n_faces, 0) = caras(n_faces, 2) Or caras(n_faces, 1) = caras(n_faces, 3) Or caras(n_faces, 2) = 0 Then
                n_faces = n_faces - 1
            End If

            ' The ":::" line ends the loop and is never parsed as a face.
            Input(1, vv)
        Loop Until vv = ":::"
        Array.Clear(f_x, 0, f_x.Length)
        vec1 = Nothing
        vec2 = Nothing
    End Sub

    Sub escriu_balast(ByRef nodos(,) As Single, ByRef nucs As Integer)
        Dim lin As String
        FileOpen(1, tempDir & "\mallat.1.node", OpenMode.Output)
        ' Header line: the node count, 3 dimensions, and two zero counts.
        PrintLine(1, Str(nucs) & "   3   0   0")
        For i As Integer = 1 To nucs
            lin = Str(i) & "   " & Trim(Str(nodos(i, 1)))
            lin = lin & " " & Trim(Str(nodos(i, 2)))
            ' Each node line ends with a 0 after its coordinates.
            lin = lin & " " & Trim(Str(nodos(i, 3))) & "   0"
            PrintLine(1, lin)
        Next
        FileClose(1)
    End Sub


    Sub escriu_smesh(ByRef nodos(,) As Single, ByRef caras(,) As Integer, ByRef nnuc As Integer, ByRef nfaces As Integer)
        Dim lin As String, nn As Integer, icas As Integer
        FileOpen(1, tempDir & "\mallath.smesh", OpenMode.Output)
        PrintLine(1, "# FICHERO DE DATOS PARA MALLADO TETRAHEDROS")
        PrintLine(1, "# SECCION DE COORDENADAS DE NODOS")
        PrintLine(1, Trim(Str(nnuc)) & "   3   0   0")
        For i As Integer = 1 To nnuc
            lin = Trim(Str(i)) & "   " & Trim(Str(nodos(i, 1)))
            lin = lin & "   " & Trim(Str(nodos(i, 2)))
            lin = lin & "   " & Trim(Str(nodos(i, 3)))
            PrintLine(1, lin)
        Next
        PrintLine(1, "# SECCION DE CARAS")
        ' Face count followed by a zero; face indices are the 1-based node numbers written above.
        PrintLine(1, Trim(Str(nfaces)) & "    0")
        For i As Integer = 1 To nfaces
                ' A zero in column 3 means a triangle, so three corners are written with the
                ' prefix 3; otherwise four are written with the prefix 4.
                If caras(i, 3) = 0 Then
                    lin = "3"
                    icas = 2
                Else
                    lin = "4"
                    icas = 3
            End If
            For nn = 0 To icas
                lin = lin & "   " & Trim(Str(caras(i, nn)))
            Next
            PrintLine(1, lin)
        Next
        ' Writes zero holes and zero regions to close the file.
        PrintLine(1, "# SECCION DE HUECOS")
        PrintLine(1, "0")
        PrintLine(1, "# SECCION DE REGIONES")
        PrintLine(1, "0")
        FileClose(1)

    End Sub
    Sub cuad_triang(ByRef nodos(,) As Single, ByRef caras(,) As Integer, ByRef nnuc As Integer, ByRef nfaces As Integer)
        Dim n1 As Integer, n2 As Integer, n3 As Integer, n4 As Integer, t As Single
        Dim v1(3) As Double, v2(3) As Double, va(3) As Double, sec As Single, v3(3) As Double
        ' The bound is fixed before the loop so that triangles appended to the end are not visited
        ' again.
        t = nfaces
        For i As Integer = 1 To t
            If caras(i, 3) > 0 Then
                n1 = caras(i, 0)
                n2 = caras(i, 1)
                n3 = caras(i, 2)
                n4 = caras(i, 3)
                v1(1) = nodos(n2, 1) - nodos(n1, 1)
                v1(2) = nodos(n2, 2) - nodos(n1, 2)
                v1(3) = nodos(n2, 3) - nodos(n1, 3)
                v2(1) = nodos(n4, 1) - nodos(n1, 1)
                v2(2) = nodos(n4, 2) - nodos(n1, 2)
                v2(3) = nodos(n4, 3) - nodos(n1, 3)
                Call prodvec(v1, v2, va)
                v3(1) = nodos(n3, 1) - nodos(n1, 1)
                v3(2) = nodos(n3, 2) - nodos(n1, 2)
                v3(3) = nodos(n3, 3) - nodos(n1, 3)
                sec = pr_escalar(va, v3)
                ' A nonzero value means the fourth corner lies off the plane of the other three.
                ' The quad is cut along the diagonal n1–n3 into (n1,n2,n3), kept in place, and
                ' (n4,n1,n3), appended. Quads whose value is exactly zero stay as quads.
                If sec <> 0 Then
                    caras(i, 3) = 0
                    nfaces = nfaces + 1
                    caras(nfaces, 0) = n4
                    caras(nfaces, 1) = n1
                    caras(nfaces, 2) = n3
                    caras(nfaces, 3) = 0
                End If
            End If
        Next
        Array.Clear(v1, 0, v1.Length)
        Array.Clear(v2, 0, v2.Length)
        Array.Clear(va, 0, va.Length)
        Array.Clear(v3, 0, v3.Length)
    End Sub

End Module
