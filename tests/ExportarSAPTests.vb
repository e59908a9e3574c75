''' <summary>
''' Calls Exportar.Architrave2SAP with a path, as the Architrave program does.
''' </summary>
Public Class ExportarSAPTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh random temp
    ''' folder and the two tests' casa files never meet.
    ''' </summary>
    Private ReadOnly carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    <Fact>
    Public Sub Una_estructura_de_dos_barras_da_el_s2k_a_su_lado()
        File.WriteAllText(Path.Combine(carpeta, "casa.avex"),
            "<Estructura><Nudo Id=""1"" X=""0"" Y=""0"" Z=""0""/><Nudo Id=""2"" X=""0"" Y=""0"" Z=""3.5""/>" &
            "<Nudo Id=""3"" X=""4.25"" Y=""0"" Z=""3.5""/><Barra Id=""1"" NudoInicial=""1"" NudoFinal=""2""/>" &
            "<Barra Id=""2"" NudoInicial=""2"" NudoFinal=""3""/></Estructura>")
        Exportar.Architrave2SAP(Path.Combine(carpeta, "casa.avex"))
        ' The s2k must land beside the .avex under the same base name, and 3.5 and 4.25 must come
        ' out with a decimal point.
        Assert.Equal({"JOINT", "  1   X=0   Y=0   Z=0", "  2   X=0   Y=0   Z=3.5", "  3   X=4.25   Y=0   Z=3.5",
                      "FRAME", "  1   J=1,2", "  2   J=2,3", "END"}, File.ReadAllLines(Path.Combine(carpeta, "casa.s2k")))
    End Sub

    <Fact>
    Public Sub Un_fichero_que_no_es_XML_llega_al_llamador_sin_s2k()
        File.WriteAllText(Path.Combine(carpeta, "casa.avex"), "JOINT 1 X=0")
        Assert.ThrowsAny(Of Exception)(Sub() Exportar.Architrave2SAP(Path.Combine(carpeta, "casa.avex")))
        ' Text that is not XML must throw out to the caller and leave no casa.s2k behind.
        Assert.False(File.Exists(Path.Combine(carpeta, "casa.s2k")))
    End Sub
End Class
