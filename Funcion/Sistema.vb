''' <summary>
''' Datos del programa en ejecución.
''' </summary>
Public Class Sistema

    ''' <summary>Carpeta del programa, con la barra final solo si conBarra es True.</summary>
    Public Function AppPath(ByVal conBarra As Boolean) As String
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        If conBarra Then Return carpeta & IO.Path.DirectorySeparatorChar
        Return carpeta
    End Function

End Class
