' Stand-in for Architrave's Geometria class: Architrave, the CAD program that calls ExportarSAP,
' can't be had here. It holds the structure's joints and bars as XML.Importar reads them.
Namespace Datos.Analisis

    Public Class Geometria
        Public ReadOnly Nudos As New List(Of Nudo)
        Public ReadOnly Barras As New List(Of Barra)
    End Class

    Public Structure Nudo
        Public Id As Integer
        Public X, Y, Z As Double
    End Structure

    Public Structure Barra
        Public Id, NudoInicial, NudoFinal As Integer
    End Structure

End Namespace
