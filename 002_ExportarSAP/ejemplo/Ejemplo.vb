''' <summary>
''' Does the host's part: converts the .avex file named as the one argument, or, with none, asks
''' for it in ExportarSAP's open dialog.
''' </summary>
Module Ejemplo
    Sub Main(ByVal args() As String)
        ExportarSAP.Exportar.Architrave2SAP(If(args.Length > 0, args(0), ""))
    End Sub
End Module
