''' <summary>
''' Holder object through which Architrave2SAP reaches its open-file dialog.
''' </summary>
Public Class FileManager

End Class
