' Stand-in for Architrave's XML class, which reads a structure file (.avex) into a Geometria.
' The stand-in's .avex is plain XML: an Estructura element holding Nudo elements (attributes Id,
' X, Y, Z) and Barra elements (attributes Id, NudoInicial, NudoFinal).
Namespace Datos.Archivos

    Public Class XML

        ''' <summary>
        ''' Fills estructura from the file and returns it. A file that is not such XML throws.
        ''' Numbers are read with a decimal point whatever the culture.
        ''' </summary>
        Public Function Importar(ByVal fichero As String, ByVal estructura As Geometria) As Geometria
            Dim raiz As XElement = XDocument.Load(fichero).Root
            If raiz.Name <> "Estructura" Then Throw New FormatException(fichero & " no contiene una Estructura.")
            For Each e As XElement In raiz.Elements("Nudo")
                estructura.Nudos.Add(New Nudo With {.Id = CInt(e.Attribute("Id")), .X = CDbl(e.Attribute("X")),
                                                    .Y = CDbl(e.Attribute("Y")), .Z = CDbl(e.Attribute("Z"))})
            Next
            For Each e As XElement In raiz.Elements("Barra")
                estructura.Barras.Add(New Barra With {.Id = CInt(e.Attribute("Id")),
                                                      .NudoInicial = CInt(e.Attribute("NudoInicial")),
                                                      .NudoFinal = CInt(e.Attribute("NudoFinal"))})
            Next
            Return estructura
        End Function

    End Class

End Namespace
