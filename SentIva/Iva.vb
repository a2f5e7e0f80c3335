''' <summary>
''' Cálculos de IVA. Las pantallas de integración la crean junto a sus demás clases de datos.
''' </summary>
Public Class Iva

End Class
