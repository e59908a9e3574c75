''' <summary>
''' Runs CadTools.exe as the CAD program does: the data file goes into a temp folder of its own,
''' TMPDIR points at it, and the job's word is the one argument.
''' </summary>
Public Class CadToolsTests
    Private ReadOnly carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private salida As String

    Private Function Lanza(ByVal trabajo As String) As Integer
        Dim inicio As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CadTools.exe"), trabajo) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        inicio.EnvironmentVariables("TMPDIR") = carpeta
        inicio.EnvironmentVariables("MONO_IOMAP") = "all"
        Using proceso As Process = Process.Start(inicio)
            ' A job that hangs is stopped, and fails its test, after a minute.
            If Not proceso.WaitForExit(60000) Then proceso.Kill()
            salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return proceso.ExitCode
        End Using
    End Function

    Private Sub Escribe(ByVal fichero As String, ParamArray lineas() As Object)
        File.WriteAllLines(Path.Combine(carpeta, fichero), lineas.Select(Function(l) Convert.ToString(l, CultureInfo.InvariantCulture)))
    End Sub

    Private Function Lee(ByVal fichero As String) As String()
        Return File.ReadAllLines(Path.Combine(carpeta, fichero))
    End Function

    ''' <summary>
    ''' Runs Forjado on a beam of sections 11, 30, 70 and 5, strengths 250 and 5100, shear factor
    ''' 1.6, supports 30 wide, no point loads and minimum diameter 8, and returns AveForj.rrr.
    ''' </summary>
    Private Function Forjado(ByVal luces() As Double, ByVal permanente() As Double, ByVal variable() As Double, ByVal inicio As String, ByVal fin As String) As Double()
        Dim ceros() As Object = Enumerable.Repeat(CObj(0), 2 * luces.Length).ToArray()
        Escribe("AveForj.ddd", New Object() {"VIGA", luces.Length, 11, 30, 70, 5, 250, 5100, 1.6, "SIMETRICA"}.Concat(luces.Cast(Of Object)).Concat(
            Enumerable.Repeat(CObj(30), luces.Length + 1)).Concat(permanente.Cast(Of Object)).Concat(variable.Cast(Of Object)).Concat(ceros).Concat({inicio, fin, 8}).ToArray())
        Assert.Equal(0, Lanza("Forjado"))
        Return Lee("AveForj.rrr").Select(Function(l) Double.Parse(l, CultureInfo.CurrentCulture)).ToArray()
    End Function

    ''' <summary>A closed outline: its vertices as X, Y, Z lines, the first repeated at the end.</summary>
    Private Shared Function Contorno(ParamArray puntos()() As Double) As Object()
        Return puntos.Concat({puntos(0)}).SelectMany(Function(p) p.Cast(Of Object)()).ToArray()
    End Function

    ''' <summary>Area by (type, layer) of the 11-line triangles of a mesh result, from line desde.</summary>
    Private Shared Function AreaPorCapa(ByVal lineas() As String, ByVal desde As Integer) As Dictionary(Of String, Double)
        Dim suma As New Dictionary(Of String, Double)
        For t As Integer = desde To lineas.Length - 11 Step 11
            Dim v() As Double = lineas.Skip(t + 2).Take(9).Select(Function(c) Double.Parse(c, CultureInfo.InvariantCulture)).ToArray()
            Dim a() As Double = {v(3) - v(0), v(4) - v(1), v(5) - v(2)}, b() As Double = {v(6) - v(0), v(7) - v(1), v(8) - v(2)}
            Dim area As Double = 0.5 * Math.Sqrt((a(1) * b(2) - a(2) * b(1)) ^ 2 + (a(2) * b(0) - a(0) * b(2)) ^ 2 + (a(0) * b(1) - a(1) * b(0)) ^ 2)
            Dim clave As String = lineas(t) & " " & lineas(t + 1)
            suma(clave) = If(suma.ContainsKey(clave), suma(clave), 0) + area
        Next
        Return suma
    End Function

    <Fact>
    Public Sub Tensiones_da_los_valores_y_direcciones_principales()
        ' The tensor is 27 q1q1' + 18 q2q2' + 9 q3q3' with q1 = (1,2,2)/3, q2 = (2,1,-2)/3 and
        ' q3 = (2,-2,1)/3. The sign rule makes each third component positive, so q2 is turned.
        Escribe("tensor.ddd", "FICHERO DE DATOS MATRIZ TENSIONES", 15, 18, 21, 6, 0, 6)
        Assert.Equal(0, Lanza("Tensiones"))
        Dim esperado() As Double = {27, 18, 9, 1 / 3, 2 / 3, 2 / 3, -2 / 3, -1 / 3, 2 / 3, 2 / 3, -2 / 3, 1 / 3}
        Dim leido() As Double = Lee("tensor.rrr").Select(Function(l) Double.Parse(l, CultureInfo.CurrentCulture)).ToArray()
        Assert.Equal(esperado.Length, leido.Length)
        For i As Integer = 0 To esperado.Length - 1
            Assert.Equal(esperado(i), leido(i), 5)
        Next
    End Sub

    <Fact>
    Public Sub Forjado_escribe_AveForj_de_una_viga_de_dos_vanos()
        ' Spans of 4 and 5 with dead load 3 and live load 2, both ends pinned.
        Dim r() As Double = Forjado({4, 5}, {3, 3}, {2, 2}, "A", "A")
        ' 9 lines for each of the 3 supports, then 2 span moments, 4 shear lengths and 4 end shears.
        Assert.Equal(37, r.Length)
        ' Span 1's moment is at least the isostatic (1.35 * 3 + 1.5 * 2) * 4^2 / 16 = 7.05.
        Assert.InRange(r(27), 7.05, 100)
        ' The end shears of each span take its whole load times 1.6: 5 * 4 * 1.6 and 5 * 5 * 1.6.
        Assert.Equal(32, r(34) - r(33), 2)
        Assert.Equal(40, r(36) - r(35), 2)
        ' The interior support carries more than the pinned ends.
        Assert.InRange(-r(33), 0, 16)
        Assert.InRange(r(36), 0, 20)
    End Sub

    <Fact>
    Public Sub Forjado_tras_un_voladizo_cargado()
        ' Span 1 is a cantilever of 2 under 30, span 2 a span of 5 under 5 that it lifts.
        Dim r() As Double = Forjado({2, 5}, {20, 3}, {10, 2}, "V", "A")
        ' The cantilever's shear at its support is over the concrete's share, so it gets a shear
        ' extension there.
        Assert.Equal(80, r(30))
        ' The mirrored beam: span 1 is lifted at its pinned end, so its shear keeps one sign, grows
        ' by its load times 1.6, and is over the concrete's share along the whole span.
        r = Forjado({2, 5}, {3, 20}, {2, 10}, "A", "V")
        Assert.InRange(r(33), 0, 1000)
        Assert.Equal(16, r(34) - r(33), 2)
        Assert.Equal({180.0, 180.0}, {r(29), r(30)})
    End Sub

    <Fact>
    Public Sub Forjado_lleva_las_barras_de_lado_a_lado_de_un_vano_que_flecta_negativo_entero()
        ' The short middle span hogs along its whole length, so the second bar over each of its
        ' supports runs all of it.
        Dim r() As Double = Forjado({5, 1.5, 5}, {4, 1, 4}, {2, 1, 2}, "A", "A")
        Assert.Equal({150.0, 150.0}, {r(14), r(22)})
    End Sub

    <Fact>
    Public Sub Forjado_marca_el_apoyo_que_ningun_grupo_de_barras_cubre()
        Assert.Equal(-3, Forjado({10, 10}, {8, 8}, {4, 4}, "A", "A")(9))
    End Sub

    <Theory>
    <InlineData("A", "E")>
    <InlineData("A", "V")>
    Public Sub Forjado_de_un_vano_arma_igual_visto_desde_cada_extremo(ByVal inicio As String, ByVal fin As String)
        Dim a() As Double = Forjado({5}, {3}, {2}, inicio, fin)
        Dim b() As Double = Forjado({5}, {3}, {2}, fin, inicio)
        ' Each bar of support k has a diameter, then its lengths to the left and to the right.
        For apoyo As Integer = 0 To 1
            For barra As Integer = 0 To 2
                Dim k As Integer = 9 * apoyo + 3 * barra, m As Integer = 9 * (1 - apoyo) + 3 * barra
                Assert.Equal({a(k), a(k + 1), a(k + 2)}, {b(m), b(m + 2), b(m + 1)})
            Next
        Next
    End Sub

    <Fact>
    Public Sub Detallado_malla_una_zona_con_un_hueco()
        Escribe("mallat.ddd", New Object() {"ZONA", "FICHERO DE DATOS PARA MALLADO"}.Concat(Enumerable.Repeat(CObj(0), 12)).Concat(
            {0, 1, 0, 0, 0.5, 0.5, 0.3, 0.3, 0.5, "LOSA", 0.25, 0, 5}).Concat(Contorno({0, 0, 0}, {4, 0, 0}, {4, 4, 0}, {0, 4, 0})).Concat(
            {"---", "---", 1, 5}).Concat(Contorno({1.5, 1.5, 0}, {2.5, 1.5, 0}, {2.5, 2.5, 0}, {1.5, 2.5, 0})).Concat({"---", "---"}).ToArray())
        Assert.Equal(0, Lanza("Detallado"))
        Dim r() As String = Lee("mallat.rrr")
        Assert.Equal(1 + 11 * CInt(r(0)), r.Length)
        Dim areas = AreaPorCapa(r, 1)
        Assert.Equal({"LOSA 0.25"}, areas.Keys)
        Assert.Equal(16 - 1, areas("LOSA 0.25"), 6)
    End Sub

    <Fact>
    Public Sub Detallado_reparte_una_viga_sin_separacion_propia()
        Escribe("mallat.ddd", New Object() {"ZONA", "FICHERO DE DATOS PARA MALLADO"}.Concat(Enumerable.Repeat(CObj(0), 12)).Concat(
            {0, 0, 0, 1, 0.5, 0.5, 0.3, 0.3, 0.5, "LOSA", 0.25, 0, 5}).Concat(Contorno({0, 0, 0}, {4, 0, 0}, {4, 4, 0}, {0, 4, 0})).Concat(
            {"---", "---", "---", "---", 1, 0, 2, 1, 1, 0, 3, 1, 0}).ToArray())
        Assert.Equal(0, Lanza("Detallado"))
        Assert.Equal(16, AreaPorCapa(Lee("mallat.rrr"), 1).Values.Sum(), 6)
    End Sub

    <Fact>
    Public Sub Global_malla_dos_muros_en_esquina_con_hueco_y_abaco()
        ' Wall A (plane Y = 0) holds the hole; wall B (plane X = 0) holds the second drop panel of
        ' the file, while the first one lies in a slab that no wall holds.
        Escribe("mallat.ddd", New Object() {"FICHERO DE DATOS PARA MALLADO GLOBAL"}.Concat(Enumerable.Repeat(CObj(0), 8)).Concat(
            {0.5, 0.5, 2, 0, 2, 1, 0, "---", "MURO_H_25_X_500_500", "MUROA", 5}).Concat(Contorno({0, 0, 0}, {4, 0, 0}, {4, 0, 3}, {0, 0, 3})).Concat(
            {"MURO_H_25_X_500_500", "MUROB", 5}).Concat(Contorno({0, 0, 0}, {0, 4, 0}, {0, 4, 3}, {0, 0, 3})).Concat(
            {"---", "---", "ABACO_B_40_Y_Z", "LOSA", 5}).Concat(Contorno({5, 5, 3}, {6, 5, 3}, {6, 6, 3}, {5, 6, 3})).Concat(
            {"ABACO_A_30_X_Z", "MUROB", 5}).Concat(Contorno({0, 1, 1}, {0, 2, 1}, {0, 2, 2}, {0, 1, 2})).Concat(
            {"---", "HUECO", "MUROA", 5}).Concat(Contorno({1.5, 0, 1}, {2.5, 0, 1}, {2.5, 0, 2}, {1.5, 0, 2})).Concat({"---"}).ToArray())
        Assert.Equal(0, Lanza("Global"))
        Dim r() As String = Lee("mallat.rrr")
        Assert.Equal(0, r.Length Mod 11)
        Dim areas = AreaPorCapa(r, 0)
        Assert.Equal(3, areas.Count)
        Assert.Equal(12 - 1, areas("MURO_H_25_X_500_500 MUROA_STR"), 6)
        Assert.Equal(12 - 1, areas("MURO_H_25_X_500_500 MUROB_STR"), 6)
        Assert.Equal(1, areas("ABACO_A_30_X MUROB_STR_ABAC"), 6)
        ' Each wall's corners stay in its own plane.
        For t As Integer = 0 To r.Length - 11 Step 11
            Dim eje As Integer = If(r(t + 1).StartsWith("MUROA"), 1, 0)
            For k As Integer = 0 To 2
                Assert.Equal(0, Double.Parse(r(t + 2 + 3 * k + eje), CultureInfo.InvariantCulture), 6)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Balastos_escribe_los_nudos_y_la_smesh()
        ' Two squares sharing an edge, and a face whose repeated corner makes it a triangle.
        Dim caras() As Object = {"a:0:0:0 b:1:0:0 c:1:1:0 d:0:1:0", "e:1:0:0 f:2:0:0 g:2:1:0 h:1:1:0", "i:2:0:0 j:3:0:0 k:2:1:0 l:2:1:0", ":::"}
        Escribe("calcd.ddd", New Object() {"MUELLES", 1}.Concat(caras).ToArray())
        Assert.Equal(0, Lanza("Balastos"))
        Assert.Equal({" 7   3   0   0", " 1   0 0 0   0", " 2   1 0 0   0", " 3   1 1 0   0", " 4   0 1 0   0",
                      " 5   2 0 0   0", " 6   2 1 0   0", " 7   3 0 0   0"}, Lee("mallat.1.node"))
        Escribe("calcd.ddd", New Object() {"MUELLES", 2}.Concat(caras).ToArray())
        Assert.Equal(0, Lanza("Balastos"))
        Assert.Equal({"# SECCION DE CARAS", "3    0", "4   1   2   3   4", "4   2   5   6   3", "3   5   7   6", "# SECCION DE HUECOS"},
                     Lee("mallath.smesh").Skip(10).Take(6))
    End Sub

    <Fact>
    Public Sub Balastos_descarta_las_caras_degeneradas()
        ' A warped square, then a square whose corners merge in pairs, then one that repeats a
        ' corner across its diagonal. Only the warped square stays, split into two triangles.
        Escribe("calcd.ddd", "MUELLES", 2, "a:0:0:0 b:1:0:0 c:1:1:1 d:0:1:0", "e:0:0:0 f:0:0:0 g:1:0:0 h:1:0:0",
                "i:0:0:0 j:1:0:0 k:0:0:0 l:1:1:1", ":::")
        Assert.Equal(0, Lanza("Balastos"))
        Assert.Equal({"# SECCION DE CARAS", "2    0", "3   1   2   3", "3   4   1   3", "# SECCION DE HUECOS"},
                     Lee("mallath.smesh").Skip(7).Take(5))
    End Sub

    <Theory>
    <InlineData("Detallado", "mallat.ddd", "mallat.rrr")>
    <InlineData("Global", "mallat.ddd", "mallat.rrr")>
    <InlineData("Tensiones", "tensor.ddd", "tensor.rrr")>
    Public Sub Una_cabecera_que_no_coincide_no_escribe_resultado(ByVal trabajo As String, ByVal datos As String, ByVal resultado As String)
        Escribe(datos, "CABECERA", "FICHERO DE DATOS", 1, 2, 3, 4, 5, 6)
        Escribe(resultado, "ANTERIOR")
        Assert.Equal(0, Lanza(trabajo))
        Assert.Equal({"ANTERIOR"}, Lee(resultado))
    End Sub

    <Fact>
    Public Sub Un_trabajo_desconocido_lista_los_cinco()
        Assert.NotEqual(0, Lanza("Losas"))
        Assert.Equal({"Tensiones", "Forjado", "Detallado", "Global", "Balastos"}, salida.Split({" "c, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub
End Class
