' Converts an .avex structure file into a SAP2000 .s2k file written next to it. The XML importer
' reads the input into a Geometria object, and its result goes straight to the SAP2000 generator.
Imports System.Environment
Imports System.Windows.Forms
Imports Architrave
Imports Architrave.Datos
Imports Architrave.Datos.Analisis
Imports Architrave.Datos.Archivos

Public Module Exportar
    Public Sub Architrave2SAP(ByVal fichero As String)

        Dim filename As String
        Dim verArchivo As New Architrave.Datos.Archivos.XML
        Dim estructura As New Architrave.Datos.Analisis.Geometria
        Dim file As New FileManager
        Dim s2000 As New Architrave.Datos.AVE_Export_2_SAP

        ' An empty or null path opens the dialog. Any other path is converted directly, outside the
        ' Try, so its errors reach the caller.
        If fichero = "" Then
            file.DialogoAbrirArchivo.Title = "Importar archivo"
            file.DialogoAbrirArchivo.Filter = "Estructura (*.avex)|*.avex"
            file.DialogoAbrirArchivo.FileName = String.Empty


            If file.DialogoAbrirArchivo.ShowDialog() = DialogResult.OK Then
                Try
                    ' Removing the extension and appending .s2k puts the output beside the input,
                    ' so C:\obras\viga.avex becomes C:\obras\viga.s2k.
                    filename = System.IO.Path.ChangeExtension(file.DialogoAbrirArchivo.FileName, Nothing)

                    s2000.GenerateSAP2000File(filename & ".s2k", verArchivo.Importar(file.DialogoAbrirArchivo.FileName, estructura))
                Catch ex As Exception
                    ' Import or write failures on the dialog path are shown to the user here and
                    ' not rethrown.
                    MessageBox.Show("No se ha podido importar el archivo: " & file.DialogoAbrirArchivo.FileName & NewLine & ex.Message, "Architrave", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Else
            ' Uses the same naming rule, so a path with no extension simply gets .s2k appended.
            filename = System.IO.Path.ChangeExtension(fichero, Nothing)
            s2000.GenerateSAP2000File(filename & ".s2k", verArchivo.Importar(fichero, estructura))
        End If
    End Sub

End Module
