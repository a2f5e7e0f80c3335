Namespace Integracion_Contable
''' <summary>La búsqueda anterior, sin campos extra: la misma grilla; el título es el que le pone el llamador.</summary>
Public Class BuscarCodigo
    Inherits BuscadoresGrilla

End Class
End Namespace
