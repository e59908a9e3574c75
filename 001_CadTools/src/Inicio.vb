''' <summary>
''' Start of CadTools. The CAD program passes the job's name as the one argument.
''' </summary>
Public Module Inicio
    Public Function Main(ByVal args() As String) As Integer
        Select Case If(args.Length = 1, args(0), "")
            Case "Detallado", "Global"
                Mallado(args(0))
            Case "Balastos"
                PosicionarBalastos()
            Case "Tensiones"
                CalculaValoresPrincipales()
            Case "Forjado"
                IniciarCalculoForjado()
            Case Else
                Console.WriteLine("Tensiones Forjado Detallado Global Balastos")
                Return 1
        End Select
        Return 0
    End Function
End Module
