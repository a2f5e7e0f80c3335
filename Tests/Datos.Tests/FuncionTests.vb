Imports Xunit

Public Class FuncionTests

    <Fact>
    Public Sub LosColoresDeConfiguracionSeLeenComoRGB()
        Dim funcion As New Funcion.Funcion
        Assert.Equal(New Integer() {12, 200, 255}, New Integer() {funcion.ColorRed("12, 200, 255"), funcion.ColorGreen("12, 200, 255"), funcion.ColorBlue("12, 200, 255")})
        ' Fuera de rango se recorta a 0-255, porque Color.FromArgb no admite otro valor.
        Assert.Equal(255, funcion.ColorRed("300,0,0"))
        ' Un nombre de color también sirve; uno desconocido da negro.
        Assert.Equal(New Integer() {255, 0, 0}, New Integer() {funcion.ColorRed("Red"), funcion.ColorGreen("Red"), funcion.ColorBlue("Red")})
        Assert.Equal(0, funcion.ColorBlue(Nothing))
    End Sub

    <Fact>
    Public Sub AllTrimYReemplazarAceptanValoresNulos()
        Assert.Equal("0012", Funcion.Cadenas.AllTrim("  0012 "))
        Assert.Equal("", Funcion.Cadenas.AllTrim(DBNull.Value))
        Assert.Equal("1500.50", Funcion.Cadenas.Reemplazar("1500,50", ",", "."))
        Assert.Null(Funcion.Cadenas.Reemplazar(Nothing, ",", "."))
    End Sub

End Class
