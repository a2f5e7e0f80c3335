''' <summary>
''' Ayudas para textos que vienen de la base de datos o de la pantalla.
''' </summary>
Public Class Cadenas

    ''' <summary>Quita los espacios de ambos lados; un valor nulo da "".</summary>
    Public Shared Function AllTrim(ByVal valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Trim(CStr(valor))
    End Function

    ''' <summary>Reemplaza cada aparición de buscar por reemplazo; Nothing si el texto es Nothing.</summary>
    Public Shared Function Reemplazar(ByVal texto As String, ByVal buscar As String, ByVal reemplazo As String) As String
        If texto Is Nothing Then Return Nothing
        Return texto.Replace(buscar, reemplazo)
    End Function

End Class
