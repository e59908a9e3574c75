' Stand-in for Architrave's AVE_Export_2_SAP class, which writes a structure as a SAP2000 text
' file (.s2k): a JOINT table, a FRAME table and END.
Namespace Datos

    Public Class AVE_Export_2_SAP

        ''' <summary>
        ''' Writes one line a joint ("  1   X=0   Y=0   Z=0") and one line a bar ("  1   J=1,2"),
        ''' with a decimal point whatever the culture.
        ''' </summary>
        Public Sub GenerateSAP2000File(ByVal fichero As String, ByVal estructura As Geometria)
            Dim punto As IFormatProvider = CultureInfo.InvariantCulture
            Using s2k As New IO.StreamWriter(fichero)
                s2k.WriteLine("JOINT")
                For Each n As Nudo In estructura.Nudos
                    s2k.WriteLine(String.Format(punto, "  {0}   X={1}   Y={2}   Z={3}", n.Id, n.X, n.Y, n.Z))
                Next
                s2k.WriteLine("FRAME")
                For Each b As Barra In estructura.Barras
                    s2k.WriteLine(String.Format(punto, "  {0}   J={1},{2}", b.Id, b.NudoInicial, b.NudoFinal))
                Next
                s2k.WriteLine("END")
            End Using
        End Sub

    End Class

End Namespace
