' Builds triangular meshes of planar building outlines and writes them as triangle lists for the
' calling program. Mallado is the entry point. In "Detallado" mode it reads one outline with its
' interior nodes, holes, drop panels and beams from mallat.ddd in the temp folder. It turns
' everything into the outline's plane, seeds nodes along every edge and triangulates. It then
' fills each triangle with points, triangulates again, labels and smooths the result and writes
' mallat.rrr. In "Global" mode it reads lists of walls and their features, splits wall and hole
' sides at other elements' vertices, gathers what lies in each wall's plane and runs the same
' pipeline for each wall into one open output file. The stages share module state (Vertex,
' Triangle, vertices, dir_rot and orig_rot), so they must run in that order.
Option Explicit On 

Public Module Mallados

    ''' <summary>
    ''' A point or a vector. In the detailed pipeline the coordinates are file values times 100. In
    ''' the global element lists they stay in file units until genera_1_malla scales them.
    ''' </summary>
    Public Structure Vector3D
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure

    ''' <summary>
    ''' Upper index of Vertex. Triangulate stores its three enclosing corners at nvert + 1 to nvert
    ''' + 3, so one mesh may hold at most MaxVertices - 3 points.
    ''' </summary>
    Const MaxVertices As Integer = 200500
    ''' <summary>
    ''' Upper index of Triangle and of Triangulate's inlist. The running triangle count k must stay
    ''' within it while points are inserted.
    ''' </summary>
    Const MaxTriangles As Integer = 300000

    'Vertices
    Dim Vertex(MaxVertices) As Vector3D

    ''' <summary>
    ''' Folder for both exchange files. Mallado appends file names to it that start with a
    ''' backslash.
    ''' </summary>
    Dim tempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp
    ''' <summary>
    ''' One triangle as three 1-based indices into Vertex. No point ever has index 0, and
    ''' Triangulate relies on this when it uses 0 to mark a discarded edge.
    ''' </summary>
    Structure dTriangle
        Dim vv0 As Int32
        Dim vv1 As Int32
        Dim vv2 As Int32
    End Structure


    ''' <summary>
    ''' Next free slot in Vertex. lanza_nodo writes the last point there and then adds one, so after
    ''' a triangulation tpoints is one past the last point.
    ''' </summary>
    Dim tpoints As Integer
    ''' <summary>
    ''' Triangle count from the latest Triangulate. re_mallado, the two classifiers, refina_nods and
    ''' both writers read it.
    ''' </summary>
    Dim n_triang As Integer
    ''' <summary>
    ''' Staging table of seed points. Row 0 column 1 holds the count, and rows 1..n hold X, Y and Z
    ''' in columns 1 to 3. Column 0 is 1.0 only for the fill points that omple_tria adds, which are
    ''' the only points refina_nods may move. Row numbers become Vertex indices when the table is
    ''' copied.
    ''' </summary>
    Dim vertices(,) As Double  'Contador para los puntos
    ''' <summary>
    ''' Current mesh, 1-based. Triangulate rebuilds it, and pre_mallado and re_mallado clear it with
    ''' ReDim before each new triangulation.
    ''' </summary>
    Dim Triangle() As dTriangle
    ''' <summary>
    ''' Output labels. capa_malla is the layer name, espesor_malla the thickness text written with
    ''' each zone triangle, and Tlin_malla the line type escriu_global writes for zone triangles.
    ''' </summary>
    Dim tip_malla, capa_malla, espesor_malla, Tlin_malla, Tlin_abac As String
    ''' <summary>
    ''' Spacings in file units: d_c for outline and beam sides, d_a for drop panel sides and panel
    ''' fill, d_r for zone fill, and d_h, which omple_nod receives as its hole spacing. ent_min is
    ''' the X/Y distance, in scaled units, below which doble_nod treats two points as one.
    ''' </summary>
    Dim d_c, d_r, d_h, d_a As Double, ent_min As Double
    ''' <summary>
    ''' Counts of interior nodes, holes, drop panels and beams for the outline being meshed.
    ''' genera_1_malla overwrites them for each wall.
    ''' </summary>
    Dim n_nodi, n_vuit, n_abac, n_vig As Integer
    Dim zb, zh As Boolean
    ''' <summary>
    ''' Outline. Row 0 column 1 holds the vertex count and rows 1..n hold the vertices. After
    ''' busca_plaxyz they are in the plane frame, with Z near 0 for a flat outline.
    ''' </summary>
    Dim v_entorn(,) As Double   'Vertices de los muros
    ''' <summary>
    ''' Holes. (j, 0, 1) holds the vertex count of hole j and rows 1..count hold its vertices.
    ''' v_abac and v_vig use the same layout.
    ''' </summary>
    Dim v_vuit(,,) As Double    'Vertices de los muros
    ''' <summary>
    ''' For drop panels, (j, 0, 0) also holds the panel type. tipo_triang adds 20000 to it, and
    ''' escriu writes it back by subtracting 20000.
    ''' </summary>
    Dim v_abac(,,) As Double    'Vertices de los abacos
    ''' <summary>
    ''' For beams, (j, 0, 0) holds a per-beam spacing. omple_nod uses it in place of d_c when it is
    ''' positive.
    ''' </summary>
    Dim v_vig(,,) As Double     'Vertices de las vigas
    ''' <summary>
    ''' Interior nodes in rows 1..n_nodi. Each becomes one seed point unless doble_nod finds a point
    ''' already near it.
    ''' </summary>
    Dim v_nodi(,) As Double     'Nodos interiores
    Dim z_entorn(,) As Double   'Vertices de los muros
    ''' <summary>
    ''' Filled by omple_nod with each hole's kept seed points in order, with the count in (s, 0, 0).
    ''' </summary>
    Dim z_vuit(,,) As Double    'Vertices de los muros
    ''' <summary>
    ''' Filled by omple_nod with every seed point along each beam, including points doble_nod
    ''' rejected, with the count in (s, 0, 0).
    ''' </summary>
    Dim z_vig(,,) As Double     'Vertices de las vigas
    Dim rd As Double
    ''' <summary>
    ''' Element lists read by leer_fichero_global, in file units. refer_bordes inserts extra
    ''' vertices into muros and huecos in place, so later stages see the split sides.
    ''' </summary>
    Dim muros, losas, huecos, abacos, vigas_pilar As d_lista
    ''' <summary>
    ''' A counted list. n_elementos comes from the file, and lista is 0-based with exactly
    ''' n_elementos entries.
    ''' </summary>
    Structure d_lista
        Dim n_elementos As Int32
        Dim lista() As d_ulista
    End Structure
    ''' <summary>
    ''' One polyline: n_vertex points in a 0-based array, plus the layer and line type strings read
    ''' with it. lanza_mallas reads the fifth and sixth underscore-separated fields of a wall's
    ''' tlin, and escriu_global reads the first four fields of a drop panel's tlin.
    ''' </summary>
    Structure d_ulista
        Dim n_vertex As Int32
        Dim capa, tlin As String
        Dim vertex() As Vector3D
    End Structure
    ''' <summary>
    ''' Everything to be meshed for one wall: its outline in contorn(0), plus the holes, drop panels
    ''' and extra nodes that busca_internos found in its plane. Each array is filled up to its
    ''' counter.
    ''' </summary>
    Structure d_malla
        Dim n_abac, n_huecos, n_nodINT As Int32
        Dim contorn() As d_ulista
        Dim abac() As d_ulista
        Dim hueco() As d_ulista
        Dim nodos() As Vector3D
    End Structure
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim dir_rot(3, 3), orig_rot(2, 3) As Double
    ''' <summary>
    ''' Set only when a reader recognises the file header. If it stays False, Mallado skips the rest
    ''' of that mode.
    ''' </summary>
    Dim lecturaOK As Boolean = False
    ''' <summary>
    ''' Progress window. Each stage appends a line to its Comentarios box.
    ''' </summary>
    Dim Notificar As New Mensaje
    '*****************************************************************
    '*** Subrutinas de triangulaciOn tomadas de un demo            ***
    '*****************************************************************
    Public Sub Mallado(ByVal proceso As String)

        ' Both names start with a backslash because they are appended straight to tempDir.
        Dim fichero1 As String = "\mallat.ddd"
        Dim fichero2 As String = "\mallat.rrr"

        Notificar.Show()
        ' The point counter, the duplicate tolerance and the read flag are module state, so they
        ' are reset here before each run.
        tpoints = 1
        ent_min = 0.05
        lecturaOK = False

        ' Any other value of proceso only shows the progress window.
        Select Case proceso
            Case "Detallado"
                Dim tipo_vert() As Int32
                leer_fichero(tempDir, fichero1)
                Notificar.Comentarios.AppendText("Fichero leido" & vbLf)
                If lecturaOK = True Then
                    ' A finer rib spacing gets a smaller duplicate tolerance. The tests cascade:
                    ' d_r = 0.15 passes the first two and ends at 0.02, while d_r = 0.1 ends at
                    ' 0.002.
                    If d_r < 0.5 Then ent_min = 0.03
                    If d_r < 0.2 Then ent_min = 0.02
                    If d_r <= 0.12 Then ent_min = 0.002
                    ' pre_mallado seeds the edges and makes a coarse triangulation. re_mallado
                    ' fills those triangles with points and triangulates again, replacing Triangle
                    ' and n_triang.
                    pre_mallado()
                    Notificar.Comentarios.AppendText("Premallado" & vbLf)
                    re_mallado(n_triang)
                    ' ReDim zeroes tipo_vert. Entry 0 becomes the count written as the first
                    ' output line, and entries 1..n_triang become per-triangle codes, so triangles
                    ' left unlabelled stay 0 and are not written.
                    ReDim tipo_vert(n_triang)
                    tipo_triang(n_triang, tipo_vert)
                    ' Smoothing must come after classification, because it follows only triangles
                    ' with a code above -1. It must also come before escriu, which moves Vertex
                    ' out of the plane frame.
                    refina_nods(n_triang, tipo_vert)
                    Notificar.Comentarios.AppendText("Refinado" & vbLf)
                    escriu(tipo_vert, tempDir, fichero2)
                    Erase tipo_vert
                    Notificar.Comentarios.AppendText("Resultados preparados" & vbLf)
                End If
            Case "Global"
                Dim numfich As Integer
                ' One output file stays open while every wall writes into it. In this mode ent_min
                ' keeps the value 0.05 set above.
                leer_fichero_global(tempDir, fichero1)
                Notificar.Comentarios.AppendText("Fichero leido" & vbLf)
                If lecturaOK = True Then
                    numfich = FreeFile()
                    FileOpen(numfich, tempDir & fichero2, OpenMode.Output)
                    ' refer_bordes must run before lanza_mallas, so that wall and hole sides
                    ' already contain every element vertex lying on them when the walls are
                    ' meshed.
                    refer_bordes()
                    lanza_mallas(numfich)
                    FileClose(numfich)
                    Notificar.Comentarios.AppendText("Resultados preparados" & vbLf)
                End If
        End Select
    End Sub
    '*********************************************************
    Private Sub leer_fichero(ByVal camino As String, ByVal fichero As String)
        Dim chi = FreeFile()
        Dim cad, bb As String
        Dim ncaras As Integer
        Dim i, j, k, l, m, z As Integer
        Dim rot_ok As Boolean

        FileOpen(chi, camino & fichero, OpenMode.Input)

        ' The first line is skipped whole, and the header must be the next field. If it differs,
        ' nothing more is read and lecturaOK stays False.
        cad = LineInput(chi)
        Input(chi, bb)

        ' Fields are read in fixed order with Input, so every field must be present even when its
        ' value is ignored.
        If bb = "FICHERO DE DATOS PARA MALLADO" Then
            tip_malla = "TRIANG"
            Input(chi, cad) 'Linea Nula
            Input(chi, cad) 'Linea Nula
            Input(chi, cad) 'Linea Nula

            Input(chi, cad) 'Linea Nula
            Input(chi, cad) 'Linea Nula

            Input(chi, cad) 'Tipo de mallado Cubiertas
            Input(chi, cad) 'Tipo de mallado Cimentaciones
            Input(chi, cad) 'Tipo de mallado Forjados
            Input(chi, cad) 'Tipo de mallado Muros
            Input(chi, cad) 'Tipo de mallado Vigas
            Input(chi, cad) 'Tipo de mallado Contorno Huecos
            Input(chi, cad) 'Tipo de mallado Pilares
            Input(chi, cad) 'Contador nudos
            ' Counts go through Val, so a blank or non-numeric field gives 0 and that section's
            ' loop is skipped.
            n_nodi = CInt(Val(cad))
            Input(chi, cad) 'Contador huecos
            n_vuit = CInt(Val(cad))
            Input(chi, cad) 'Contador abacos
            n_abac = CInt(Val(cad))
            Input(chi, cad) 'Contador vigas
            n_vig = CInt(Val(cad))
            Input(chi, cad) 'Dimension del nervio d_r
            ' Spacings stay in file units. Only coordinates are scaled by 100.
            d_r = CSng(Val(cad))

            Input(chi, cad) 'Dimension del mallado Contorno Huecos  d_c
            d_c = CSng(Val(cad))

            Input(chi, cad) 'Grueso de Losa Maciza
            ' The thickness field appears twice, so d_a ends with the value of the second of these
            ' two fields.
            d_a = Val(cad)

            Input(chi, cad) 'Grueso de Losa Maciza
            d_a = CSng(Val(cad))

            Input(chi, cad) 'Altura de los pilares
            d_h = CSng(Val(cad))

            ' The layer name is written with every zone triangle, and with _abac added for drop
            ' panel triangles.
            Input(chi, cad) 'Capa de los elementos
            capa_malla = cad

            Input(chi, cad) 'Espesor del forjado (elemento tipo Lineas)
            espesor_malla = cad

            Dim numb As Integer 'Para pillar la altura de los pilares
            zh = False  'En principio consideramos blando el terreno
            zb = False  'En principio consideramos blando el nudo

            ' Floor level field, read and dropped.
            Input(chi, cad) 'Cota cero forjados

            Input(chi, cad) 'Lectura del numero de vertices del Entorno
            numb = CInt(Val(cad))

            ' Storing the count in row 0 lets v_entorn carry its own size to busca_plaxyz,
            ' re_mallado and the table form of dins_fora.
            ReDim v_entorn(numb, 3)
            v_entorn(0, 1) = numb
            For m = 1 To numb
                Input(chi, cad)
                ' Values pass through CSng before the factor 100, so they carry Single precision.
                v_entorn(m, 1) = CSng(Val(cad)) * 100
                Input(chi, cad)
                v_entorn(m, 2) = CSng(Val(cad)) * 100
                Input(chi, cad)
                v_entorn(m, 3) = CSng(Val(cad)) * 100
            Next

            ' Each section is preceded by one separator field, which is read and ignored even when
            ' the section's count is 0.
            Input(chi, cad) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If n_nodi > 0 Then
                ReDim v_nodi(n_nodi, 3)
                For m = 1 To n_nodi
                    Input(chi, cad)
                    v_nodi(m, 1) = CSng(Val(cad)) * 100
                    Input(chi, cad)
                    v_nodi(m, 2) = CSng(Val(cad)) * 100
                    Input(chi, cad)
                    v_nodi(m, 3) = CSng(Val(cad)) * 100
                Next
            End If

            Input(chi, cad) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If n_vuit > 0 Then
                ' Room for 20000 vertices per hole. Drop panels get the same room and beams 10000.
                ReDim v_vuit(n_vuit, 20000, 3)
                For j = 1 To n_vuit

                    Input(chi, cad) 'Tipo de hueco

                    Input(chi, cad) 'Lectura del numero de vertices del hueco
                    numb = CInt(Val(cad))

                    v_vuit(j, 0, 1) = numb 'Numero de vertices para cada perfil 
                    For m = 1 To numb
                        Input(chi, cad)
                        v_vuit(j, m, 1) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_vuit(j, m, 2) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_vuit(j, m, 3) = CSng(Val(cad)) * 100
                    Next
                Next
            End If

            Input(chi, cad) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If n_abac > 0 Then

                ReDim v_abac(n_abac, 20000, 3)
                For j = 1 To n_abac

                    Input(chi, cad) 'Capa

                    Input(chi, cad) 'Tipo de abaco, Descripcion
                    ' The panel type code is kept in column 0 of row 0. It becomes part of the
                    ' triangle code later.
                    v_abac(j, 0, 0) = CInt(Val(cad)) 'Tipo de abaco

                    Input(chi, cad) 'Cota del abaco

                    Input(chi, cad) 'Lectura del numero de vertices del abaco
                    numb = CInt(Val(cad))

                    v_abac(j, 0, 1) = numb 'Numero de vertices para cada perfil
                    For m = 1 To numb
                        Input(chi, cad)
                        v_abac(j, m, 1) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_abac(j, m, 2) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_abac(j, m, 3) = CSng(Val(cad)) * 100
                    Next
                Next

            End If

            Input(chi, cad) 'Apunte para detectar cuando acaban las lEneas de srtucturas

            If n_vig > 0 Then

                ReDim v_vig(n_vig, 10000, 3)
                For j = 1 To n_vig

                    ' Two fields precede the vertex count. The second is stored as the beam
                    ' spacing that omple_nod uses instead of d_c when it is positive.
                    Input(chi, cad) 'Numero de Caras
                    Input(chi, cad) 'Descripcion de la cara
                    v_vig(j, 0, 0) = CSng(Val(cad)) 'Numero de Caras

                    Input(chi, cad) 'Lectura del numero de vertices de la viga
                    numb = CInt(Val(cad))

                    v_vig(j, 0, 1) = numb 'Numero de vertices para cada perfil
                    For m = 1 To numb
                        Input(chi, cad)
                        v_vig(j, m, 1) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_vig(j, m, 2) = CSng(Val(cad)) * 100
                        Input(chi, cad)
                        v_vig(j, m, 3) = CSng(Val(cad)) * 100
                    Next
                Next

            End If

            ' An optional trailing block gives three points that define the plane. Without it, or
            ' with any other field here, busca_plaxyz takes the plane from the outline itself.
            If Not EOF(chi) Then
                Input(chi, cad)
                If cad = "---------------------------- NODOS DE PROYECCION 3" Then
                    For j = 0 To 2
                        Input(chi, cad) 'Lectura del numero del nodo x
                        ' Rows 0, 1 and 2 of orig_rot receive the three points scaled by 100. Row
                        ' 0 becomes the origin of the local frame.
                        orig_rot(j, 1) = CSng(Val(cad)) * 100
                        Input(chi, cad) 'Lectura del numero del nodo y
                        orig_rot(j, 2) = CSng(Val(cad)) * 100
                        Input(chi, cad) 'Lectura del numero del nodo z
                        orig_rot(j, 3) = CSng(Val(cad)) * 100
                    Next
                    rot_ok = busca_plaxyz(1) 'Carga los 3 nudos girados XYZ a cero!
                Else
                    rot_ok = busca_plaxyz(0)
                End If
            Else
                rot_ok = busca_plaxyz(0)
            End If
            ' The features are moved into the frame only after busca_plaxyz has set dir_rot and
            ' orig_rot. v_entorn is already rotated inside busca_plaxyz.
            If n_nodi > 0 Then cambia_v_nodi()
            If n_vuit > 0 Then cambia_v_vuit()
            If n_abac > 0 Then cambia_v_abac()
            If n_vig > 0 Then cambia_v_vig()
            ' Set only here, after every section has been read.
            lecturaOK = True

        End If
        FileClose(chi)
    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub leer_fichero_global(ByVal camino As String, ByVal fichero As String)
        Dim chi = FreeFile()
        Dim cad, bb, bc As String
        Dim ncaras As Integer
        Dim i, j, k, l, m, n, z As Integer

        FileOpen(chi, camino & fichero, OpenMode.Input)

        ' In this format the header must be the first field of the file. Eight LineInput calls
        ' then skip fixed lines before the spacings.
        Input(chi, bb)

        If bb = "FICHERO DE DATOS PARA MALLADO GLOBAL" Then
            tip_malla = "TRIANG"
            cad = LineInput(chi)
            cad = LineInput(chi) 'Linea Nula
            cad = LineInput(chi) 'Linea Nula
            cad = LineInput(chi) 'Linea Nula
            cad = LineInput(chi) 'Linea Nula
            cad = LineInput(chi) 'Linea Nula
            cad = LineInput(chi)
            cad = LineInput(chi)

            bb = LineInput(chi)
            ' Unlike leer_fichero, each value here sits on its own line, is read whole with
            ' LineInput, and coordinates are not scaled.
            d_r = Val(bb)

            bb = LineInput(chi)
            d_c = Val(bb)

            bb = LineInput(chi)
            ' Counts come through Val, so a blank line gives 0 and the matching section is
            ' skipped, though its separator line is still read.
            muros.n_elementos = Val(bb)

            bb = LineInput(chi)
            losas.n_elementos = Val(bb)

            bb = LineInput(chi)
            abacos.n_elementos = Val(bb)

            bb = LineInput(chi)
            huecos.n_elementos = Val(bb)

            bb = LineInput(chi)
            vigas_pilar.n_elementos = Val(bb)

            cad = LineInput(chi)
            If muros.n_elementos > 0 Then
                ' Each list is 0-based with exactly n_elementos entries.
                ReDim muros.lista(muros.n_elementos - 1)

                For j = 0 To muros.n_elementos - 1
                    ' Each element has a line type line, a layer line and a vertex count line,
                    ' followed by one line per coordinate. A vertex count of 0 gives an empty
                    ' vertex array.
                    muros.lista(j).tlin = LineInput(chi) 'Can.geom
                    muros.lista(j).capa = LineInput(chi) 'Capa
                    muros.lista(j).n_vertex = Val(LineInput(chi))
                    ReDim muros.lista(j).vertex(muros.lista(j).n_vertex - 1)
                    For k = 0 To muros.lista(j).n_vertex - 1
                        muros.lista(j).vertex(k).X = Val(LineInput(chi))
                        muros.lista(j).vertex(k).Y = Val(LineInput(chi))
                        muros.lista(j).vertex(k).Z = Val(LineInput(chi))
                    Next
                Next
            End If

            cad = LineInput(chi) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If losas.n_elementos > 0 Then
                ReDim losas.lista(losas.n_elementos - 1)

                For j = 0 To losas.n_elementos - 1
                    losas.lista(j).tlin = LineInput(chi) 'Can.geom
                    losas.lista(j).capa = LineInput(chi) 'Capa
                    losas.lista(j).n_vertex = Val(LineInput(chi))
                    ReDim losas.lista(j).vertex(losas.lista(j).n_vertex - 1)
                    For k = 0 To losas.lista(j).n_vertex - 1
                        losas.lista(j).vertex(k).X = Val(LineInput(chi))
                        losas.lista(j).vertex(k).Y = Val(LineInput(chi))
                        losas.lista(j).vertex(k).Z = Val(LineInput(chi))
                    Next
                Next
            End If

            cad = LineInput(chi) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If abacos.n_elementos > 0 Then
                ReDim abacos.lista(abacos.n_elementos - 1)

                For j = 0 To abacos.n_elementos - 1
                    abacos.lista(j).tlin = LineInput(chi) 'Can.geom
                    abacos.lista(j).capa = LineInput(chi) 'Capa
                    abacos.lista(j).n_vertex = Val(LineInput(chi))
                    ReDim abacos.lista(j).vertex(abacos.lista(j).n_vertex - 1)
                    For k = 0 To abacos.lista(j).n_vertex - 1
                        abacos.lista(j).vertex(k).X = Val(LineInput(chi))
                        abacos.lista(j).vertex(k).Y = Val(LineInput(chi))
                        abacos.lista(j).vertex(k).Z = Val(LineInput(chi))
                    Next
                Next
            End If


            cad = LineInput(chi) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If huecos.n_elementos > 0 Then
                ReDim huecos.lista(huecos.n_elementos - 1)
                For j = 0 To huecos.n_elementos - 1
                    huecos.lista(j).tlin = LineInput(chi) 'Can.geom
                    huecos.lista(j).capa = LineInput(chi) 'Capa
                    huecos.lista(j).n_vertex = Val(LineInput(chi))
                    ReDim huecos.lista(j).vertex(huecos.lista(j).n_vertex - 1)
                    For k = 0 To huecos.lista(j).n_vertex - 1
                        huecos.lista(j).vertex(k).X = Val(LineInput(chi))
                        huecos.lista(j).vertex(k).Y = Val(LineInput(chi))
                        huecos.lista(j).vertex(k).Z = Val(LineInput(chi))
                    Next
                Next
            End If

            cad = LineInput(chi) 'Apunte para detectar cuando acaban las lEneas de srtucturas
            If vigas_pilar.n_elementos > 0 Then
                ReDim vigas_pilar.lista(vigas_pilar.n_elementos - 1)
                'Grueso de la viga
                For j = 0 To vigas_pilar.n_elementos - 1
                    ' Beams have no line type or layer lines, only the count and the coordinates.
                    vigas_pilar.lista(j).n_vertex = Val(LineInput(chi))
                    ReDim vigas_pilar.lista(j).vertex(vigas_pilar.lista(j).n_vertex - 1)
                    For k = 0 To vigas_pilar.lista(j).n_vertex - 1
                        vigas_pilar.lista(j).vertex(k).X = Val(LineInput(chi))
                        vigas_pilar.lista(j).vertex(k).Y = Val(LineInput(chi))
                        vigas_pilar.lista(j).vertex(k).Z = Val(LineInput(chi))
                    Next
                Next
            End If

            lecturaOK = True

        End If
        FileClose(chi)
    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub escriu(ByRef tria() As Int32, ByVal camino As String, ByVal fichero As String)

        'Aplica rotaciones 
        Dim izq, cap, dro As String
        Dim tipo_tria As String
        Dim i As Integer
        Dim cad_dat(3), cad_der(3) As Double
        Dim dir_rot_inv(3, 3) As Double
        Dim chi = FreeFile()

        ' Zone triangles go to the layer as read. Drop panel triangles go to the same name with
        ' _abac added.
        izq = Trim(capa_malla)
        cap = izq & "_abac"

        FileOpen(chi, camino & fichero, OpenMode.Output)
        ' The first output line is tria(0), the count kept by tipo_triang.
        PrintLine(chi, tria(0).ToString)

        ' dir_rot_inv is filled by transpuesta from dir_rot and applied to each point, and then
        ' orig_rot(0) is added. This takes the points out of the plane frame that busca_plaxyz
        ' built.
        transpuesta(3, 3, dir_rot, dir_rot_inv)

        ' Vertex is changed in place, so escriu can run only once per mesh. A second pass would
        ' move the points again.
        For i = 1 To tpoints
            cad_dat(1) = Vertex(i).X
            cad_dat(2) = Vertex(i).Y
            cad_dat(3) = Vertex(i).Z

            prod3x1d(dir_rot_inv, cad_dat, cad_der)

            Vertex(i).X = cad_der(1) + orig_rot(0, 1)
            Vertex(i).Y = cad_der(2) + orig_rot(0, 2)
            Vertex(i).Z = cad_der(3) + orig_rot(0, 3)
        Next
        'Primero selecciona los rellenos
        For i = 1 To n_triang

            ' Only codes above 0 are written: 1 is the zone and 20000 plus a type is a drop panel.
            ' Code 0 covers triangles outside the outline or inside a hole.
            If tria(i) > 0 Then
                If tria(i) = 1 Then
                    tipo_tria = izq
                    dro = espesor_malla
                Else
                    tipo_tria = cap
                    ' For a panel of type 3 the code is 20003, so the second line written is "3".
                    dro = CStr(tria(i) - 20000)
                End If

                PrintLine(chi, tipo_tria)
                PrintLine(chi, dro)
                ' Each triangle takes eleven lines: layer, thickness or type, then X, Y and Z of
                ' its three corners. The factor 0.01 undoes the scaling by 100, and Str with Trim
                ' gives a period as decimal separator with no leading space.
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv0).X * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv0).Y * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv0).Z * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv1).X * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv1).Y * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv1).Z * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv2).X * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv2).Y * 0.01)))
                PrintLine(chi, Trim(Str(Vertex(Triangle(i).vv2).Z * 0.01)))
            End If
        Next

        FileClose(chi)

        Array.Clear(cad_dat, 0, cad_dat.Length)
        Array.Clear(cad_der, 0, cad_der.Length)
        Array.Clear(dir_rot_inv, 0, dir_rot_inv.Length)

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub escriu_global(ByVal numfich As Integer, ByVal tria() As Int32, ByVal abac() As d_ulista)

        'Aplica rotaciones 
        Dim ttria, tlinf, tlinp As String
        ' The same write-back for one global mesh, on a file number that is already open. Code -1
        ' is skipped, 0 is the zone on <capa>_STR, and n > 0 is the wall's drop panel abac(n - 1) on
        ' <capa>_STR_ABAC. Each triangle writes its line type before its layer, the reverse of
        ' escriu.
        Dim capa_aba, capa_str As String
        Dim i As Integer
        Dim cad_dat(3), cad_der(3) As Double
        Dim dir_rot_inv(3, 3) As Double
        Dim vTlin() As String
        ' Names follow the current wall's layer, which genera_1_malla sets before the call.
        capa_str = capa_malla & "_STR"
        capa_aba = capa_str & "_ABAC"

        ' Same return from the plane frame as in escriu, using the frame that busca_plaxyz built
        ' for this wall.
        transpuesta(3, 3, dir_rot, dir_rot_inv)

        For i = 1 To tpoints
            cad_dat(1) = Vertex(i).X
            cad_dat(2) = Vertex(i).Y
            cad_dat(3) = Vertex(i).Z

            prod3x1d(dir_rot_inv, cad_dat, cad_der)

            Vertex(i).X = cad_der(1) + orig_rot(0, 1)
            Vertex(i).Y = cad_der(2) + orig_rot(0, 2)
            Vertex(i).Z = cad_der(3) + orig_rot(0, 3)
        Next

        'Primero selecciona los rellenos
        For i = 1 To n_triang

            If tria(i) > -1 Then
                If tria(i) = 0 Then
                    ttria = capa_str
                    tlinp = Tlin_malla
                Else
                    ttria = capa_aba
                    ' The panel's line type is cut at underscores and only its first four fields
                    ' are joined again, so it needs at least four fields. "A_B_C_D_E" is written
                    ' as "A_B_C_D".
                    vTlin = abac(tria(i) - 1).tlin.Split("_")
                    tlinp = vTlin(0) & "_" & vTlin(1) & "_" & vTlin(2) & "_" & vTlin(3)
                End If

                PrintLine(numfich, tlinp)
                PrintLine(numfich, ttria)
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv0).X * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv0).Y * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv0).Z * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv1).X * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv1).Y * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv1).Z * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv2).X * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv2).Y * 0.01)))
                PrintLine(numfich, Trim(Str(Vertex(Triangle(i).vv2).Z * 0.01)))
            End If
        Next

        cad_dat = Nothing
        cad_der = Nothing
        dir_rot_inv = Nothing

    End Sub
    '*************************************************************************
    '*** Esta funciOn localiza los nodos de los que proceden los contornos ***
    '*** de elementos y verifica que solo existan una vez y sean los extremos ***
    '*** de los elementos. Tambien verifica en cada recinto si existen otros ***
    '*** estructurales cerrados ***
    '*************************************************************************
    Private Function nodos_totales(ByRef nucs() As Vector3D, ByRef n_nodos As Integer) As Boolean

        Dim i, j As Integer
        Dim nudo As Vector3D

        ' Collects the distinct vertices of walls, drop panels, holes and beams into nucs from
        ' index n_nodos onward. Slabs are not included. The caller's array size bounds the total,
        ' and the function returns True in every case.
        If muros.n_elementos > 0 Then
            For i = 0 To muros.n_elementos - 1
                For j = 0 To muros.lista(i).n_vertex - 1
                    nudo = muros.lista(i).vertex(j)
                    comprova_nuc(n_nodos, nudo, nucs)
                Next
            Next
        End If
        If abacos.n_elementos > 0 Then
            For i = 0 To abacos.n_elementos - 1
                For j = 0 To abacos.lista(i).n_vertex - 1
                    nudo = abacos.lista(i).vertex(j)
                    comprova_nuc(n_nodos, nudo, nucs)
                Next
            Next
        End If
        If huecos.n_elementos > 0 Then
            For i = 0 To huecos.n_elementos - 1
                For j = 0 To huecos.lista(i).n_vertex - 1
                    nudo = huecos.lista(i).vertex(j)
                    comprova_nuc(n_nodos, nudo, nucs)
                Next
            Next
        End If

        If vigas_pilar.n_elementos > 0 Then
            For i = 0 To vigas_pilar.n_elementos - 1
                For j = 0 To vigas_pilar.lista(i).n_vertex - 1
                    nudo = vigas_pilar.lista(i).vertex(j)
                    comprova_nuc(n_nodos, nudo, nucs)
                Next
            Next
        End If
        nudo = Nothing

        Return True

    End Function
    '*************************************************************************
    '*************************************************************************
    Private Function comprova_nuc(ByRef n_nuc As Integer, ByVal nudo As Vector3D, ByRef nucs() As Vector3D) As Boolean

        Dim i, iyai As Integer

        ' The first point is stored without a search.
        If n_nuc = 0 Then
            nucs(0) = nudo
            n_nuc = 1
            Return True
        Else
            ' Two points match when X, Y and Z each differ by less than 0.01. The scan stops at
            ' the first match.
            For i = 0 To n_nuc - 1
                comprova_nuc = False
                If Math.Abs(nudo.X - nucs(i).X) < 0.01 Then
                    If Math.Abs(nudo.Y - nucs(i).Y) < 0.01 Then
                        If Math.Abs(nudo.Z - nucs(i).Z) < 0.01 Then
                            iyai = i
                            comprova_nuc = True
                        End If
                    End If
                End If
                If comprova_nuc = True Then Exit For
            Next
            ' A new point is appended at n_nuc and the count is raised. The return value is True
            ' only when the point was already present.
            If comprova_nuc = False Then
                nucs(n_nuc) = nudo
                n_nuc = n_nuc + 1
            End If
            Return comprova_nuc
        End If

    End Function
    '**************************************************************
    '**************************************************************
    Private Sub busca_internos(ByVal tipo As d_lista, ByVal num_tip As Int32, ByVal busca As String, ByRef malla As d_malla)

        Dim largo, modul, MatrizR(3, 3), MatrizRi(3, 3) As Double
        Dim i, j, i_vertex, i_v_int, i_v_vuits, i_v_abacs, n_ven, ntot, i_max, n_v, n_seg, j_old As Integer
        Dim esta_dentro, sig_dentro, burda_bool, burda_cond_igual, abacs, cop_bool As Boolean
        Dim vt, vp, prop, sec, ter, ven() As Vector3D
        Dim d, p, z0, next_pp, point As Vector3D
        Dim v_step, angulo As Double
        Dim uu, vv As Double, ii, jj As Integer, n_nodINT As Integer

        ' vt, the first vertex of the wall, is the origin of the wall's local frame.
        vt = tipo.lista(num_tip).vertex(0)

        i = 1

        'Determina la primera direccion
        largo = 0
        ' d is the unit direction to the first vertex that differs from vt. The loop assumes such
        ' a vertex exists.
        Do
            d.X = tipo.lista(num_tip).vertex(i).X - vt.X
            d.Y = tipo.lista(num_tip).vertex(i).Y - vt.Y
            d.Z = tipo.lista(num_tip).vertex(i).Z - vt.Z
            largo = modul_D(d)
            i = i + 1
        Loop Until largo > 0

        d.X = d.X / largo
        d.Y = d.Y / largo
        d.Z = d.Z / largo

        ' ter is the first direction from vt, starting at vertex 2, whose cosine with d is under
        ' 0.98888 in magnitude, an angle of more than about 8.6 degrees.
        i = 2
        'Ahora busca una direccion no paralela y calcula un vector perpendicular
        Do
            ter.X = tipo.lista(num_tip).vertex(i).X - vt.X
            ter.Y = tipo.lista(num_tip).vertex(i).Y - vt.Y
            ter.Z = tipo.lista(num_tip).vertex(i).Z - vt.Z
            largo = modul_D(ter)
            ter.X = ter.X / largo
            ter.Y = ter.Y / largo
            ter.Z = ter.Z / largo
            largo = Math.Abs(prodesc_d(ter, d))
            i = i + 1
        Loop Until largo < 0.98888
        ' p and sec, built from d and ter by prodvec_s and normalised, complete the frame with d.
        ' rotacion_g_l_D turns them into MatrizR, and the tests below treat local Z as the
        ' distance from the plane.
        p = prodvec_s(d, ter)
        largo = modul_D(p)
        p.X = p.X / largo
        p.Y = p.Y / largo
        p.Z = p.Z / largo

        sec = prodvec_s(p, d)
        largo = modul_D(sec)
        sec.X = sec.X / largo
        sec.Y = sec.Y / largo
        sec.Z = sec.Z / largo

        'Hace la matriz de rotacion de global a local
        rotacion_g_l_D(d, sec, p, MatrizR)

        'Busca los vertices del lado en coordenadas locales
        n_v = tipo.lista(num_tip).n_vertex - 1
        ' ven holds the wall outline in local coordinates. n_v is its last index and is passed to
        ' dins_fora as the number of sides.
        ReDim ven(n_v)
        For i = 0 To tipo.lista(num_tip).n_vertex - 1

            ter.X = tipo.lista(num_tip).vertex(i).X - vt.X
            ter.Y = tipo.lista(num_tip).vertex(i).Y - vt.Y
            ter.Z = tipo.lista(num_tip).vertex(i).Z - vt.Z

            prod3x1_3F(MatrizR, ter, prop)

            ven(i) = prop

        Next

        ' Each branch appends to malla without clearing it, which is why lanza_mallas resets the
        ' counters before the first search for a wall.
        Select Case busca
            Case "ABACOS"
                ' abacs keeps only the result for the last vertex tested. A panel is therefore
                ' taken when every vertex lies within 0.01 of the wall plane and its last vertex
                ' falls inside or on the wall outline.
                For i = 0 To abacos.n_elementos - 1

                    n_ven = abacos.lista(i).n_vertex - 1
                    abacs = False
                    For j = 0 To n_ven
                        prop = abacos.lista(i).vertex(j)

                        ter.X = prop.X - vt.X
                        ter.Y = prop.Y - vt.Y
                        ter.Z = prop.Z - vt.Z
                        prod3x1_3F(MatrizR, ter, prop)
                        If Math.Abs(prop.Z) < 0.01 Then
                            ' fesc 10 makes dins_fora's vertex-match tolerance 0.01.
                            abacs = dins_fora(prop.X, prop.Y, ven, n_v, 10.0F, burda_cond_igual)
                        Else
                            abacs = False
                            Exit For
                        End If

                    Next

                    If abacs = True Then

                        ' The new panel goes at the old count, and ReDim Preserve grows the array
                        ' by one slot each time.
                        n_nodINT = malla.n_abac

                        'Reserva sitio para el nuevo elemento en la lista de abacos
                        malla.n_abac = malla.n_abac + 1
                        ReDim Preserve malla.abac(n_nodINT)

                        ' The panel is copied with its original global coordinates, not the local
                        ' ones. genera_1_malla rotates it later with the wall's frame.
                        malla.abac(n_nodINT).tlin = abacos.lista(i).tlin
                        ReDim malla.abac(n_nodINT).vertex(abacos.lista(i).n_vertex - 1)
                        malla.abac(n_nodINT).n_vertex = abacos.lista(i).n_vertex

                        For j = 0 To abacos.lista(i).n_vertex - 1

                            malla.abac(n_nodINT).vertex(j) = abacos.lista(i).vertex(j)

                        Next

                    End If
                Next
            Case "HUECOS"
                ' Holes follow the same rule as drop panels: all vertices in the plane, with the
                ' last one inside.
                For i = 0 To huecos.n_elementos - 1

                    n_ven = huecos.lista(i).n_vertex - 1
                    abacs = False
                    For j = 0 To n_ven
                        prop = huecos.lista(i).vertex(j)

                        ter.X = prop.X - vt.X
                        ter.Y = prop.Y - vt.Y
                        ter.Z = prop.Z - vt.Z
                        prod3x1_3F(MatrizR, ter, prop)
                        If Math.Abs(prop.Z) < 0.01 Then
                            abacs = dins_fora(prop.X, prop.Y, ven, n_v, 10.0F, burda_cond_igual)
                        Else
                            abacs = False
                            Exit For
                        End If

                    Next

                    If abacs = True Then

                        'Aumenta la cuenta de los agujeros 
                        n_nodINT = malla.n_huecos

                        'Reserva sitio para el nuevo elemento en la lista de huecos
                        malla.n_huecos = malla.n_huecos + 1
                        ReDim Preserve malla.hueco(n_nodINT)

                        malla.hueco(n_nodINT).tlin = huecos.lista(i).tlin
                        ReDim malla.hueco(n_nodINT).vertex(huecos.lista(i).n_vertex - 1)
                        malla.hueco(n_nodINT).n_vertex = huecos.lista(i).n_vertex

                        For j = 0 To huecos.lista(i).n_vertex - 1

                            malla.hueco(n_nodINT).vertex(j) = huecos.lista(i).vertex(j)

                        Next

                    End If
                Next
            Case "VIGAS" '0 nudo; 1 tabique; 2 abaco; 3 hueco; 4 viga
                'Directamente busca internos...(4 vigas)
                burda_cond_igual = False
                ' MatrizRi, filled by transpuesta from MatrizR, maps local points back to global
                ' ones.
                transpuesta(3, 3, MatrizR, MatrizRi)
                For i = 0 To vigas_pilar.n_elementos - 1
                    ' i_v_int counts the beam vertices that lie in the wall plane and inside its
                    ' outline. p keeps the last of them, in local coordinates.
                    i_v_int = 0
                    For j = 0 To vigas_pilar.lista(i).n_vertex - 1
                        prop = vigas_pilar.lista(i).vertex(j)

                        ter.X = prop.X - vt.X
                        ter.Y = prop.Y - vt.Y
                        ter.Z = prop.Z - vt.Z
                        prod3x1_3F(MatrizR, ter, prop)
                        If Math.Abs(prop.Z) < 0.01 Then
                            esta_dentro = dins_fora(prop.X, prop.Y, ven, n_v, 10.0F, burda_cond_igual)
                            If esta_dentro = True Then
                                i_v_int = i_v_int + 1
                                p = prop
                            End If
                        End If
                    Next

                    ' A beam with exactly one vertex inside the wall adds that point, dropped onto
                    ' the plane, plus a ring of up to six points around it.
                    If (i_v_int = 1) And (i_v_vuits = 0) Then
                        'Calcula la abertura angular entre los sectores de la circunferencia
                        angulo = 1.047197333333
                        n_nodINT = malla.n_nodINT
                        p.Z = 0
                        Call prod3x1_3F(MatrizRi, p, prop)
                        z0.X = prop.X + vt.X
                        z0.Y = prop.Y + vt.Y
                        z0.Z = prop.Z + vt.Z
                        ' The centre is added only when no node lies within 0.02 of it, and the
                        ' ring is built only when the centre was new.
                        cop_bool = anyade_nuc_a_malla(z0, n_nodINT, malla)
                        malla.n_nodINT = n_nodINT
                        If cop_bool = True Then
                            For j = 0 To 5
                                ' A ring point at radius 0.12 is kept only if the point at radius
                                ' 0.24 in the same direction lies inside the wall. For j = 1 the
                                ' offset is (0.06, 0.104).
                                prop.X = p.X + 0.24 * Math.Cos(j * angulo)
                                prop.Y = p.Y + 0.24 * Math.Sin(j * angulo)
                                esta_dentro = dins_fora(prop.X, prop.Y, ven, n_v, 10.0F, burda_cond_igual)

                                prop.X = p.X + 0.12 * Math.Cos(j * angulo)
                                prop.Y = p.Y + 0.12 * Math.Sin(j * angulo)
                                prop.Z = p.Z
                                If esta_dentro = True Then
                                    Call prod3x1_3F(MatrizRi, prop, ter)
                                    ter.X = ter.X + vt.X
                                    ter.Y = ter.Y + vt.Y
                                    ter.Z = ter.Z + vt.Z
                                    cop_bool = anyade_nuc_a_malla(ter, n_nodINT, malla)
                                    malla.n_nodINT = n_nodINT
                                End If
                            Next
                        End If
                    End If

                    'Ahora anyade los vertices de la viga a los nodos interiores
                    If i_v_int = vigas_pilar.lista(i).n_vertex Then
                        ' When every beam vertex is inside, the polyline is added: first its
                        ' starting vertex, then each segment's subdivision points.
                        prop = vigas_pilar.lista(i).vertex(0)
                        cop_bool = anyade_nuc_a_malla(prop, n_nodINT, malla)
                        malla.n_nodINT = n_nodINT
                        For j = 1 To vigas_pilar.lista(i).n_vertex - 1
                            sec = vigas_pilar.lista(i).vertex(j)
                            ter.X = sec.X - prop.X
                            ter.Y = sec.Y - prop.Y
                            ter.Z = sec.Z - prop.Z
                            largo = modul_D(ter)
                            ' A segment of length 1.0 with d_c 0.25 gives n_seg = 4 and adds
                            ' points at 0.25, 0.5, 0.75 and 1.0 along it. A segment with n_seg of
                            ' 1 or 0 adds nothing, not even its end point.
                            n_seg = CInt(Math.Round(largo / d_c))

                            If n_seg > 1 Then
                                uu = (sec.X - prop.X) / n_seg
                                vv = (sec.Y - prop.Y) / n_seg
                                d.Z = (sec.Z - prop.Z) / n_seg
                                ter.X = prop.X
                                ter.Y = prop.Y
                                ter.Z = prop.Z

                                For ii = 1 To n_seg
                                    ter.X = ter.X + uu
                                    ter.Y = ter.Y + vv
                                    ter.Z = ter.Z + d.Z
                                    cop_bool = anyade_nuc_a_malla(ter, n_nodINT, malla)
                                    malla.n_nodINT = n_nodINT
                                Next

                            End If
                            prop = sec
                        Next
                    End If
                Next
            Case "MUROS"
                burda_cond_igual = False
                transpuesta(3, 3, MatrizR, MatrizRi)
                For i = 0 To muros.n_elementos - 1
                    ' Only other walls are used. Each side whose two ends both lie in this wall's
                    ' plane and inside its outline is cut into n_seg = Round(length / d_c) pieces.
                    ' All n_seg + 1 points, ends included, are added when n_seg > 1.
                    If i <> num_tip Then
                        For j = 1 To muros.lista(i).n_vertex - 1
                            esta_dentro = False
                            sig_dentro = False
                            burda_bool = True
                            prop = muros.lista(i).vertex(j - 1)

                            'Cambia la posicion del vertice y lo pasa a local
                            ter.X = prop.X - vt.X
                            ter.Y = prop.Y - vt.Y
                            ter.Z = prop.Z - vt.Z
                            prod3x1_3F(MatrizR, ter, prop)

                            'Comprueba que el punto esta en el plano del muro
                            'En el plano, comprueba si hay vertices del muro dentro de el
                            If Math.Abs(prop.Z) < 0.01 Then esta_dentro = dins_fora(prop.X, prop.Y, ven, n_v, 10.0F, burda_cond_igual)

                            'Si alguno de sus vertices esta dentro, discretizamos sus lados
                            If esta_dentro = True Then
                                next_pp = muros.lista(i).vertex(j)

                                'Cambia la posicion del vertice y lo pasa a local
                                ter.X = next_pp.X - vt.X
                                ter.Y = next_pp.Y - vt.Y
                                ter.Z = next_pp.Z - vt.Z
                                prod3x1_3F(MatrizR, ter, next_pp)

                                'Comprueba que el punto esta en el plano del muro
                                If Math.Abs(next_pp.Z) < 0.01 Then sig_dentro = dins_fora(next_pp.X, next_pp.Y, ven, n_v, 10.0F, burda_cond_igual)

                                If sig_dentro = True Then

                                    ' The side is reloaded in global coordinates, because prop and
                                    ' next_pp were turned into local ones for the tests.
                                    prop = muros.lista(i).vertex(j - 1)
                                    next_pp = muros.lista(i).vertex(j)
                                    ter.X = next_pp.X - prop.X
                                    ter.Y = next_pp.Y - prop.Y
                                    ter.Z = next_pp.Z - prop.Z
                                    largo = modul_D(ter)
                                    n_seg = CInt(Math.Round(largo / d_c))

                                    If n_seg > 1 Then
                                        n_nodINT = malla.n_nodINT
                                        uu = (next_pp.X - prop.X) / n_seg
                                        vv = (next_pp.Y - prop.Y) / n_seg
                                        d.Z = (next_pp.Z - prop.Z) / n_seg
                                        ' Starting one step before prop makes the first added
                                        ' point prop itself.
                                        ter.X = prop.X - uu
                                        ter.Y = prop.Y - vv
                                        ter.Z = prop.Z - d.Z

                                        For ii = 1 To n_seg + 1
                                            ter.X = ter.X + uu
                                            ter.Y = ter.Y + vv
                                            ter.Z = ter.Z + d.Z
                                            cop_bool = anyade_nuc_a_malla(ter, n_nodINT, malla)
                                            malla.n_nodINT = n_nodINT
                                        Next

                                    End If

                                End If
                            End If

                        Next

                    End If
                Next
        End Select

        MatrizR = Nothing
        MatrizRi = Nothing
        vt = Nothing
        ter = Nothing
        prop = Nothing
        p = Nothing


        Return

    End Sub
    '**************************************************************
    '**************************************************************
    Private Function anyade_nuc_a_malla(ByVal pp As Vector3D, ByRef n0 As Int32, ByRef malla As d_malla) As Boolean

        Dim i As Integer
        Dim nn As Boolean

        ' Returns False with no change when a node already lies within 0.02 in every coordinate.
        ' Otherwise it appends pp, raises n0 and returns True. The caller copies n0 back into
        ' malla.n_nodINT, since only the array is grown here.
        nn = False
        For i = 0 To n0 - 1
            If Math.Abs(malla.nodos(i).X - pp.X) < 0.02 Then
                If Math.Abs(malla.nodos(i).Y - pp.Y) < 0.02 Then
                    If Math.Abs(malla.nodos(i).Z - pp.Z) < 0.02 Then
                        nn = True
                        Return False
                    End If
                End If
            End If
        Next
        If nn = False Then
            'Reserva sitio para el vertice k de la fila para los vertices del elemento
            n0 = n0 + 1
            ReDim Preserve malla.nodos(n0 - 1)
            malla.nodos(n0 - 1) = pp
        End If

        Return True

    End Function
    '*******************************************************************
    ' '*** Esta funciOn localiza los nodos de los que proceden los contornos ***
    ' '*** de elementos y verifica que y vertices conTiguos no coincidan con ***
    ' '*** elementos estructurales interiores ***
    '*************************************************************************
    Private Function refer_bordes() As Boolean

        Dim i_c, i_r, muchos, i_nods, i, j, j_old, i_ele, i_vert, n_c, i_v_tot As Integer
        Dim editar As Boolean
        ' A node counts as lying on a side when its distance from the side line is under 0.03 and
        ' it is more than 0.03 from both ends.
        Dim dz_local As Double = 0.03
        Dim i_stru As Boolean
        Dim Tcaminante, uni, vpla, visto, v_dir, v_dir_s, v_in, v_out, mov As Vector3D
        Dim largo As Double, nn As Integer, largos_c, largos_r, i_se As Integer, cuantos As Integer
        ' Room for 5001 distinct element vertices, collected by nodos_totales.
        Dim vert_tot(5000) As Vector3D   'Contador para los puntos
        Dim MatrizR(3, 3) As Double

        refer_bordes = False

        ' Collects every distinct element vertex, which is then tested against each wall side.
        nodos_totales(vert_tot, i_v_tot)

        'Ahora empieza a buscar vertices de elementos estructurales comprendidos en los lados del entorno
        'EMPEZAMOS CON LOS MUROS
        If muros.n_elementos > 0 Then

            ' Walks each wall polyline side by side. The Until test reads n_vertex again, so the
            ' walk also covers points inserted along the way.
            For i = 0 To muros.n_elementos - 1
                Tcaminante = muros.lista(i).vertex(0)  'Leer el primer vertices del muro
                j = 1
                Do
                    'Carga el vertices posterior
                    visto = muros.lista(i).vertex(j)
                    uni.X = visto.X - Tcaminante.X
                    uni.Y = visto.Y - Tcaminante.Y
                    uni.Z = visto.Z - Tcaminante.Z

                    'Calcula el modulo del vector...
                    largo = modul_D(uni)

                    'Obtiene el vector muro...
                    v_dir = eje_dirx(Tcaminante, visto)

                    'Obtiene los vectores...para calcular la matriz de cambio de coordenadas
                    directores_b(0, v_dir, v_dir_s, vpla)

                    'Calcula la matriz...
                    rotacion_g_l_D(v_dir, v_dir_s, vpla, MatrizR)

                    'Calcula los vertices del muro en el referencial local
                    For i_nods = 0 To i_v_tot - 1

                        ' mov is the node in the side's local frame: X along the side, Y and Z
                        ' across it.
                        uni.X = vert_tot(i_nods).X - Tcaminante.X
                        uni.Y = vert_tot(i_nods).Y - Tcaminante.Y
                        uni.Z = vert_tot(i_nods).Z - Tcaminante.Z

                        'Calcula el vector en cordenadas locales
                        prod3x1_3F(MatrizR, uni, mov)

                        'Comprueba si es un vertices interno del muro diferente a sus extremos
                        If Math.Abs(mov.Z) < dz_local And Math.Abs(mov.Y) < dz_local Then
                            'Es un vertices de los que estamos buscando, anyade vertices al muro
                            If mov.X > dz_local And mov.X < largo - dz_local Then
                                ' An inserted node goes at index j, ahead of the side's end, and
                                ' the side is shortened to it, so later candidates must lie
                                ' between the start and this node. For side A (x = 0) to B (x =
                                ' 4), with nodes found at x = 3 and then x = 1, this pass gives A,
                                ' 1, 3, B, and the next pass starts at 1.
                                visto = vert_tot(i_nods)

                                'anyade este vertices al muro i
                                ReDim Preserve muros.lista(i).vertex(muros.lista(i).n_vertex)
                                ' Shifts the tail up one place to free index j, using the slot
                                ' ReDim Preserve has just added.
                                For nn = muros.lista(i).n_vertex To j + 1 Step -1
                                    muros.lista(i).vertex(nn) = muros.lista(i).vertex(nn - 1)
                                Next
                                muros.lista(i).vertex(j) = visto
                                muros.lista(i).n_vertex = muros.lista(i).n_vertex + 1

                                'Vuelve a calcular el vector y el modulo para buscar mas vertices
                                uni.X = visto.X - Tcaminante.X
                                uni.Y = visto.Y - Tcaminante.Y
                                uni.Z = visto.Z - Tcaminante.Z
                                largo = modul_D(uni)
                            End If
                        End If
                    Next
                    'Al final del bucle hay que recargar los vertices del muro equivalentes
                    Tcaminante = visto
                    ' visto now equals vertex(j), either the original end or the nearest inserted
                    ' node, so the next side starts where this one ended.
                    j = j + 1
                Loop Until j > muros.lista(i).n_vertex - 1
            Next
        End If

        '***************************************************
        'AHORA GENERA LAS MALLAS DE LOS HUECOS
        '***************************************************
        If huecos.n_elementos > 0 Then


            ' Hole polylines are split at element vertices in the same way as walls.
            For i = 0 To huecos.n_elementos - 1
                Tcaminante = huecos.lista(i).vertex(0)  'Leer el primer vertices del muro
                j = 1
                Do
                    'Carga el vertices posterior
                    visto = huecos.lista(i).vertex(j)
                    uni.X = visto.X - Tcaminante.X
                    uni.Y = visto.Y - Tcaminante.Y
                    uni.Z = visto.Z - Tcaminante.Z

                    'Calcula el modulo del vector...
                    largo = modul_D(uni)

                    'Obtiene el vector muro...
                    v_dir = eje_dirx(Tcaminante, visto)

                    'Obtiene los vectores...para calcular la matriz de cambio de coordenadas
                    directores_b(0, v_dir, v_dir_s, vpla)

                    'Calcula la matriz...
                    rotacion_g_l_D(v_dir, v_dir_s, vpla, MatrizR)

                    'Calcula los vertices del muro en el referencial local
                    For i_nods = 0 To i_v_tot - 1

                        uni.X = vert_tot(i_nods).X - Tcaminante.X
                        uni.Y = vert_tot(i_nods).Y - Tcaminante.Y
                        uni.Z = vert_tot(i_nods).Z - Tcaminante.Z

                        'Calcula el vector en cordenadas locales
                        prod3x1_3F(MatrizR, uni, mov)

                        'Comprueba si es un vertices interno del hueco diferente a sus extremos
                        If Math.Abs(mov.Z) < dz_local And Math.Abs(mov.Y) < dz_local Then
                            'Es un vertices de los que estamos buscando, anyade vertices al hueco
                            If mov.X > dz_local And mov.X < largo - dz_local Then
                                visto = vert_tot(i_nods)

                                'anyade este vertices al hueco i
                                ReDim Preserve huecos.lista(i).vertex(huecos.lista(i).n_vertex)
                                For nn = huecos.lista(i).n_vertex To j + 1 Step -1
                                    huecos.lista(i).vertex(nn) = huecos.lista(i).vertex(nn - 1)
                                Next
                                huecos.lista(i).vertex(j) = visto
                                huecos.lista(i).n_vertex = huecos.lista(i).n_vertex + 1

                                'Vuelve a calcular el vector y el modulo para buscar mas vertices
                                uni.X = visto.X - Tcaminante.X
                                uni.Y = visto.Y - Tcaminante.Y
                                uni.Z = visto.Z - Tcaminante.Z
                                largo = modul_D(uni)
                            End If
                        End If
                    Next

                    'Al final del bucle hay que recargar los vertices del muro equivalentes
                    Tcaminante = visto
                    j = j + 1
                Loop Until j > huecos.lista(i).n_vertex - 1
            Next
        End If

        vert_tot = Nothing
        Tcaminante = Nothing
        uni = Nothing
        vpla = Nothing
        visto = Nothing
        v_dir = Nothing
        v_dir_s = Nothing
        mov = Nothing
        MatrizR = Nothing

        ' refer_bordes is set to False at the start and never changed, so this returns False.
        Return refer_bordes

    End Function
    '*************************************************************************
    '*** Esta funciOn localiza los nodos de los que proceden los contornos ***
    '*** de elementos y verifica que y vertices conTiguos no coincidan con ***
    '*** elementos estructurales interiores ***
    '*************************************************************************
    Private Function doble_nod(ByVal n_c As Integer, ByVal v_nn(,) As Double, _
                               ByVal x As Double, ByVal y As Double, ByVal z As Double) As Boolean

        Dim i, interes As Integer

        ' Compares only X and Y against rows 1..n_c of v_nn, each within ent_min, and ignores Z.
        ' With ent_min 0.05, (100.00, 50.00) matches (100.03, 49.98). True means a near point
        ' exists.
        interes = 0
        doble_nod = False
        For i = 1 To n_c
            If Math.Abs(x - v_nn(i, 1)) < ent_min And Math.Abs(y - v_nn(i, 2)) < ent_min Then
                interes = 1
                Exit For
            End If
        Next
        If interes = 1 Then doble_nod = True

        Return doble_nod

    End Function
    '*******************************************************************
    '*******************************************************************
    Private Sub pre_mallado()

        Dim nv, nve, i, i_c, h As Integer
        Dim iap, jap, deco, bc, cc As Double
        Dim x, y, z As Single

        'Lanza a cero todos los valores de la memoria
        ReDim vertices(100000, 3)

        ' Seeds every edge into vertices from row 1. Afterwards vertices(0, 1) holds the count.
        omple_nod(0, d_c, d_a, d_r, d_h)
        tpoints = 1

        ' The old mesh is discarded before the new triangulation.
        ReDim Triangle(MaxTriangles)

        'Recupera todos los vertices generados en pre_nodos
        nve = CInt(vertices(0, 1))
        ' Copies every seed except the last into Vertex at the same index. lanza_nodo stores the
        ' last one and then triangulates all of them at once.
        For i = 1 To nve - 1
            Vertex(i).X = vertices(i, 1)
            Vertex(i).Y = vertices(i, 2)
            Vertex(i).Z = vertices(i, 3)
        Next

        ' With tpoints = nve, lanza_nodo stores the last point at index nve.
        tpoints = nve
        x = vertices(nve, 1)
        y = vertices(nve, 2)
        z = vertices(nve, 3)
        lanza_nodo(x, y, z)

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub lanza_nodo(ByVal x As Single, ByVal y As Single, ByVal z As Single)

        Dim n_tr As Integer

        n_tr = 0
        ' Stores the point at tpoints and, once there are at least three points, triangulates
        ' Vertex(1..tpoints) from scratch. With fewer points n_triang becomes 0.
        If tpoints < 1 Then tpoints = 1

        Vertex(tpoints).X = x
        Vertex(tpoints).Y = y
        Vertex(tpoints).Z = z

        If tpoints > 2 Then
            n_tr = Triangulate(tpoints)
        End If
        tpoints = tpoints + 1
        n_triang = n_tr

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub omple_nod(ByVal n_n As Integer, ByVal d_c As Single, ByVal d_a As Single, ByVal d_r As Single, ByVal d_vuit As Single)

        ' Appends nodes after row n_n of vertices, in this order: drop panel outlines, the outer
        ' outline, interior nodes, holes and beams, with each edge cut into equal pieces. The
        ' final count goes to vertices(0, 1). Spacings are in file units while coordinates are
        ' scaled by 100, hence the 0.01 on each length. Non-positive spacings fall back to 0.5,
        ' 0.3, 0.3 and 0.5 for this call only, since the arguments are ByVal; a beam's falls back
        ' to d_c.
        Dim difa(3) As Double
        Dim v_fil, v_col, j, j_old, h, i_c, mogo As Integer
        Dim deco, bc, cc, dxf, dyf, dzf, uf, vf, wf, larg, aB As Double
        Dim s, t, z, n_h, n_v, i_a, i_v, i_h, i, bA As Integer
        Dim ddx, ddy, dzk, ux, uy, uz, vx, vy, vz, wx, wy, wz, xa, ya, za, xb, yb, zb As Double
        ReDim z_entorn(10000, 3)

        'PrepararlO tambiEn para los tubos y los huecos rectangulares
        'EMPEZAMOS LOS AGUJEROS
        If n_vuit > 0 Then
            ReDim z_vuit(n_vuit, 10000, 3)
        End If
        If n_vig > 0 Then
            ReDim z_vig(n_vig, 10000, 3)
        End If

        'Hace un barrido entre v_fil y v_estr.
        If d_c <= 0 Then d_c = 0.5
        If d_a <= 0 Then d_a = 0.3
        If d_r <= 0 Then d_r = 0.3
        If d_vuit <= 0 Then d_vuit = 0.5

        'Primero los abacos
        If n_abac > 0 Then
            For s = 1 To n_abac
                ' n_h is the row count before this panel, so a point is checked against earlier
                ' groups but not against points of the same panel.
                n_h = n_n

                'Lee numero de vertices del abaco
                v_col = CInt(v_abac(s, 0, 1))

                xa = v_abac(s, 1, 1)
                ya = v_abac(s, 1, 2)
                za = v_abac(s, 1, 3)


                ' Each pass adds the start of side j - 1 to j and its interior points, but never
                ' its end. A closed outline whose last vertex repeats the first therefore gets
                ' each corner once.
                For j = 2 To v_col

                    If doble_nod(n_h, vertices, xa, ya, za) = False Then
                        n_n = n_n + 1
                        vertices(n_n, 1) = xa
                        vertices(n_n, 2) = ya
                        vertices(n_n, 3) = za
                    End If

                    xb = v_abac(s, j, 1)
                    yb = v_abac(s, j, 2)
                    zb = v_abac(s, j, 3)

                    difa(1) = xb - xa
                    difa(2) = yb - ya
                    difa(3) = zb - za
                    larg = modul(difa)

                    ' Panel sides use 0.7 * d_a. A side of 150 scaled units with d_a 0.3 gives
                    ' Round(1.5 / 0.21) = 7 pieces and 6 interior points.
                    deco = Math.Round(larg * 0.01 / (0.7 * d_a))

                    If deco > 1 Then

                        uf = (xb - xa) / deco
                        vf = (yb - ya) / deco
                        wf = (zb - za) / deco

                        ' dxf is only a counter running from 1 to deco - 1, adding one interior
                        ' point per step.
                        For dxf = 1 To deco - 1

                            xb = xa + uf
                            yb = ya + vf
                            zb = za + wf

                            If doble_nod(n_h, vertices, xb, yb, zb) = False Then
                                n_n = n_n + 1
                                vertices(n_n, 1) = xb
                                vertices(n_n, 2) = yb
                                vertices(n_n, 3) = zb
                            End If
                            xa = xb
                            ya = yb
                            za = zb

                        Next

                    End If

                    ' The next side restarts from the stored vertex rather than from the last
                    ' accumulated point, so rounding error does not build up.
                    xa = v_abac(s, j, 1)
                    ya = v_abac(s, j, 2)
                    za = v_abac(s, j, 3)

                Next
            Next
        End If

        ' Outline points are checked against everything added before the outline, which includes
        ' drop panel seeds and, from re_mallado, the fill points.
        n_h = n_n
        'Ahora las aperturas...
        v_fil = CInt(v_entorn(0, 1))
        j_old = 0

        xa = v_entorn(1, 1)
        ya = v_entorn(1, 2)
        za = v_entorn(1, 3)

        For j = 2 To v_fil

            If doble_nod(n_h, vertices, xa, ya, za) = False Then
                n_n = n_n + 1
                j_old = j_old + 1
                vertices(n_n, 1) = xa
                vertices(n_n, 2) = ya
                vertices(n_n, 3) = za
            End If

            xb = v_entorn(j, 1)
            yb = v_entorn(j, 2)
            zb = v_entorn(j, 3)

            difa(1) = xb - xa
            difa(2) = yb - ya
            difa(3) = zb - za
            larg = modul(difa)

            ' A side of 250 scaled units with d_c 0.5 gives Round(2.5 / 0.5) = 5 pieces, so 4
            ' points 50 units apart between the corners. A deco of 1 or less adds no interior
            ' point.
            deco = Math.Round(larg * 0.01 / (d_c))

            If deco > 1 Then
                uf = (xb - xa) / deco
                vf = (yb - ya) / deco
                wf = (zb - za) / deco

                For dxf = 1 To deco - 1

                    xb = xa + uf
                    yb = ya + vf
                    zb = za + wf

                    If doble_nod(n_h, vertices, xb, yb, zb) = False Then

                        n_n = n_n + 1
                        j_old = j_old + 1
                        vertices(n_n, 1) = xb
                        vertices(n_n, 2) = yb
                        vertices(n_n, 3) = zb

                    End If
                    xa = xb
                    ya = yb
                    za = zb

                Next

            End If
            xa = v_entorn(j, 1)
            ya = v_entorn(j, 2)
            za = v_entorn(j, 3)

        Next

        'Anyade los nudos interiores
        If n_nodi > 0 Then
            n_h = n_n
            For i_v = 1 To n_nodi

                xa = v_nodi(i_v, 1)
                ya = v_nodi(i_v, 2)
                za = v_nodi(i_v, 3)
                If doble_nod(n_h, vertices, xa, ya, za) = False Then
                    n_n = n_n + 1
                    vertices(n_n, 1) = v_nodi(i_v, 1)
                    vertices(n_n, 2) = v_nodi(i_v, 2)
                    vertices(n_n, 3) = v_nodi(i_v, 3)
                End If
            Next
        End If

        'Ahora los huecos...
        If n_vuit > 0 Then
            ' All holes are checked against the rows present before the first hole. z_vuit records
            ' each hole's kept points and their count.
            n_h = n_n
            For s = 1 To n_vuit
                v_col = CInt(v_vuit(s, 0, 1))

                xa = v_vuit(s, 1, 1)
                ya = v_vuit(s, 1, 2)
                za = v_vuit(s, 1, 3)

                j_old = 0

                For j = 2 To v_col

                    If doble_nod(n_h, vertices, xa, ya, za) = False Then
                        n_n = n_n + 1
                        j_old = j_old + 1
                        vertices(n_n, 1) = xa
                        vertices(n_n, 2) = ya
                        vertices(n_n, 3) = za
                        z_vuit(s, j_old, 1) = xa
                        z_vuit(s, j_old, 2) = ya
                        z_vuit(s, j_old, 3) = za
                    End If

                    xb = v_vuit(s, j, 1)
                    yb = v_vuit(s, j, 2)
                    zb = v_vuit(s, j, 3)

                    difa(1) = xb - xa
                    difa(2) = yb - ya
                    difa(3) = zb - za
                    larg = modul(difa)

                    ' Hole sides use the fifth argument as their spacing.
                    deco = Math.Round(larg * 0.01 / (d_vuit))

                    If deco > 1 Then

                        uf = (xb - xa) / deco
                        vf = (yb - ya) / deco
                        wf = (zb - za) / deco

                        For dxf = 1 To deco - 1

                            xb = xa + uf
                            yb = ya + vf
                            zb = za + wf

                            If doble_nod(n_h, vertices, xb, yb, zb) = False Then
                                n_n = n_n + 1
                                j_old = j_old + 1
                                vertices(n_n, 1) = xb
                                vertices(n_n, 2) = yb
                                vertices(n_n, 3) = zb
                                z_vuit(s, j_old, 1) = xb
                                z_vuit(s, j_old, 2) = yb
                                z_vuit(s, j_old, 3) = zb
                            End If
                            xa = xb
                            ya = yb
                            za = zb

                        Next

                    End If
                    xa = v_vuit(s, j, 1)
                    ya = v_vuit(s, j, 2)
                    za = v_vuit(s, j, 3)

                Next

                z_vuit(s, 0, 0) = j_old

            Next

        End If

        If n_vig > 0 Then
            For s = 1 To n_vig

                'Siempre reserva un vertices al princpio para doblar un vertice

                h = n_n
                ' A positive per-beam spacing replaces d_c.
                aB = v_vig(s, 0, 0)
                If aB <= 0 Then aB = d_c
                v_col = CInt(v_vig(s, 0, 1))

                xa = v_vig(s, 1, 1)
                ya = v_vig(s, 1, 2)
                za = v_vig(s, 1, 3)

                ' z_vig records every point of the beam polyline, including points doble_nod
                ' rejected, with the count in (s, 0, 0).
                j_old = 1
                z_vig(s, j_old, 1) = xa
                z_vig(s, j_old, 2) = ya
                z_vig(s, j_old, 3) = za

                For j = 2 To v_col

                    If doble_nod(h, vertices, xa, ya, za) = False Then
                        n_n = n_n + 1
                        vertices(n_n, 1) = xa
                        vertices(n_n, 2) = ya
                        vertices(n_n, 3) = za
                    End If

                    xb = v_vig(s, j, 1)
                    yb = v_vig(s, j, 2)
                    zb = v_vig(s, j, 3)

                    difa(1) = xb - xa
                    difa(2) = yb - ya
                    difa(3) = zb - za
                    larg = modul(difa)

                    deco = Math.Round(larg * 0.01 / (aB))

                    If deco > 1 Then

                        uf = (xb - xa) / deco
                        vf = (yb - ya) / deco
                        wf = (zb - za) / deco

                        For dxf = 1 To deco - 1

                            xb = xa + uf
                            yb = ya + vf
                            zb = za + wf

                            If doble_nod(h, vertices, xb, yb, zb) = False Then
                                n_n = n_n + 1
                                vertices(n_n, 1) = xb
                                vertices(n_n, 2) = yb
                                vertices(n_n, 3) = zb
                            End If
                            j_old = j_old + 1
                            z_vig(s, j_old, 1) = xb
                            z_vig(s, j_old, 2) = yb
                            z_vig(s, j_old, 3) = zb
                            xa = xb
                            ya = yb
                            za = zb

                        Next

                    End If
                    xa = v_vig(s, j, 1)
                    ya = v_vig(s, j, 2)
                    za = v_vig(s, j, 3)
                    j_old = j_old + 1
                    z_vig(s, j_old, 1) = xa
                    z_vig(s, j_old, 2) = ya
                    z_vig(s, j_old, 3) = za

                Next

                ' Unlike the outline and holes, a beam's last vertex is added after the loop.
                If doble_nod(h, vertices, xa, ya, za) = False Then
                    n_n = n_n + 1
                    vertices(n_n, 1) = xa
                    vertices(n_n, 2) = ya
                    vertices(n_n, 3) = za
                End If
                'Almacena el numero de vertices del nervio
                z_vig(s, 0, 0) = j_old


            Next

        End If
        vertices(0, 1) = n_n
        Array.Clear(difa, 0, difa.Length)

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Function Triangulate(ByRef nvert As Integer) As Long

        ' edges can hold up to maxsize candidate edges for each inserted point, three for every
        ' triangle removed.
        Const maxsize As Integer = 900000
        Dim inlist(MaxTriangles) As Boolean 'était Integer dans le C original
        Dim i, j, k, kj, trivert As Long
        Dim xmin, xmax, ymin, ymax, xc, yc As Single
        Dim dmax, ABx, ABy As Double
        Dim xcirc, ycirc, drsqr As Double
        Dim edges(2, maxsize) As Long 'était Integer dans le C original
        Dim inside As Boolean
        ReDim Triangle(MaxTriangles)

        'Determine the size of the enclosing structure
        xmin = Vertex(1).X
        xmax = xmin
        ymin = Vertex(1).Y
        ymax = ymin
        For i = 2 To nvert
            If Vertex(i).X < xmin Then xmin = Vertex(i).X
            If Vertex(i).X > xmax Then xmax = Vertex(i).X
            If Vertex(i).Y < ymin Then ymin = Vertex(i).Y
            If Vertex(i).Y > ymax Then ymax = Vertex(i).Y
        Next

        ABx = xmax - xmin
        ABy = ymax - ymin
        If ABx > ABy Then
            dmax = ABx
        Else
            dmax = ABy
        End If
        xc = (xmax + xmin) * 0.5
        yc = (ymax + ymin) * 0.5

        'The triangle will be the one that fits the outer square !!!
        Vertex(nvert + 1).X = xc - 2 * dmax
        Vertex(nvert + 1).Y = yc - dmax
        Vertex(nvert + 2).X = xc
        Vertex(nvert + 2).Y = yc + 2 * dmax
        Vertex(nvert + 3).X = xc + 2 * dmax
        Vertex(nvert + 3).Y = yc - dmax
        Triangle(1).vv0 = nvert + 1
        Triangle(1).vv1 = nvert + 2
        Triangle(1).vv2 = nvert + 3
        inlist(1) = False
        k = 1
        ' Incremental insertion. Every triangle whose circumcircle holds the new point is removed,
        ' and its three sides are queued in edges.
        For i = 1 To nvert
            'Send one vertex in input at a time
            trivert = 0
            j = 0
            Do
                j = j + 1
                If Not inlist(j) Then
                    inside = InCircle(Vertex(i).X, Vertex(i).Y,
                        Vertex(Triangle(j).vv0).X, Vertex(Triangle(j).vv0).Y,
                        Vertex(Triangle(j).vv1).X, Vertex(Triangle(j).vv1).Y,
                        Vertex(Triangle(j).vv2).X, Vertex(Triangle(j).vv2).Y,
                        xcirc, ycirc, drsqr)
                    'If the point is inside the circumcircle go on with it
                    If inside Then
                        'Accept the triangle sides as edges
                        edges(1, trivert + 1) = Triangle(j).vv0
                        edges(2, trivert + 1) = Triangle(j).vv1
                        edges(1, trivert + 2) = Triangle(j).vv1
                        edges(2, trivert + 2) = Triangle(j).vv2
                        edges(1, trivert + 3) = Triangle(j).vv2
                        edges(2, trivert + 3) = Triangle(j).vv0
                        trivert = trivert + 3
                        'Remove old triangle, this code first copies the last triangle
                        'in the list onto the current one (unless they are the same
                        'triangle) and then decrements the triangle count.
                        Triangle(j).vv0 = Triangle(k).vv0
                        Triangle(j).vv1 = Triangle(k).vv1
                        Triangle(j).vv2 = Triangle(k).vv2
                        inlist(j) = inlist(k)
                        j = j - 1
                        k = k - 1
                    End If
                End If
            Loop Until j >= k

            'We now have a hole in the triangle.  Each triangle we delete will have left
            'three unconnected edges (with two common vertexs).  This code will find the
            'edge which is only listed once in the edge list.  This edge is unique to the
            'triangle which has been deleted.  A new triangle is constructed by ensuring
            'that the new triangle has the vertice in the same order as the old one did
            'and that the common vertice is the vertice being entered.
            For j = 1 To trivert - 1
                ' A side shared by two removed triangles appears twice, in opposite directions,
                ' and both copies are zeroed. This works because no point has index 0, and what
                ' remains is the boundary of the cavity.
                If edges(1, j) <> 0 And edges(2, j) <> 0 Then
                    For kj = j + 1 To trivert
                        If ((edges(1, kj) <> 0) And (edges(2, kj) <> 0)) Then
                            If ((edges(1, j) = edges(2, kj))) Then
                                If ((edges(2, j) = edges(1, kj))) Then
                                    edges(1, j) = 0
                                    edges(2, j) = 0
                                    edges(1, kj) = 0
                                    edges(2, kj) = 0
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' Each remaining side together with the new point forms a new triangle, appended after
            ' k.
            For j = 1 To trivert
                If (((edges(1, j) <> 0) And (edges(2, j) <> 0))) Then
                    'Generate a new tri
                    k = k + 1
                    Triangle(k).vv0 = edges(1, j)
                    Triangle(k).vv1 = edges(2, j)
                    Triangle(k).vv2 = i
                    inlist(k) = False
                End If
            Next j
        Next
        'Remove triangles with mention to the enclosing structure vertex
        i = 0
        ' Drops every triangle that uses an enclosing corner, with the same swap-with-last step. k
        ' is then the final count.
        Do
            i = i + 1
            If (Triangle(i).vv0 > nvert Or Triangle(i).vv1 > nvert Or Triangle(i).vv2 > nvert) Then
                Triangle(i).vv0 = Triangle(k).vv0
                Triangle(i).vv1 = Triangle(k).vv1
                Triangle(i).vv2 = Triangle(k).vv2
                i = i - 1
                k = k - 1
            End If
        Loop While i < k

        Return k

    End Function
    '*******************************************************************
    '*******************************************************************
    Private Sub tipo_triang_G(ByVal ntr As Integer, ByRef tria() As Integer)


        Dim xc, yc As Double
        Dim vent() As Vector3D
        Dim i, n_e, i_ab, i_v, mm As Integer
        Dim burda_bool As Boolean

        ' The outline goes into a 0-based array of n_e points and is tested with nv = n_e - 1
        ' sides.
        n_e = CInt(v_entorn(0, 1))
        ReDim vent(n_e - 1)

        For i = 1 To n_e
            mm = i - 1
            vent(mm).X = v_entorn(i, 1)
            vent(mm).Y = v_entorn(i, 2)
            vent(mm).Z = v_entorn(i, 3)
        Next

        For i = 1 To ntr
            ' Every triangle starts at -1. A triangle whose centroid lies inside the outline
            ' becomes 0 and adds one to tria(0).
            tria(i) = -1


            xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
            yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)


            If dins_fora(xc, yc, vent, n_e - 1, 1.0, burda_bool) = True Then
                tria(i) = 0
                tria(0) = tria(0) + 1
            End If

        Next

        'AquI comprueba si hay triangulos asignados a otros tipos
        If n_abac > 0 Then
            ' Drop panel i_ab gives code i_ab, which overrides 0. Only X and Y of each panel point
            ' are loaded, because dins_fora reads only those.
            For i_ab = 1 To n_abac

                'Define el contorno del agujero a tratar
                n_e = CInt(v_abac(i_ab, 0, 1) - 1)
                ReDim vent(n_e)

                For i = 1 To n_e + 1
                    mm = i - 1
                    vent(mm).X = v_abac(i_ab, i, 1)
                    vent(mm).Y = v_abac(i_ab, i, 2)

                Next

                'Busca los triangulos que caen fuera de el contorno
                For i = 1 To ntr

                    xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
                    yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)

                    If dins_fora(xc, yc, vent, n_e, 1.0, burda_bool) = True Then
                        tria(i) = i_ab
                    End If
                Next
            Next
        End If

        'Busca los triangulos que caen fuera de cada recinto
        If n_vuit > 0 Then
            ' A triangle whose centroid lies inside a hole goes back to -1, and tria(0) is lowered
            ' by one.
            For i_ab = 1 To n_vuit

                'Define el contorno del agujero a tratar
                n_e = CInt(v_vuit(i_ab, 0, 1) - 1)
                ReDim vent(n_e)
                For i = 1 To n_e + 1
                    mm = i - 1
                    vent(mm).X = v_vuit(i_ab, i, 1)
                    vent(mm).Y = v_vuit(i_ab, i, 2)

                Next

                'Busca los triangulos que caen fuera de el contorno
                For i = 1 To ntr

                    xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
                    yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)

                    If dins_fora(xc, yc, vent, n_e, 1.0, burda_bool) = True Then
                        tria(i) = -1
                        tria(0) = tria(0) - 1
                    End If
                Next
            Next
        End If

        vent = Nothing

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub tipo_triang(ByRef ntr As Integer, ByRef tria() As Integer)

        Dim xc, yc As Double
        Dim vent(,) As Double
        Dim i, n_e, i_ab, i_v, mm, tipo_ab As Integer
        Dim burda_bool As Boolean

        ' Uses the table form of dins_fora, which reads the point count from row 0 of v_entorn.
        For i = 1 To ntr

            xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
            yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)


            'Asigna el tipo zona
            'tria() = 1 (Zona) y 0 (Parche)
            If dins_fora(xc, yc, v_entorn, burda_bool) = True Then
                tria(i) = 1
                tria(0) = tria(0) + 1
            End If

        Next

        'AquI comprueba si hay triangulos asignados a otros tipos
        If n_abac > 0 Then
            For i_ab = 1 To n_abac

                'Tipo de abaco
                tipo_ab = CInt(v_abac(i_ab, 0, 0))

                'Define el contorno del agujero a tratar
                n_e = CInt(v_abac(i_ab, 0, 1))
                ' Row 0 is copied as well because its column 1 holds the count dins_fora needs.
                ReDim vent(n_e, 2)

                For i = 0 To n_e
                    vent(i, 1) = v_abac(i_ab, i, 1)
                    vent(i, 2) = v_abac(i_ab, i, 2)
                Next

                'Busca los triangulos que caen fuera de el contorno
                For i = 1 To ntr

                    xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
                    yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)


                    If dins_fora(xc, yc, vent, burda_bool) = True Then
                        ' Panel triangles take 20000 plus the panel type, overriding 1. tria(0) is
                        ' not changed for them.
                        tria(i) = 20000 + tipo_ab

                    End If
                Next
            Next
        End If

        'Busca los triangulos que caen fuera de cada recinto
        If n_vuit > 0 Then

            For i_ab = 1 To n_vuit
                n_e = CInt(v_vuit(i_ab, 0, 1))
                ReDim vent(n_e, 2)

                For i = 0 To n_e
                    vent(i, 1) = v_vuit(i_ab, i, 1)
                    vent(i, 2) = v_vuit(i_ab, i, 2)
                Next

                For i = 1 To ntr

                    xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
                    yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)

                    If dins_fora(xc, yc, vent, burda_bool) = True Then
                        ' Hole triangles are set to 0, which escriu skips, and the count is
                        ' lowered by one.
                        tria(i) = 0
                        tria(0) = tria(0) - 1

                    End If
                Next
            Next
        End If

        vent = Nothing

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub refina_nods(ByVal ntr As Integer, ByVal tria() As Integer)

        ' Neighbour table. Column 0 holds how many distinct neighbours a point has, and columns
        ' 1..500 hold their indices. The rows match the size re_mallado gives vertices.
        Dim vertices_malla(90000, 500) As Int64
        Dim i_i, j, kk, tr, n_a, n_t, i_b, i_c, i_fr, va, vb, vc, i_nuda, nuda, n_i, nb1, nb2 As Integer
        Dim r_c, r_r, lr_c, lr_r, nf_c, nf_r As Integer, vad As Boolean
        Dim bc As Integer
        Dim xb, yb, xc, yc As Single
        Dim uu, vv, ww, sa, a0, d0, lu, lv1, lv2, dr1, dr2 As Double

        'Comprueba los nodos...
        For tr = 1 To ntr

            ' Only triangles with a code above -1 count. In the detailed mode every code is at
            ' least 0, so every triangle is used.
            If tria(tr) > -1 Then
                va = Triangle(tr).vv0
                vb = Triangle(tr).vv1
                vc = Triangle(tr).vv2
                ' Neighbours are recorded only for points whose flag in column 0 of vertices is
                ' set, that is, omple_tria's fill points. Edge seeds keep their positions.
                If vertices(va, 0) > 0.0 Then
                    If vertices_malla(va, 0) = 0 Then
                        vertices_malla(va, 1) = vb
                        vertices_malla(va, 2) = vc
                        vertices_malla(va, 0) = 2
                    Else
                        ' Each other corner is added unless it is already listed. A zero marks a
                        ' corner that was found.
                        nb1 = vb
                        nb2 = vc
                        For i_nuda = 1 To vertices_malla(va, 0)
                            If vertices_malla(va, i_nuda) = nb1 Then nb1 = 0
                            If vertices_malla(va, i_nuda) = nb2 Then nb2 = 0
                        Next
                        If nb1 > 0 Then
                            vertices_malla(va, 0) = vertices_malla(va, 0) + 1
                            vertices_malla(va, vertices_malla(va, 0)) = nb1
                        End If
                        If nb2 > 0 Then
                            vertices_malla(va, 0) = vertices_malla(va, 0) + 1
                            vertices_malla(va, vertices_malla(va, 0)) = nb2
                        End If
                    End If
                End If
                If vertices(vb, 0) > 0.0 Then
                    If vertices_malla(vb, 0) = 0 Then
                        vertices_malla(vb, 1) = va
                        vertices_malla(vb, 2) = vc
                        vertices_malla(vb, 0) = 2
                    Else
                        nb1 = va
                        nb2 = vc
                        For i_nuda = 1 To vertices_malla(vb, 0)
                            If vertices_malla(vb, i_nuda) = nb1 Then nb1 = 0
                            If vertices_malla(vb, i_nuda) = nb2 Then nb2 = 0
                        Next
                        If nb1 > 0 Then
                            vertices_malla(vb, 0) = vertices_malla(vb, 0) + 1
                            vertices_malla(vb, vertices_malla(vb, 0)) = nb1
                        End If
                        If nb2 > 0 Then
                            vertices_malla(vb, 0) = vertices_malla(vb, 0) + 1
                            vertices_malla(vb, vertices_malla(vb, 0)) = nb2
                        End If
                    End If
                End If
                If vertices(vc, 0) > 0.0 Then
                    If vertices_malla(vc, 0) = 0 Then
                        vertices_malla(vc, 1) = va
                        vertices_malla(vc, 2) = vb
                        vertices_malla(vc, 0) = 2
                    Else
                        nb1 = va
                        nb2 = vb
                        For i_nuda = 1 To vertices_malla(vc, 0)
                            If vertices_malla(vc, i_nuda) = nb1 Then nb1 = 0
                            If vertices_malla(vc, i_nuda) = nb2 Then nb2 = 0
                        Next
                        If nb1 > 0 Then
                            vertices_malla(vc, 0) = vertices_malla(vc, 0) + 1
                            vertices_malla(vc, vertices_malla(vc, 0)) = nb1
                        End If
                        If nb2 > 0 Then
                            vertices_malla(vc, 0) = vertices_malla(vc, 0) + 1
                            vertices_malla(vc, vertices_malla(vc, 0)) = nb2
                        End If
                    End If
                End If
            End If
        Next

        ' Three passes of Laplacian smoothing. Each fill point moves to the average of its
        ' neighbours, and points moved earlier in a pass are used at once. A point with neighbours
        ' (0, 0), (2, 0) and (1, 2) moves to (1, 0.667).
        For kk = 1 To 3
            'Calcula los promedios...
            For j = 1 To vertices(0, 1)
                If vertices(j, 0) = 1.0! Then
                    If vertices_malla(j, 0) > 0 Then
                        xb = 0
                        yb = 0
                        xc = 0
                        For bc = 1 To vertices_malla(j, 0)
                            n_i = vertices_malla(j, bc)
                            xb = xb + Vertex(n_i).X
                            yb = yb + Vertex(n_i).Y
                            xc = xc + Vertex(n_i).Z
                        Next
                        Vertex(j).X = xb / vertices_malla(j, 0)
                        Vertex(j).Y = yb / vertices_malla(j, 0)
                        Vertex(j).Z = xc / vertices_malla(j, 0)
                    End If
                End If
            Next
        Next

        Erase vertices_malla


    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub omple_tria(ByVal t_m As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal z2 As Single, ByVal x3 As Single, ByVal y3 As Single, ByVal z3 As Single, ByRef n_n As Integer)


        Dim t, v, xs, ys, zs, xf, yf, zf, dax, day, difa(3), difb(3), difc(3), vecp(3), vecs(3), largo As Double
        Dim vecf(3), dxs, dys, dzs, dxf, dyf, dzf, daz, uu, vv, ww As Double
        Dim interes, separ, cap, columna, bc, s As Integer

        ' Side lengths: difc(1) = |P1P3|, difc(2) = |P2P3| and difc(3) = |P1P2|.
        difa(1) = x2 - x1
        difa(2) = y2 - y1
        difa(3) = z2 - z1
        largo = modul(difa)
        difa(1) = x3 - x1
        difa(2) = y3 - y1
        difa(3) = z3 - z1
        difb(1) = x3 - x2
        difb(2) = y3 - y2
        difb(3) = z3 - z2
        difc(1) = modul(difa)
        difc(2) = modul(difb)
        difc(3) = largo

        ' The apex vecp is the corner opposite the strictly shortest side, with vecs and vecf the
        ' other two corners. Afterwards difc(1) and difc(2) hold the two sides that meet at the
        ' apex. On a tie, the last branch takes P1 as the apex.
        If difc(3) < difc(1) And difc(3) < difc(2) Then
            vecp(1) = x3
            vecp(2) = y3
            vecp(3) = z3
            vecs(1) = x1
            vecs(2) = y1
            vecs(3) = z1
            vecf(1) = x2
            vecf(2) = y2
            vecf(3) = z2
        ElseIf difc(1) < difc(3) And difc(1) < difc(2) Then
            vecp(1) = x2
            vecp(2) = y2
            vecp(3) = z2
            vecs(1) = x1
            vecs(2) = y1
            vecs(3) = z1
            vecf(1) = x3
            vecf(2) = y3
            vecf(3) = z3
            difc(1) = difc(3)
        Else
            vecp(1) = x1
            vecp(2) = y1
            vecp(3) = z1
            vecs(1) = x3
            vecs(2) = y3
            vecs(3) = z3
            vecf(1) = x2
            vecf(2) = y2
            vecf(3) = z2
            difc(2) = difc(3)
        End If

        ' largo is the mean length of the two sides at the apex, and separ is how many fill
        ' spacings fit in it. t_m is in file units, hence the factor 100.
        largo = 0.5 * (difc(1) + difc(2))

        separ = CInt((largo / (t_m * 100)))
        cap = n_n

        ' With more than two rows, the rows start 0.7 steps from the apex and advance by side /
        ' (separ - 0.8). For separ = 3, the rows sit at 0.32 and 0.77 of each side.
        If separ > 2 Then

            dxs = (vecs(1) - vecp(1)) / (separ - 0.8)
            dys = (vecs(2) - vecp(2)) / (separ - 0.8)
            dzs = (vecs(3) - vecp(3)) / (separ - 0.8)
            dxf = (vecf(1) - vecp(1)) / (separ - 0.8)
            dyf = (vecf(2) - vecp(2)) / (separ - 0.8)
            dzf = (vecf(3) - vecp(3)) / (separ - 0.8)

            xs = vecp(1) + 0.7 * dxs
            ys = vecp(2) + 0.7 * dys
            zs = vecp(3) + 0.7 * dzs

            xf = vecp(1) + 0.7 * dxf
            yf = vecp(2) + 0.7 * dyf
            zf = vecp(3) + 0.7 * dzf

            For s = 1 To separ - 1

                difa(1) = xf - xs
                difa(2) = yf - ys
                difa(3) = zf - zs
                largo = modul(difa) 'Calcula el modulo

                ' Each row between the two sides gets columna = CInt(1 + length / spacing) points,
                ' at the middles of equal pieces. A row with two or fewer gets only its midpoint.
                columna = CInt((1 + largo * 0.01 / t_m))
                If columna > 2 Then
                    dax = (xf - xs) / columna
                    day = (yf - ys) / columna
                    daz = (zf - zs) / columna
                    uu = xs + 0.5 * dax
                    vv = ys + 0.5 * day
                    ww = zs + 0.5 * daz

                    For bc = 1 To columna
                        ' cap, the count on entry, means each point is checked against points from
                        ' earlier triangles, not against this triangle's own points.
                        If doble_nod(cap, vertices, uu, vv, ww) = False Then
                            n_n = n_n + 1
                            vertices(n_n, 1) = uu
                            vertices(n_n, 2) = vv
                            vertices(n_n, 3) = ww
                            ' Flag 1.0 marks a fill point that refina_nods may move.
                            vertices(n_n, 0) = 1.0
                        End If
                        uu = uu + dax
                        vv = vv + day
                        ww = ww + daz

                    Next
                Else
                    uu = 0.5 * (xs + xf)
                    vv = 0.5 * (ys + yf)
                    ww = 0.5 * (zs + zf)
                    If doble_nod(cap, vertices, uu, vv, ww) = False Then
                        n_n = n_n + 1
                        vertices(n_n, 1) = uu
                        vertices(n_n, 2) = vv
                        vertices(n_n, 3) = ww
                        vertices(n_n, 0) = 1.0
                    End If
                End If
                xs = xs + dxs
                ys = ys + dys
                zs = zs + dzs
                xf = xf + dxf
                yf = yf + dyf
                zf = zf + dzf

            Next
            vertices(0, 1) = n_n

        Else

            ' A triangle with separ 2 gets one point at its centroid. With separ 1 or less it gets
            ' none.
            If separ > 1 Then
                uu = 0.3333333 * (x1 + x2 + x3)
                vv = 0.3333333 * (y1 + y2 + y3)
                ww = 0.3333333 * (z1 + z2 + z3)

                If doble_nod(cap, vertices, uu, vv, ww) = False Then
                    n_n = n_n + 1
                    vertices(n_n, 1) = uu
                    vertices(n_n, 2) = vv
                    vertices(n_n, 3) = ww
                    vertices(n_n, 0) = 1.0
                End If
                vertices(0, 1) = n_n
            End If
        End If

        Array.Clear(vecp, 0, vecp.Length)
        Array.Clear(vecs, 0, vecs.Length)
        Array.Clear(vecf, 0, vecf.Length)
        Array.Clear(difa, 0, difa.Length)

    End Sub
    '*******************************************************************
    '*******************************************************************
    Private Sub re_mallado(ByRef ntr As Integer)

        Dim i_n As Double, larg As Double, burda_bool As Boolean
        Dim vent() As Vector3D, tria() As Integer
        Dim i, j, n_e, i_ab, i_v, i_fi, i_c, mm, v_c As Integer
        Dim xc, yc, d_e As Double
        Dim x1, y1, z1, x2, y2, z2, x3, y3, z3 As Double
        ' tria is local: 1 marks a coarse triangle inside the outline, 2 one inside a drop panel,
        ' and 0 the rest, which get no fill.
        ReDim tria(ntr)

        'Define el entorno a tratar
        n_e = CInt(v_entorn(0, 1))
        ReDim vent(n_e - 1)

        For i = 1 To n_e
            mm = i - 1
            vent(mm).X = v_entorn(i, 1)
            vent(mm).Y = v_entorn(i, 2)
            vent(mm).Z = v_entorn(i, 3)
        Next

        ' Fill spacing is d_r for the zone and d_a for drop panels, with 0.15 and 0.11 used when
        ' they are 0.
        i_n = d_a
        larg = d_r 'grueso
        For i = 1 To ntr
            xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
            yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)
            If dins_fora(xc, yc, vent, n_e - 1, 1.0, burda_bool) = True Then
                tria(i) = 1
                tria(0) = tria(0) + 1
            End If
        Next

        'AquI comprueba si hay triangulos asignados a otros tipos
        If n_abac > 0 Then

            For i_ab = 1 To n_abac

                'Define el contorno del agujero a tratar
                n_e = CInt(v_abac(i_ab, 0, 1) - 1)


                ReDim vent(n_e)

                For i = 1 To n_e + 1
                    mm = i - 1

                    vent(mm).X = v_abac(i_ab, i, 1)
                    vent(mm).Y = v_abac(i_ab, i, 2)

                Next

                'Busca los triangulos que caen fuera de el contorno
                For i = 1 To ntr

                    xc = 0.3333333333333 * (Vertex(Triangle(i).vv0).X + Vertex(Triangle(i).vv1).X + Vertex(Triangle(i).vv2).X)
                    yc = 0.3333333333333 * (Vertex(Triangle(i).vv0).Y + Vertex(Triangle(i).vv1).Y + Vertex(Triangle(i).vv2).Y)

                    If dins_fora(xc, yc, vent, n_e, 1.0, burda_bool) = True Then
                        tria(i) = 2
                        tria(0) = tria(0) + 1
                    End If
                Next
            Next
        End If

        ' v_c counts fill points. vertices is cleared next, and the fill points are stored first,
        ' from row 1.
        v_c = 0

        'VALOR CONSTANTE EN TODAS LAS FACES...
        ReDim vertices(90000, 3)

        For j = 1 To ntr
            x1 = Vertex(Triangle(j).vv0).X
            y1 = Vertex(Triangle(j).vv0).Y
            z1 = Vertex(Triangle(j).vv0).Z
            x2 = Vertex(Triangle(j).vv1).X
            y2 = Vertex(Triangle(j).vv1).Y
            z2 = Vertex(Triangle(j).vv1).Z
            x3 = Vertex(Triangle(j).vv2).X
            y3 = Vertex(Triangle(j).vv2).Y
            z3 = Vertex(Triangle(j).vv2).Z
            Select Case tria(j)
                Case 1
                    If larg = 0.0 Then larg = 0.15
                    omple_tria(larg, x1, y1, z1, x2, y2, z2, x3, y3, z3, v_c)
                Case 2
                    If i_n = 0.0 Then i_n = 0.11
                    omple_tria(i_n, x1, y1, z1, x2, y2, z2, x3, y3, z3, v_c)
            End Select

        Next

        ' Edge seeds are appended after the fill points. doble_nod drops any that fall within
        ' ent_min of a fill point already there.
        omple_nod(v_c, d_c, d_a, d_r, d_h)

        Erase tria
        ' Triangle is cleared and Vertex reloaded from vertices, so Vertex indices again match the
        ' rows of vertices, which refina_nods relies on.
        ReDim Triangle(MaxTriangles)
        n_e = CInt(vertices(0, 1))
        For i = 1 To n_e - 1
            Vertex(i).X = vertices(i, 1)
            Vertex(i).Y = vertices(i, 2)
            Vertex(i).Z = vertices(i, 3)
        Next

        tpoints = n_e
        xc = vertices(n_e, 1)
        yc = vertices(n_e, 2)
        d_e = vertices(n_e, 3)
        lanza_nodo(xc, yc, d_e)

        vent = Nothing

    End Sub
    '*************************************************************************
    '*** Esta funciOn carga los archivos generales que definen el entorno de ***
    '*** estructuras, muros, aterramientos, hastiales, losas,....  ***
    '*** Se genera un proceso distinto para equilibrar las memorias solo con datos de cabecera ***
    '*************************************************************************
    Private Function lanza_mallas(ByVal numfich As Integer) As Boolean

        Dim malla As d_malla, i, j, nv_1, a1 As Integer

        ' Each array starts with one slot, so the ReDim Preserve calls in busca_internos and
        ' anyade_nuc_a_malla have an array to grow.
        ReDim malla.hueco(0)
        ReDim malla.abac(0)
        ReDim malla.nodos(0)

        'Primeramente determinamos los contornos


        If muros.n_elementos > 0 Then
            ' Only walls are meshed. Each wall becomes one mesh with its own spacings.
            For i = 0 To muros.n_elementos - 1
                ReDim malla.contorn(0)
                ReDim malla.contorn(0).vertex(muros.lista(i).n_vertex - 1)
                malla.contorn(0).capa = muros.lista(i).capa
                malla.contorn(0).tlin = muros.lista(i).tlin

                malla.contorn(0).n_vertex = muros.lista(i).n_vertex
                ' Fields 5 and 6 of the wall's line type, divided by 1000, give d_c and d_r.
                ' "A_B_C_D_500_150" gives 0.5 and 0.15. CDbl follows the current culture's decimal
                ' separator.
                d_c = CDbl(malla.contorn(0).tlin.Split("_")(4)) * 0.001 ' d_vuit.c
                d_r = CDbl(malla.contorn(0).tlin.Split("_")(5)) * 0.001 ' d_vuit.r
                For j = 0 To muros.lista(i).n_vertex - 1
                    malla.contorn(0).vertex(j) = muros.lista(i).vertex(j)
                Next

                ' Counters are reset for each wall, so the arrays are refilled from index 0.
                malla.n_abac = 0
                malla.n_huecos = 0
                malla.n_nodINT = 0

                ' The wall search below always runs. With a single wall it adds nothing, because a
                ' wall never searches itself.
                If huecos.n_elementos > 0 Then
                    busca_internos(muros, i, "HUECOS", malla)
                End If
                If abacos.n_elementos > 0 Then
                    busca_internos(muros, i, "ABACOS", malla)
                End If
                If vigas_pilar.n_elementos > 0 Then
                    busca_internos(muros, i, "VIGAS", malla)
                End If
                busca_internos(muros, i, "MUROS", malla)

                Notificar.Comentarios.AppendText("Generando Zona: " & (i + 1).ToString & vbLf)
                genera_1_malla(numfich, malla)

            Next
        End If
        malla = Nothing

        Return lanza_mallas

    End Function
    '**************************************************************
    '**************************************************************
    Private Sub genera_1_malla(ByVal numfich As Integer, ByVal malla As d_malla)

        ' Meshes one wall as Mallado("Detallado") meshes its zone. The wall's outline, holes, drop
        ' panels and nodes are scaled by 100, as leer_fichero does, and turned into the wall's
        ' plane. Drop panel i of malla.abac gives code i + 1 in tipo_triang_G.
        Dim i As Integer
        Dim tipo_vert() As Int32

        capa_malla = malla.contorn(0).capa
        Tlin_malla = malla.contorn(0).tlin
        n_nodi = malla.n_nodINT
        n_vuit = malla.n_huecos
        n_abac = malla.n_abac
        ' Beams reach this mesh only as interior nodes found by busca_internos, so n_vig is 0 and
        ' no beam table is used.
        n_vig = 0

        ReDim v_entorn(malla.contorn(0).n_vertex, 3)
        v_entorn(0, 1) = malla.contorn(0).n_vertex
        For i = 1 To malla.contorn(0).n_vertex
            v_entorn(i, 1) = malla.contorn(0).vertex(i - 1).X * 100
            v_entorn(i, 2) = malla.contorn(0).vertex(i - 1).Y * 100
            v_entorn(i, 3) = malla.contorn(0).vertex(i - 1).Z * 100
        Next
        ReDim v_nodi(n_nodi, 3)
        For i = 1 To n_nodi
            v_nodi(i, 1) = malla.nodos(i - 1).X * 100
            v_nodi(i, 2) = malla.nodos(i - 1).Y * 100
            v_nodi(i, 3) = malla.nodos(i - 1).Z * 100
        Next
        carga_lista(v_vuit, malla.hueco, n_vuit)
        carga_lista(v_abac, malla.abac, n_abac)

        ' busca_plaxyz(0) takes the plane from the wall outline and rotates v_entorn. The other
        ' tables are rotated after it with the same frame.
        busca_plaxyz(0)
        cambia_v_nodi()
        cambia_v_vuit()
        cambia_v_abac()

        pre_mallado()
        re_mallado(n_triang)
        ReDim tipo_vert(n_triang)
        tipo_triang_G(n_triang, tipo_vert)
        refina_nods(n_triang, tipo_vert)
        escriu_global(numfich, tipo_vert, malla.abac)
        Erase tipo_vert

    End Sub
    '**************************************************************
    '**************************************************************
    Private Sub carga_lista(ByRef v(,,) As Double, ByVal lista() As d_ulista, ByVal n As Integer)

        ' Loads the first n outlines of lista into v as leer_fichero loads holes and drop panels:
        ' the vertex count in (j, 0, 1) and the vertices, scaled by 100, in rows 1..count.
        Dim i, j As Integer

        ' 20000 vertex slots per element. ReDim also clears whatever the table held for the
        ' previous wall.
        ReDim v(n, 20000, 3)
        For j = 1 To n
            v(j, 0, 1) = lista(j - 1).n_vertex
            For i = 1 To lista(j - 1).n_vertex
                v(j, i, 1) = lista(j - 1).vertex(i - 1).X * 100
                v(j, i, 2) = lista(j - 1).vertex(i - 1).Y * 100
                v(j, i, 3) = lista(j - 1).vertex(i - 1).Z * 100
            Next
        Next

    End Sub
    '**************************************************************
    '**************************************************************
    Private Function InCircle(ByRef xp As Single, ByRef yp As Single, ByRef x1 As Single, ByRef y1 As Single, ByRef x2 As Single, ByRef y2 As Single, ByRef x3 As Single, ByRef y3 As Single, ByRef xc As Single, ByRef yc As Single, ByRef r As Single) As Boolean

        Dim m1, m2, rsqr, mx1, mx2, my1, my2 As Double, dx, dy, drsqr As Double, repeated As Double = 1.0E-03

        ' Returns False when all three Y values agree within 0.001, since the bisector slopes
        ' below cannot then give a centre.
        InCircle = False
        If Math.Abs(y1 - y2) < repeated And Math.Abs(y2 - y3) < repeated Then

            'Points are collinear

        Else
            ' If side P1P2 is horizontal, its bisector is the vertical line x = (x1 + x2) / 2, and
            ' the centre lies where the bisector of P2P3 meets it. For (0, 0), (2, 0) and (0, 2)
            ' this gives centre (1, 1) and squared radius 2.
            If Math.Abs(y2 - y1) < repeated Then
                m2 = -(x3 - x2) / (y3 - y2)
                mx2 = (x2 + x3) * 0.5
                my2 = (y2 + y3) * 0.5
                xc = CSng((x2 + x1) * 0.5)
                yc = CSng(m2 * (xc - mx2) + my2)
            ElseIf Math.Abs(y3 - y2) < repeated Then
                m1 = -(x2 - x1) / (y2 - y1)
                mx1 = (x1 + x2) * 0.5
                my1 = (y1 + y2) * 0.5
                xc = CSng((x3 + x2) * 0.5)
                yc = CSng(m1 * (xc - mx1) + my1)
            Else
                ' Otherwise the centre is where the two bisectors, with slopes m1 and m2, meet.
                m1 = -(x2 - x1) / (y2 - y1)
                m2 = -(x3 - x2) / (y3 - y2)
                mx1 = (x1 + x2) * 0.5
                mx2 = (x2 + x3) * 0.5
                my1 = (y1 + y2) * 0.5
                my2 = (y2 + y3) * 0.5
                xc = CSng((m1 * mx1 - m2 * mx2 + my2 - my1) / (m1 - m2))
                yc = CSng(m1 * (xc - mx1) + my1)
            End If

            dx = x2 - xc
            dy = y2 - yc
            drsqr = dx * dx + dy * dy

            ' The radius and the centre are returned through the ByRef arguments r, xc and yc.
            r = CSng(Math.Sqrt(drsqr))

            dx = xp - xc

            dy = yp - yc

            rsqr = dx * dx + dy * dy

            ' Points on the circle count as inside. In the example above, (2, 2) gives 2 <= 2.
            If rsqr <= drsqr Then InCircle = True

        End If

        Return InCircle

    End Function
    '*****************************************************************
    '*****************************************************************
    Private Function WhichSide(ByVal xp As Int64, ByVal yp As Int64, ByVal x1 As Int64, ByVal y1 As Int64, ByVal x2 As Int64, ByVal y2 As Int64) As Integer

        Dim vert As Double

        ' vert is the cross product of P1P2 and P1P. A positive value, P to the left of P1 to P2
        ' with Y up, returns -1, a negative value returns 1, and 0 means collinear.
        vert = (yp - y1) * (x2 - x1) - (y2 - y1) * (xp - x1)

        If vert > 0 Then
            WhichSide = -1
        ElseIf vert = 0 Then
            WhichSide = 0
        Else
            WhichSide = 1
        End If

    End Function
    '**************************************************************
    '**** Calcula si un punto (x,y) esta dentro o fuera de un polI-      **** 
    '**** gono cerrado definido por su perimetro, esta funciOn ****
    '**** es valida para cualquier figura, ya sea cOncavo o cOnvexo. ****
    '**** Las coordenadas estan expresadas en metros o pies ****
    '**** Segun van encontrando la interseccion con el contorno...     ****
    '**** Solo admite PP_GON's (P_LISTAS) abiertas, donde el nOdulo que ****
    '**** se pide no es uno de los primeros que define el contorno ****
    '**** el nUmero de PP_GON's (T_LISTAS) debe ser PAR.     ****
    '***************************************************************
    Private Function dins_fora(ByVal x As Double, ByVal y As Double, ByVal p_l(,) As Double, ByRef edge As Boolean) As Boolean

        Dim i, nv, det, nc As Integer
        Dim u, v, px, py As Double
        Dim cont_vertices, n_contornos As Integer
        Dim avOi(2) As Double, avOs(2) As Double, matriz(2, 2) As Double
        Dim pcOi As Double
        ' matriz turns an offset (u, v) into (v, -u). Component 1 is the Y offset and component 2
        ' the negated X offset.
        matriz(1, 1) = 0.0
        matriz(1, 2) = 1.0
        matriz(2, 1) = -1.0
        matriz(2, 2) = 0.0

        ' The polygon is read from rows 1..nv, with nv taken from row 0 column 1. Sides join
        ' consecutive rows only, so the polygon closes only if its last row repeats its first.
        nv = CInt(p_l(0, 1))
        edge = False
        'Test whether the point is on the edge
        Do

            cont_vertices = 0
            n_contornos = 0
            u = p_l(1, 1) - x
            v = p_l(1, 2) - y
            For nc = 2 To nv
                'Threats the edges as a couple of points p_l(nc-1) and p_l(nc)
                avOi(1) = matriz(1, 1) * u + matriz(1, 2) * v
                avOi(2) = matriz(2, 1) * u + matriz(2, 2) * v
                px = p_l(nc, 1) - x
                py = p_l(nc, 2) - y
                avOs(1) = matriz(1, 1) * px + matriz(1, 2) * py
                avOs(2) = matriz(2, 1) * px + matriz(2, 2) * py
                ' A corner exactly at the test point returns True at once, with edge set.
                If (avOi(1) = 0) And (avOi(2) = 0) Or ((avOs(1) = 0) And (avOs(2) = 0)) Then
                    'El punto coincide con un vertice del contorno
                    cont_vertices = 1
                Else
                    ' A side is counted when its ends lie on opposite sides of the vertical line
                    ' through the point and the crossing lies above the point. pcOi is the Y
                    ' offset at the crossing.
                    If ((avOi(1) <= 0) And (avOs(1) <= 0)) Then
                        'There is no rule.
                    ElseIf Math.Sign(avOi(2)) = Math.Sign(avOs(2)) Then
                        'If they are in the same side...
                    Else
                        'We calculate the intersection point of the edge and the half line.
                        pcOi = avOi(1) + (avOs(1) - avOi(1)) * Math.Abs(avOi(2)) / Math.Abs(avOs(2) - avOi(2))
                        If (pcOi > 0) Then n_contornos = n_contornos + 1
                    End If
                End If
                If cont_vertices = 1 Then
                    edge = True
                    Return True
                End If
                u = px : v = py
            Next
        Loop Until cont_vertices = 0
        Array.Clear(matriz, 0, matriz.Length) : Array.Clear(avOi, 0, avOi.Length) : Array.Clear(avOs, 0, avOs.Length)

        ' An odd number of crossings means inside.
        If (n_contornos Mod 2) > 0 Then
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Tests point (x, y) against the polygon p_l(0..nv) with nv sides, using only X and Y. fesc
    ''' scales the 0.001 tolerance, so 10 gives 0.01.
    ''' </summary>
    Private Function dins_fora(ByVal x As Double, ByVal y As Double, ByRef p_l() As Vector3D, ByVal nv As Integer, ByVal fesc As Double, ByRef edge As Boolean) As Boolean

        Dim i, j, det As Integer
        Dim punto, fin_rayo, ini_lado, fin_lado As Vector3D
        Dim interseccionv As D_intersectan
        Dim n_c As Integer
        Dim dins_out As Boolean = False
        Dim cont_vertices, n_contornos As Integer
        interseccionv.inters_bool = False

        edge = False
        'Test whether the point is on the edge
        For i = 0 To nv - 1
            ' A point within tolerance of any of the first nv points counts as inside, with edge
            ' set, and the ray test is skipped.
            If Math.Abs(p_l(i).X - x) < 0.001 * fesc Then
                If Math.Abs(p_l(i).Y - y) < 0.001 * fesc Then
                    interseccionv.inters_bool = True
                    edge = True
                End If
            End If
        Next
        If interseccionv.inters_bool = True Then dins_out = True

        If dins_out = False Then

            punto.X = x
            punto.Y = y

            ' The ray runs 50000 units straight up from the point.
            fin_rayo.X = x
            fin_rayo.Y = punto.Y + 50000
            Do

                cont_vertices = 0
                n_contornos = 0
                For n_c = 1 To nv
                    'Threats the edges as a couple of points p_l(nc-1) and p_l(nc)
                    ini_lado.X = p_l(n_c - 1).X
                    ini_lado.Y = p_l(n_c - 1).Y
                    fin_lado.X = p_l(n_c).X
                    fin_lado.Y = p_l(n_c).Y
                    interseccionv = Intersectan(punto, fin_rayo, ini_lado, fin_lado)
                    If interseccionv.inters_bool = True Then
                        ' If the ray meets a side at one of its ends, the count restarts with the
                        ' ray's far end moved 50 to the right. This tilts the ray until it misses
                        ' every corner.
                        If Math.Abs(interseccionv.X - ini_lado.X) < 0.001 * fesc And Math.Abs(interseccionv.Y - ini_lado.Y) < 0.001 * fesc Then
                            cont_vertices = 1 : Exit For
                        ElseIf Math.Abs(interseccionv.X - fin_lado.X) < 0.001 * fesc And Math.Abs(interseccionv.Y - fin_lado.Y) < 0.001 * fesc Then
                            cont_vertices = 1 : Exit For
                        End If
                        n_contornos = n_contornos + 1
                    End If
                Next

                fin_rayo.X += 50

            Loop Until cont_vertices = 0

            ' An odd number of crossings means inside.
            If (n_contornos Mod 2) > 0 Then
                dins_out = True
            Else
                dins_out = False
            End If
        End If

        Return dins_out
    End Function
    '**************************************************************
    '**** El procedimento es el siguiente:
    '**** Buscamos la coincidencia entre la semirecta que nace en el punto
    '**** y la recta del elemento despues de comprobar que no coinciden
    '**** los elementos banda
    Private Function Intersectan(ByVal a As Vector3D, ByVal b As Vector3D, ByVal c As Vector3D, ByVal d As Vector3D) As D_intersectan

        '**** A-B es el elemento de vertice A y B y C-D es la semirecta ***
        Dim s0, s1, s2, Determinante As Double
        ' a-b and c-d are segments; dins_fora passes its ray as a-b and the polygon side as c-d. A
        ' zero determinant means the segments are parallel or collinear, which gives no hit, and X
        ' and Y stay 0.
        Determinante = (d.Y - c.Y) * (b.X - a.X) - (d.X - c.X) * (b.Y - a.Y)

        If Determinante = 0 Then

            Intersectan.inters_bool = False

        Else

            ' s0 is the position of the crossing along a-b and s1 its position along c-d, and both
            ' must lie in 0..1. For a-b from (0, 0) to (0, 10) and c-d from (-1, 5) to (1, 5), s0
            ' = s1 = 0.5 and the point is (0, 5).
            s0 = ((d.X - c.X) * (a.Y - c.Y) - (d.Y - c.Y) * (a.X - c.X)) / Determinante
            s1 = ((b.X - a.X) * (a.Y - c.Y) - (b.Y - a.Y) * (a.X - c.X)) / Determinante

            Intersectan.X = a.X + s0 * (b.X - a.X)
            Intersectan.Y = a.Y + s0 * (b.Y - a.Y)

            If 0 <= s0 And s0 <= 1 And 0 <= s1 And s1 <= 1 Then
                Intersectan.inters_bool = True
            Else
                Intersectan.inters_bool = False
            End If
        End If

        Return Intersectan

    End Function
    '***********************************************************************
    '*************************************************************************
    '*** Esta funciOn calcula la rotacion que lleva el plano del entorno ***
    '*** al plano XY local ***
    '***********************************************************************
    '*************************************************************************
    Private Function busca_plaxyz(ByVal pr As Integer) As Boolean

        'dir_rot is the global variable.
        Dim rot_ok, no_colineal As Boolean, t_m As Single
        Dim i, j, n_entorn As Integer
        Dim test As Double
        Dim u(3), v(3), w(3), raiz() As Double

        ReDim raiz(3)
        rot_ok = True
        ' Builds the plane frame into dir_rot, with rows u, v and w, and rotates v_entorn into it.
        ' pr 0 takes the plane from the outline, and pr 1 from the three points in orig_rot.
        n_entorn = CInt(v_entorn(0, 1))

        Select Case pr
            Case 0
                'First we calculate the normal of the structure (w)
                j = 2
                ' u is the unit direction from vertex 1 to the first later vertex that differs
                ' from it.
                Do 'Look for 2 non-colinear edges in the structure, and vertices.
                    u(1) = v_entorn(j, 1) - v_entorn(1, 1)
                    u(2) = v_entorn(j, 2) - v_entorn(1, 2)
                    u(3) = v_entorn(j, 3) - v_entorn(1, 3)
                    t_m = modul(u)  'Test to avoid the colinear or equal vertices
                    If t_m > 0.0 Then
                        u(1) = u(1) / t_m : u(2) = u(2) / t_m : u(3) = u(3) / t_m
                    Else
                        j = j + 1
                    End If
                Loop Until t_m > 0.0

                If rot_ok = True Then
                    ' v is searched backward from vertex n_entorn - 1 until its cosine with u is
                    ' under 0.95 in magnitude, which is more than about 18 degrees apart.
                    If n_entorn > 3 Then
                        j = n_entorn - 1
                        no_colineal = False
                        Do 'Check if the directions between the two vectors are not parallel
                            v(1) = v_entorn(j, 1) - v_entorn(1, 1)
                            v(2) = v_entorn(j, 2) - v_entorn(1, 2)
                            v(3) = v_entorn(j, 3) - v_entorn(1, 3)
                            t_m = modul(v)
                            If t_m > 0.0 Then
                                v(1) = v(1) / t_m : v(2) = v(2) / t_m : v(3) = v(3) / t_m
                                test = Math.Abs(pr_escalar(u, v))
                                If test < 0.95 Then no_colineal = True
                            End If
                            j = j - 1
                        Loop Until no_colineal = True
                        ' w, from prodvec of u and v, is the normal. v is then rebuilt from w and
                        ' u so the three rows are perpendicular, and w and v are normalised.
                        Call prodvec(u, v, w)
                        Call prodvec(w, u, v)

                        t_m = modul(w)
                        w(1) = w(1) / t_m : w(2) = w(2) / t_m : w(3) = w(3) / t_m
                        t_m = modul(v)
                        v(1) = v(1) / t_m : v(2) = v(2) / t_m : v(3) = v(3) / t_m
                    Else
                        ' With three or fewer outline vertices, vertex 3 gives v. If that vector
                        ' has zero length the frame fails, dir_rot is not set and v_entorn is left
                        ' unrotated.
                        v(1) = v_entorn(3, 1) - v_entorn(1, 1)
                        v(2) = v_entorn(3, 2) - v_entorn(1, 2)
                        v(3) = v_entorn(3, 3) - v_entorn(1, 3)
                        t_m = modul(v)
                        If t_m > 0.0 Then
                            Call prodvec(u, v, w)
                            Call prodvec(w, u, v)

                            t_m = modul(w)
                            w(1) = w(1) / t_m : w(2) = w(2) / t_m : w(3) = w(3) / t_m
                            t_m = modul(v)
                            v(1) = v(1) / t_m : v(2) = v(2) / t_m : v(3) = v(3) / t_m
                        Else
                            rot_ok = False
                        End If
                    End If
                    ' Vertex 1 of the outline becomes the origin.
                    orig_rot(0, 1) = v_entorn(1, 1)
                    orig_rot(0, 2) = v_entorn(1, 2)
                    orig_rot(0, 3) = v_entorn(1, 3)
                End If
            Case 1
                'First we calculate the normal of the structure (w)
                u(1) = orig_rot(1, 1) - orig_rot(0, 1)
                u(2) = orig_rot(1, 2) - orig_rot(0, 2)
                u(3) = orig_rot(1, 3) - orig_rot(0, 3)
                t_m = modul(u)
                u(1) = u(1) / t_m : u(2) = u(2) / t_m : u(3) = u(3) / t_m


                v(1) = orig_rot(2, 1) - orig_rot(0, 1)
                v(2) = orig_rot(2, 2) - orig_rot(0, 2)
                v(3) = orig_rot(2, 3) - orig_rot(0, 3)
                Call prodvec(u, v, w)
                t_m = modul(w)
                w(1) = w(1) / t_m : w(2) = w(2) / t_m : w(3) = w(3) / t_m

                Call prodvec(w, u, v)
                t_m = modul(v)
                v(1) = v(1) / t_m : v(2) = v(2) / t_m : v(3) = v(3) / t_m
                rot_ok = True
        End Select


        If rot_ok = True Then
            dir_rot(1, 1) = u(1) : dir_rot(1, 2) = u(2) : dir_rot(1, 3) = u(3)
            dir_rot(2, 1) = v(1) : dir_rot(2, 2) = v(2) : dir_rot(2, 3) = v(3)
            dir_rot(3, 1) = w(1) : dir_rot(3, 2) = w(2) : dir_rot(3, 3) = w(3)
            ' Each outline vertex has the origin subtracted and is multiplied by dir_rot, so
            ' vertex 1 goes to (0, 0, 0) and a flat outline gets Z near 0.
            For i = 1 To n_entorn
                u(1) = v_entorn(i, 1) - orig_rot(0, 1)
                u(2) = v_entorn(i, 2) - orig_rot(0, 2)
                u(3) = v_entorn(i, 3) - orig_rot(0, 3)
                prod3x1d(dir_rot, u, v)
                v_entorn(i, 1) = v(1)
                v_entorn(i, 2) = v(2)
                v_entorn(i, 3) = v(3)
            Next
        End If
        '****************************************************************
        'DESTRUCCION DE LAS MATRICES TEMPORALES...
        '****************************************************************

        Array.Clear(u, 0, u.Length)
        Array.Clear(v, 0, v.Length)
        Array.Clear(w, 0, w.Length)
        Array.Clear(raiz, 0, raiz.Length)

        Return rot_ok

    End Function
    '**************************************************************
    '**************************************************************
    Private Sub cambia_v_nodi()

        Dim u(3), v(3) As Double
        Dim i As Integer

        'Rota todos los puntos excepto el cero
        For i = 1 To n_nodi
            ' Same change of frame as the outline gets in busca_plaxyz. It needs dir_rot and
            ' orig_rot to be set first.
            u(1) = v_nodi(i, 1) - orig_rot(0, 1)
            u(2) = v_nodi(i, 2) - orig_rot(0, 2)
            u(3) = v_nodi(i, 3) - orig_rot(0, 3)
            prod3x1d(dir_rot, u, v)
            v_nodi(i, 1) = v(1)
            v_nodi(i, 2) = v(2)
            v_nodi(i, 3) = v(3)
        Next

        Array.Clear(u, 0, u.Length)
        Array.Clear(v, 0, v.Length)

    End Sub
    '**************************************************************
    '**************************************************************
    Private Sub cambia_v_vuit()

        Dim u(3), v(3) As Double
        Dim i, j, num_v As Integer

        'Rota todos los puntos excepto el cero
        For i = 1 To n_vuit
            ' Row 0 holds the count and is left as it is. Rows 1..count are moved into the frame.
            num_v = CInt(v_vuit(i, 0, 1))

            For j = 1 To num_v
                u(1) = v_vuit(i, j, 1) - orig_rot(0, 1)
                u(2) = v_vuit(i, j, 2) - orig_rot(0, 2)
                u(3) = v_vuit(i, j, 3) - orig_rot(0, 3)
                prod3x1d(dir_rot, u, v)
                v_vuit(i, j, 1) = v(1)
                v_vuit(i, j, 2) = v(2)
                v_vuit(i, j, 3) = v(3)
            Next
        Next

        Array.Clear(u, 0, u.Length)
        Array.Clear(v, 0, v.Length)

    End Sub
    '**************************************************************
    '**************************************************************
    Private Sub cambia_v_abac()

        Dim u(3), v(3) As Double
        Dim i, j, num_v As Integer

        'Rota todos los puntos excepto el cero
        For i = 1 To n_abac
            ' The drop panel type and count in row 0 are kept. Only the vertex rows are moved.
            num_v = CInt(v_abac(i, 0, 1))

            For j = 1 To num_v
                u(1) = v_abac(i, j, 1) - orig_rot(0, 1)
                u(2) = v_abac(i, j, 2) - orig_rot(0, 2)
                u(3) = v_abac(i, j, 3) - orig_rot(0, 3)
                prod3x1d(dir_rot, u, v)
                v_abac(i, j, 1) = v(1)
                v_abac(i, j, 2) = v(2)
                v_abac(i, j, 3) = v(3)
            Next
        Next

        Array.Clear(u, 0, u.Length)
        Array.Clear(v, 0, v.Length)

    End Sub
    '**************************************************************
    '**************************************************************
    Private Sub cambia_v_vig()

        Dim u(3), v(3) As Double
        Dim i, j, num_v As Integer

        'Rota todos los puntos excepto el cero
        For i = 1 To n_vig
            ' The beam spacing and count in row 0 are kept. Only the vertex rows are moved.
            num_v = CInt(v_vig(i, 0, 1))

            For j = 1 To num_v
                u(1) = v_vig(i, j, 1) - orig_rot(0, 1)
                u(2) = v_vig(i, j, 2) - orig_rot(0, 2)
                u(3) = v_vig(i, j, 3) - orig_rot(0, 3)
                prod3x1d(dir_rot, u, v)
                v_vig(i, j, 1) = v(1)
                v_vig(i, j, 2) = v(2)
                v_vig(i, j, 3) = v(3)
            Next
        Next

        Array.Clear(u, 0, u.Length)
        Array.Clear(v, 0, v.Length)

    End Sub
    ''' <summary>
    ''' Result of Intersectan: the crossing point, and whether both segments contain it.
    ''' </summary>
    Public Structure D_intersectan
        Dim X As Double
        Dim Y As Double
        Dim inters_bool As Boolean
        Dim edge As Boolean
    End Structure
End Module
