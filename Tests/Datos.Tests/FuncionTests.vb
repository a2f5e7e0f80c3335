Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' Each fact calls Funcion.Funcion or Funcion.Cadenas directly and checks the result against rows
''' it has just written. Several facts rewrite the same MONEDA rows of company 81, so they rely on
''' the assembly-level CollectionBehavior that runs tests one at a time.
''' </summary>
Public Class FuncionTests

    <Fact>
    Public Sub LosColoresDeConfiguracionSeLeenComoRGB()
        Dim funcion As New Funcion.Funcion
        ' One "R, G, B" string is read by three separate methods, one per channel, and spaces
        ' after the commas are accepted.
        Assert.Equal(New Integer() {12, 200, 255}, New Integer() {funcion.ColorRed("12, 200, 255"), funcion.ColorGreen("12, 200, 255"), funcion.ColorBlue("12, 200, 255")})
        ' Fuera de rango se recorta a 0-255, porque Color.FromArgb no admite otro valor.
        Assert.Equal(255, funcion.ColorRed("300,0,0"))
        ' Un nombre de color también sirve; uno desconocido da negro.
        Assert.Equal(New Integer() {255, 0, 0}, New Integer() {funcion.ColorRed("Red"), funcion.ColorGreen("Red"), funcion.ColorBlue("Red")})
        ' Nothing is accepted as well and gives 0 for the channel.
        Assert.Equal(0, funcion.ColorBlue(Nothing))
    End Sub

    <Fact>
    Public Sub AllTrimYReemplazarAceptanValoresNulos()
        ' Both ends are trimmed but the value stays text, so leading zeros survive ("0012", not
        ' 12).
        Assert.Equal("0012", Funcion.Cadenas.AllTrim("  0012 "))
        ' DBNull becomes an empty string, so a value read straight from a DataRow can be passed
        ' unchecked.
        Assert.Equal("", Funcion.Cadenas.AllTrim(DBNull.Value))
        Assert.Equal("1500.50", Funcion.Cadenas.Reemplazar("1500,50", ",", "."))
        ' Unlike AllTrim, Reemplazar hands Nothing back unchanged instead of turning it into an
        ' empty string.
        Assert.Null(Funcion.Cadenas.Reemplazar(Nothing, ",", "."))
    End Sub

    <Fact>
    Public Sub LasBusquedasDevuelvenCeroCuandoNoEncuentranNada()
        Dim funcion As New Funcion.Funcion
        Assert.Equal("CASA CENTRAL", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "001", 1))
        ' A key that has no row gives the string "0", not Nothing or an empty string.
        Assert.Equal("0", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "8199", 1))
        ' NUMSISTEMAS "9" in company 1 resolves to CODSISTEMAS 9. The same number under company 81
        ' has no row, so the call gives 0.
        Assert.Equal(9L, funcion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", "9", CStr(1)))
        Assert.Equal(0L, funcion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", "9", 81))

        ' MaximoMas1 corre en la conexión abierta del llamador; 0 quiere decir tabla vacía.
        Ejecutar("DELETE FROM MONEDA WHERE CODEMPRESA = @0", 81)
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            ' The filter travels inside the table argument. With every company-81 currency deleted
            ' there is no maximum, and the result is 0 rather than 1.
            Assert.Equal(0L, funcion.MaximoMas1("CODMONEDA", "MONEDA WHERE CODEMPRESA = 81", cnn))
            Fila("MONEDA", "CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,PRIORIDAD,CODEMPRESA", 8105, "5", "REAL", 2, 0, 81)
            ' After code 8105 is loaded, the result is the highest code plus one: 8106.
            Assert.Equal(8106L, funcion.MaximoMas1("CODMONEDA", "MONEDA WHERE CODEMPRESA = 81", cnn))
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    <Fact>
    Public Sub LaCotizacionEsLaUltimaCargadaHastaLaFechaYLaMonedaPrincipalVale1()
        Fila("MONEDA", "CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,PRIORIDAD,CODEMPRESA", 8100, "1", "GUARANI", 0, 1, 81)
        Fila("MONEDA", "CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,PRIORIDAD,CODEMPRESA", 8102, "2", "DOLAR", 2, 0, 81)
        ' Currency 8100 is made the principal one through MONEDA1. Currency 8102 gets two rates: 1
        ' March (sale 7100, purchase 7000) and 10 March (sale 7250.5, purchase 7200).
        Ejecutar("DELETE FROM CONFIGURACION WHERE CODEMPRESA = @0; INSERT INTO CONFIGURACION (CODCONFIGURACION, CODEMPRESA, MONEDA1) VALUES (8101, @0, 8100); " & _
                 "DELETE FROM COTIZACION WHERE CODEMPRESA = @0; " & _
                 "INSERT INTO COTIZACION (FECHAMOVIMIENTO, CODMONEDA, CODEMPRESA, FACTORVENTA, FACTORCOBRO) VALUES (@1, 8102, @0, 7100, 7000), (@2, 8102, @0, 7250.5, 7200)", _
                 81, New Date(2026, 3, 1), New Date(2026, 3, 10))
        Dim funcion As New Funcion.Funcion
        ' The date is passed as a dd/MM/yyyy string. 20 March picks the 10 March row, and the
        ' values come back as text with a dot for thousands and a comma for decimals.
        Dim cotizacion As DataRow = funcion.Moneda_Cotizacion(81, 8102, "20/03/2026").Tables("Table").Rows(0)
        Assert.Equal(New Object() {"7.250,5", "7.200"}, New Object() {cotizacion("Cotizacion1venta"), cotizacion("Cotizacion1Compra")})
        ' 5 March falls between the two loads, so only the 1 March rate counts.
        Assert.Equal("7.100", funcion.Moneda_Cotizacion(81, 8102, "05/03/2026").Tables("Table").Rows(0)("Cotizacion1venta"))
        ' A date before any load gives "0".
        Assert.Equal("0", funcion.Moneda_Cotizacion(81, 8102, "28/02/2026").Tables("Table").Rows(0)("Cotizacion1venta"))
        ' The principal currency gives "1" even though it has no COTIZACION row.
        Assert.Equal("1", funcion.Moneda_Cotizacion(81, 8100, "28/02/2026").Tables("Table").Rows(0)("Cotizacion1venta"))
    End Sub

    <Fact>
    Public Sub ElMenuSoloSeAbreConElPermisoDeConsultaDelModulo()
        Fila("MODULOS", "CODMODULO,CODEMPRESA,CODSISTEMAS,DESMODULO", 8101, 81, 9, "Usuario")
        Fila("MODULOS", "CODMODULO,CODEMPRESA,CODSISTEMAS,DESMODULO", 8102, 81, 9, "Monedas y Cotización")
        ' User 8101 has only SELECT on module 8101, and every permission except SELECT on module
        ' 8102.
        Ejecutar("DELETE FROM MODULOUSUARIO WHERE CODEMPRESA = @0; " & _
                 "INSERT INTO MODULOUSUARIO (CODMODULO, CODUSUARIO, CODEMPRESA, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT]) VALUES (8101, 8101, @0, 1, 0, 0, 0, 0), (8102, 8101, @0, 0, 1, 1, 1, 1)", 81)
        Dim funcion As New Funcion.Funcion
        ' The module is found by its description, and its code comes back only when the user holds
        ' SELECT on it.
        Assert.Equal(8101L, funcion.Entrar_OpciondeMenu(8101, "Usuario", 81, "9"))
        ' INSERT, UPDATE, DELETE and PRINT without SELECT still give 0.
        Assert.Equal(0L, funcion.Entrar_OpciondeMenu(8101, "Monedas y Cotización", 81, "9"))
        ' User 8102 has no MODULOUSUARIO row at all, so the result is 0.
        Assert.Equal(0L, funcion.Entrar_OpciondeMenu(8102, "Usuario", 81, "9"))
    End Sub

End Class
