Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' Las clases de acceso a datos (cotizaciones, libro de ventas, usuarios y módulos, monedas,
''' sucursales que integran transferencias, configuración, auditoría) llamadas como las llama el
''' programa, contra la base de prueba.
''' </summary>
Public Class AccesoDatosTests

    <Fact>
    Public Sub LasCotizacionesSeGrabanModificanListanYBorranPorFechaMonedaYEmpresa()
        ' Clears company 81's rates so the inserts start from a known state and repeated runs do
        ' not meet earlier rows.
        Ejecutar("DELETE FROM COTIZACION WHERE CODEMPRESA = @0", 81)
        Dim cotizacion As New sentCotizacion.Cotizacion
        ' Dates go in as dd/mm/yyyy strings. The lookups below key on the date, currency 8101 and
        ' company 81.
        Assert.True(cotizacion.Insertar("14/03/2026", 8101, 1, 81, 7250, 7300))
        Assert.True(cotizacion.Insertar("15/03/2026", 8101, 1, 81, 7260, 7310))
        Assert.True(cotizacion.ExisteCotizacionDeHoy("15/03/2026", 8101, 81))
        Assert.False(cotizacion.ExisteCotizacionDeHoy("16/03/2026", 8101, 81))
        ' The date matches but the currency does not, so the existence check must compare the
        ' currency too.
        Assert.False(cotizacion.ExisteCotizacionDeHoy("15/03/2026", 8102, 81))

        ' Modificar finds the row by the same date, currency and company and replaces both
        ' factors.
        Assert.True(cotizacion.Modificar("15/03/2026", 8101, 1, 81, 7400, 7450))
        ' La más nueva primero, con la fecha como dd/mm/yyyy y los factores con los decimales pedidos.
        Dim filas As DataRowCollection = cotizacion.CargarCotizacion(81, 8101, 2).Tables(0).Rows
        ' Factors come back as padded strings with the 2 decimals requested, for example 7400
        ' becomes "   7400.00", ten characters wide.
        Assert.Equal(New Object() {"15/03/2026", "   7400.00", "   7450.00"}, filas(0).ItemArray)
        Assert.Equal(New Object() {"14/03/2026", "   7250.00", "   7300.00"}, filas(1).ItemArray)

        ' Deleting one day leaves the other day's rate, as the next two checks show.
        Assert.True(cotizacion.Eliminar("15/03/2026", 8101, 81))
        Assert.False(cotizacion.ExisteCotizacionDeHoy("15/03/2026", 8101, 81))
        Assert.True(cotizacion.ExisteCotizacionDeHoy("14/03/2026", 8101, 81))
    End Sub

    ''' <summary>
    ''' Inserts a fixed sale of 100000 dated fecha. Index 0 of the returned array is the new
    ''' CODCONVENTAS and index 1 is the sale number, as used below.
    ''' </summary>
    Private Shared Function Venta(ByVal libro As GarnoVio.LibroVenta, ByVal fecha As String) As String()
        ' The coefficient is passed with a decimal comma, "1,1", and the stored row reads it back
        ' as 1.1D.
        Return libro.Insertar(0, 1, 81, "1", "1", "1", "1", "8101", "8102", "8103", "001-001-0000081", fecha, "1", "0", "0", _
            "100000", "10000", "1", "0", "100000", 1, "0", "0", 1, "10", "1,1", 0, "Venta contado", "Venta contado", 0)
    End Function

    <Fact>
    Public Sub ElLibroDeVentasNumeraCadaVentaDentroDelPeriodoFiscalYArchivaAsientos()
        ' Resets company 81's sales and sets its fiscal period to calendar 2026 with last entry 0,
        ' so in-period numbering starts at 1.
        Ejecutar("DELETE FROM CONVENTAS WHERE CODEMPRESA = @0; DELETE FROM CONPARAMETRO WHERE CODEMPRESA = @0; " & _
                 "INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN, ULTIMOASIENTO) VALUES (@0, @1, @2, 0)", 81, New Date(2026, 1, 1), New Date(2026, 12, 31))
        Dim libro As New GarnoVio.LibroVenta
        Dim primera() As String = Venta(libro, "10/03/2026")
        Assert.Equal("1", primera(1))
        Assert.Equal("2", Venta(libro, "11/03/2026")(1))
        ' Una venta fuera del periodo toma el número siguiente, pero no cuenta para la numeración.
        Assert.Equal("3", Venta(libro, "20/12/2025")(1))
        ' Two of the three sales fall in 2026, so the next number is 3.
        Assert.Equal(3, libro.NuevaVenta(81))
        ' CAST to DATE drops the time so the recording stamp can be compared with Today. The test
        ' therefore expects the row to be written on the day it runs.
        Dim grabada As DataRow = Consultar("SELECT IMPORTEGRABADA, COHEFICIENTE, FECCOMPROBANTE, COMENTARIOD, CAST(FECGRA AS DATE) FROM CONVENTAS WHERE CODCONVENTAS = @0", CLng(primera(0)))(0)
        ' The string amounts come back as decimals, and "10/03/2026" is stored as 10 March, read
        ' day first.
        Assert.Equal(New Object() {100000D, 1.1D, New Date(2026, 3, 10), "Venta contado", Today}, grabada.ItemArray)

        ' EliminarAsiento copia el asiento y sus renglones al archivo de eliminados.
        Ejecutar("DELETE FROM ASIENTOSELI WHERE CODASIENTO = @0; DELETE FROM DETASIENTOELI WHERE CODASIENTO = @0; DELETE FROM DETASIENTO WHERE CODASIENTO = @0", 8101)
        ' Seeds entry 8101 as live (ELIMINADO 0) with rate 7250.5, ready to be archived.
        Fila("ASIENTOS", "CODASIENTO,CODMONEDA,CODUSUARIO,CODCENTRO,CODSUCURSAL,NUMASIENTO,CODEMPRESA,FECHAASIENTO,COTIZACION1,COTIZACION2,MARCACIERRE,GENERADO,HISTORICO,FECGRA,ELIMINADO", _
             8101, 1, 1, 1, 1, 81, 81, New Date(2026, 3, 10), 7250.5D, 0D, 0, 1, 0, New Date(2026, 3, 10), 0)
        ' One debit line and one credit line of 110000.5 each, so the archive's sums must match
        ' both sides.
        Ejecutar("INSERT INTO DETASIENTO (CODASIENTO, CODDETASIENTO, CODPLANCUENTA, IMPORTED, IMPORTEH, COMENTARIO) VALUES (@0, 1, 8101, 110000.5, 0, 'Caja'), (@0, 2, 8102, 0, 110000.5, 'Ventas')", 8101)
        ' The nonzero return is the archive key (CODASIENTOELI) that the queries below filter on.
        Dim codigoEliminado As Long = libro.EliminarAsiento(8101, 1, 81, 1)
        Assert.NotEqual(0L, codigoEliminado)
        ' The archived header keeps the entry's number, rate and date, records user 1 as
        ' USUELIMINADO and sets ELIMINADO to 1.
        Assert.Equal(New Object() {8101D, 81D, 7250.5D, New Date(2026, 3, 10), 1D, 1D}, _
            Consultar("SELECT CODASIENTO, NUMASIENTO, COTIZACION1, FECHAASIENTO, USUELIMINADO, ELIMINADO FROM ASIENTOSELI WHERE CODASIENTOELI = @0", codigoEliminado)(0).ItemArray)
        ' COUNT(*) comes back as Integer and the sums as Decimal, hence 2 and 110000.5D.
        Assert.Equal(New Object() {2, 110000.5D, 110000.5D}, _
            Consultar("SELECT COUNT(*), SUM(IMPORTED), SUM(IMPORTEH) FROM DETASIENTOELI WHERE CODASIENTOELI = @0 AND CODASIENTO = @1", codigoEliminado, 8101)(0).ItemArray)
        ' Un asiento que no existe no se archiva: se deshace y devuelve 0.
        Assert.Equal(0L, AsientosTests.SinMensajes(Function() libro.EliminarAsiento(8199, 1, 81, 1)))
    End Sub

    <Fact>
    Public Sub UnUsuarioNuevoEntraSoloConSuClaveYLosModulosSeDanDeAltaUnaVez()
        ' Clears users and modules of company 81 so the duplicate count starts from zero.
        Ejecutar("DELETE FROM USUARIO WHERE CODEMPRESA = @0; DELETE FROM MODULOS WHERE CODEMPRESA = @0", 81)
        Dim usuario As New sentUsuario.Usuario
        ' The returned key is the user that owns the modules inserted below.
        Dim codigo As Long = usuario.Insertar(81, "PRUEBA81", "clave81", 1, "1")
        Assert.NotEqual(0L, codigo)
        Assert.True(usuario.ExisteUsuario("PRUEBA81", "clave81", 81))
        Assert.False(usuario.ExisteUsuario("PRUEBA81", "otra", 81))
        ' The right name and password under company 1 fail: the login check includes the company.
        Assert.False(usuario.ExisteUsuario("PRUEBA81", "clave81", 1))

        ' Como lo hace el menú Módulos: el mismo módulo dos veces queda una sola vez.
        Dim modulos As New sentUsuarios.sentUsuarios
        Assert.True(modulos.InsertarModulos(81, codigo, 9, "Monedas y Cotización"))
        ' A second identical insert still returns True, yet the counts below show it adds no row.
        Assert.True(modulos.InsertarModulos(81, codigo, 9, "Monedas y Cotización"))
        Assert.True(modulos.InsertarModulos(81, codigo, 9, "Usuario"))
        ' Two distinct module names for system 9 give 2 rows, not 3.
        Assert.Equal(2, Valor("SELECT COUNT(*) FROM MODULOS WHERE CODEMPRESA = @0 AND CODSISTEMAS = 9", 81))
        Assert.Equal(1, Valor("SELECT COUNT(*) FROM MODULOS WHERE CODEMPRESA = @0 AND DESMODULO = @1 AND USUARIO = @2", 81, "Monedas y Cotización", codigo))
    End Sub

    <Fact>
    Public Sub LaEmpresaTieneUnaSolaMonedaPredeterminada()
        Ejecutar("DELETE FROM MONEDA WHERE CODEMPRESA = @0", 81)
        Dim moneda As New SentMoneda.Moneda
        Dim guarani As Integer = moneda.Insertar(0, 1, "81", "1", "GUARANI", 1, 0, "Gs.")
        Dim dolar As Integer = moneda.Insertar(0, 1, "81", "2", "DOLAR", 1, 2, "US$")
        ' Insertar returns the new code; the dollar's code being the guaraní's plus one shows the
        ' codes are consecutive.
        Assert.True(guarani > 0 AndAlso dolar = guarani + 1)
        Dim funcion As New Funcion.Funcion
        Assert.True(funcion.ExistePrioridad("MONEDA", "CODMONEDA", "81", "codempresa", "prioridad"))
        ' ComBoMonedas ordena por prioridad: la predeterminada es la última.
        Dim filas As DataRowCollection = moneda.ComBoMonedas(81).Tables(0).Rows
        ' Codes are compared as Integer and priorities as Decimal. At this point the guaraní has
        ' PRIORIDAD 0 and the dollar 1.
        Assert.Equal(New Object() {guarani, 0D, dolar, 1D}, New Object() {CInt(filas(0)("CODMONEDA")), filas(0)("PRIORIDAD"), CInt(filas(1)("CODMONEDA")), filas(1)("PRIORIDAD")})

        ' Saving the guaraní again with unchanged values moves the default to it.
        Assert.True(moneda.Modificar(guarani, 1, "81", "1", "GUARANI", 1, 0, "Gs."))
        ' Only the guaraní now has PRIORIDAD 1, so the dollar lost it. CInt turns the stored
        ' number into an Integer for the comparison.
        Assert.Equal(New Object() {guarani}, Consultar("SELECT CODMONEDA FROM MONEDA WHERE CODEMPRESA = @0 AND PRIORIDAD = 1", 81)(0).ItemArray.Select(Function(v) CObj(CInt(v))).ToArray)
        Assert.Equal("1", moneda.DsRecorrerDescripcion(guarani, 81).Tables(0).Rows(0)("NUMMONEDA"))

        ' Eliminar takes the code as a string. Afterwards the company lists a single currency.
        Assert.True(moneda.Eliminar(CStr(dolar)))
        Assert.Equal(1, moneda.DsRecorrerCodigo(81).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub LasSucursalesQueIntegranTransferenciasSeGrabanSoloEnLaEmpresa()
        ' Branch 8101 of company 81 starts with the flag at 0; branch 8102 belongs to company 82
        ' and already has 1.
        Fila("SUCURSAL", "CODSUCURSAL,CODEMPRESA,NUMSUCURSAL,DESSUCURSAL,INTEGRATRANSFERENCIA", 8101, 81, "81", "SUCURSAL PRUEBA", 0)
        Fila("SUCURSAL", "CODSUCURSAL,CODEMPRESA,NUMSUCURSAL,DESSUCURSAL,INTEGRATRANSFERENCIA", 8102, 82, "82", "SUCURSAL OTRA EMPRESA", 1)
        Dim verifica As New sentVerificaCuentasContables.VerificaCuentasContables
        ' Sucursal("", 81) supplies the branch list that ActualizarSucursales marks with 1 for
        ' company 81.
        Assert.True(verifica.ActualizarSucursales(verifica.Sucursal("", 81), 1, 81))
        ' Both branches end at 1: 8101 because it was updated, 8102 because it already held 1.
        Assert.Equal(New Object() {1D, 1D}, Consultar("SELECT INTEGRATRANSFERENCIA FROM SUCURSAL WHERE CODSUCURSAL IN (8101, 8102) ORDER BY CODSUCURSAL").Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
    End Sub

    <Fact>
    Public Sub LaVerificacionDeProduccionDePollitosMuestraLaMateriaPrimaSinCuentaExtraordinaria()
        Fila("SUCURSAL", "CODSUCURSAL,CODEMPRESA,NUMSUCURSAL,DESSUCURSAL", 8101, 81, "81", "SUCURSAL PRUEBA")
        ' Product 32501 has merchandise account 8101 and a null CUENTAEXTRA. That is the case the
        ' two verifications treat differently.
        Fila("PRODUCTOS", "CODPRODUCTO,CODEMPRESA,CODIGOBARRA,DESPRODUCTO,CUENTAMERCADERIA,CUENTAEXTRA", 32501, 81, "32501", "POLLITOS BB", 8101, Nothing)
        Fila("PRODUCCIONHUEVO", "CODPRODUCCION,CODEMPRESA,CODSUCURSAL,NUMPRODUCCION", 32501, 81, 8101, "32501")
        ' One production input of product 32501: 10 units at cost 100.
        Fila("PRODUCCIONHUEVOINGRESO", "CODPRODUCCION,CODPRODUCTO,CANTIDAD,COSTO", 32501, 32501, 10, 100)
        Dim verifica As New sentVerificaCuentasContables.VerificaCuentasContables
        ' Con cuenta de mercadería y sin cuenta extraordinaria: solo la segunda verificación lo muestra.
        Assert.Empty(verifica.VerificaCuentaMercaderiaProductosProduccionPollitos(81, "").Select("NUMERO = '32501'"))
        Assert.Single(verifica.VerificaCuentaMercaderiaProductosProduccionPollitosMateriaPrima(81, "").Select("NUMERO = '32501'"))
    End Sub

    ''' <summary>
    ''' Builds the 51 values in the order Insertar and Modificar take them. color fills the ten
    ''' color slots and tamano the fourth size, which Leida reads as TAMANO4.
    ''' </summary>
    Private Shared Function Grabar(ByVal configuracion As SentConfiguracion.Configuracion, ByVal codigo As Long, ByVal color As String, ByVal tamano As String) As Object
        Dim valores() As String = {"0", "2", "1", "0", "CODIGO", "BARRA", "NUMERO", "1", "0", "0", "1", "0", _
            color, color, color, color, color, color, color, color, color, color, "8", "8", "8", tamano, "10", "12", "dd/MM/yyyy", _
            "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "0", "0", "0", "0", "0", "0", "0", "0"}
        ' codigo 0 inserts and returns the new key; any other code modifies that row and returns
        ' Modificar's result.
        If codigo = 0 Then
            Return configuracion.Insertar(0, 1, 81, valores(0), valores(1), valores(2), valores(3), valores(4), valores(5), valores(6), valores(7), valores(8), valores(9), valores(10), valores(11), _
                valores(12), valores(13), valores(14), valores(15), valores(16), valores(17), valores(18), valores(19), valores(20), valores(21), valores(22), valores(23), valores(24), valores(25), valores(26), valores(27), valores(28), _
                valores(29), valores(30), valores(31), valores(32), valores(33), valores(34), valores(35), valores(36), valores(37), valores(38), valores(39), valores(40), valores(41), valores(42), _
                valores(43), valores(44), valores(45), valores(46), valores(47), valores(48), valores(49), valores(50))
        End If
        Return configuracion.Modificar(codigo, 1, 81, valores(0), valores(1), valores(2), valores(3), valores(4), valores(5), valores(6), valores(7), valores(8), valores(9), valores(10), valores(11), _
            valores(12), valores(13), valores(14), valores(15), valores(16), valores(17), valores(18), valores(19), valores(20), valores(21), valores(22), valores(23), valores(24), valores(25), valores(26), valores(27), valores(28), _
            valores(29), valores(30), valores(31), valores(32), valores(33), valores(34), valores(35), valores(36), valores(37), valores(38), valores(39), valores(40), valores(41), valores(42), _
            valores(43), valores(44), valores(45), valores(46), valores(47), valores(48), valores(49), valores(50))
    End Function

    ''' <summary>Lo que Principal.CargarConfiguraciones lee de BuscarConfiguracion.</summary>
    Private Shared Function Leida(ByVal configuracion As SentConfiguracion.Configuracion) As Object()
        ' Read must succeed, otherwise the row for company 81 was not saved.
        Dim dr As SqlDataReader = configuracion.BuscarConfiguracion(81)
        Try
            Assert.True(dr.Read)
            Return New Object() {dr("MONEDA1"), dr("MONEDA2"), dr("CANDECIMALESIMPORTE"), dr("CANDECIMALESCANTIDAD"), dr("FORMATOFECHA"), dr("COLOR1"), dr("TAMANO4"), dr("CONVENTAS"), dr("CUEDIFCAMPAGO")}
        Finally
            ' Closed in Finally so a failed assertion does not leave the reader open.
            dr.Close()
        End Try
    End Function

    <Fact>
    Public Sub LaConfiguracionGrabadaYModificadaEsLaQueLeeElPrograma()
        Ejecutar("DELETE FROM CONFIGURACION WHERE CODEMPRESA = @0", 81)
        Dim configuracion As New SentConfiguracion.Configuracion
        ' The Object returned by Insertar is converted to Long here. That key is reused for
        ' Modificar and Eliminar.
        Dim codigo As Long = Grabar(configuracion, 0, "0,0,128", "9")
        Assert.NotEqual(0L, codigo)
        ' Las monedas vuelven como su número; los valores 0 se guardan nulos y se leen 0.
        Assert.Equal(New Object() {"1", "", "0", 2D, "dd/MM/yyyy", "0,0,128", "9", "1", "0"}, Leida(configuracion))

        ' Only the colors and TAMANO4 change; every other value read stays the same.
        Assert.True(Grabar(configuracion, codigo, "255,255,255", "11"))
        Assert.Equal(New Object() {"1", "", "0", 2D, "dd/MM/yyyy", "255,255,255", "11", "1", "0"}, Leida(configuracion))
        Assert.True(configuracion.Eliminar(CStr(codigo)))
        ' After Eliminar, company 81 has no configuration rows.
        Assert.Equal(0, configuracion.DsRecorrerCodigo(81).Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' Writes the audit row through the caller's command, so it joins whatever transaction that
    ''' command holds. The rate "7250.5", quantity 3 and company 81 are fixed.
    ''' </summary>
    Private Shared Sub Auditar(ByVal cmd As SqlCommand, ByVal detalle As String)
        Dim auditoria As New SentAuditoria.Auditoria
        auditoria.InsertarMovimiento("INTEGRACION", "CASA CENTRAL", detalle, "", "", "7250.5", "0", "20/03/2026", Now, _
            "01/03/2026 - 20/03/2026", "", 3, 1, 0, 0, 1, 81, cmd)
    End Sub

    <Fact>
    Public Sub LaAuditoriaSeConfirmaOSeDeshaceConLaTransaccionDelProceso()
        Ejecutar("DELETE FROM AUDITORIA WHERE CODEMPRESA = @0", 81)
        ' One connection serves both transactions.
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Dim cmd As SqlCommand = cnn.CreateCommand
            ' The transaction is named "Integracion", and the rollback below uses the same name.
            cmd.Transaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Integracion")
            Auditar(cmd, "INTEGRACION deshecha")
            cmd.CommandText = "SELECT COUNT(*) FROM AUDITORIA WHERE CODEMPRESA = 81"
            ' Inside its own transaction the uncommitted row is already visible.
            Assert.Equal(1, cmd.ExecuteScalar)
            cmd.Transaction.Rollback("Integracion")

            ' A new transaction is started because the rolled-back one is finished.
            cmd.Transaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Integracion")
            Auditar(cmd, "INTEGRACION confirmada")
            ' Only this second row is committed.
            cmd.Transaction.Commit()
        Finally
            ' Cerrar runs in Finally, so the connection closes even when an assertion fails.
            ser.Cerrar(cnn)
        End Try
        ' Only the committed detail remains. The rate and quantity come back as text and the
        ' company as Decimal.
        Assert.Equal(New Object() {"INTEGRACION confirmada", "7250.5", "3", 81D}, _
            Consultar("SELECT DETALLE, COTIZACION1, CANTIDAD, CODEMPRESA FROM AUDITORIA WHERE CODEMPRESA = @0", 81)(0).ItemArray)
        ' Exactly one row remains, so the rolled-back insert left nothing behind.
        Assert.Equal(1, Valor("SELECT COUNT(*) FROM AUDITORIA WHERE CODEMPRESA = @0", 81))
    End Sub

End Class
