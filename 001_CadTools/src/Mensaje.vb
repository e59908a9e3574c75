''' <summary>
''' Window shown by PosicionarBalastos as a wait message during processing.
''' </summary>
Public Class Mensaje

End Class
