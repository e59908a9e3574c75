' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which can't be
' had here. It holds only the two members that CadTools calls and hands both on.
Namespace VB6

    Public Module Funciones

        ''' <summary>
        ''' Formats a value as Microsoft.VisualBasic's Format does, with the current culture.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function

        ''' <summary>
        ''' Returns a copy of the array, of the same type and bounds.
        ''' </summary>
        Public Function CopyArray(ByVal SourceArray As System.Array) As System.Array
            Return CType(SourceArray.Clone(), System.Array)
        End Function

    End Module

End Namespace
