Imports Xunit

''' <summary>
''' Los pasos de WelriTix.ProcesoIntegracionContable tal como los corre la pantalla de integración:
''' el filtro de fechas de la pantalla, la empresa 1 y el usuario 1. Cada prueba usa su sucursal y su día.
''' </summary>
Public Class ProcesoIntegracionTests
    Implements IClassFixture(Of Limpieza)

    Private proceso As New WelriTix.ProcesoIntegracionContable

    <Fact>
    Public Sub ComprasStockUltimoPasaLasComprasAlLibroDeCompras()
        Maestros(410)
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA) VALUES(4100, 1, 410, 400, 400, '001-001-0004100', '02/02/2026', 1, 1, 1, 1, 110000, 10000, 100000, 0) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, COSTOUNITARIO, IVA, [DESC]) VALUES(4100, 400, 2, 55000, 50000, 10, 0) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA) VALUES(4101, 1, 410, 400, 400, '001-001-0004101', '02/02/2026', 1, 2, 7000, 1, 11, 1, 10, 0) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, COSTOUNITARIO, IVA, [DESC]) VALUES(4101, 400, 1, 11, 10, 10, 0) " & _
            "INSERT INTO PROVEEDOR(CODPROVEEDOR, CODEMPRESA, NUMPROVEEDOR, APELLIDO, NOMBRE) VALUES(4102, 1, '4102', 'SIN', 'CUENTA') " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA) VALUES(4102, 1, 410, 4102, 400, '001-001-0004102', '02/02/2026', 1, 1, 1, 1, 11000, 1000, 10000, 0)")
        ' La compra del proveedor sin cuenta contable queda afuera.
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.ComprasStockUltimo(1, 1, 0, Fecha("02/02/2026"), 1))
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM CONCOMPRAS WHERE CODCOMPRA = 4102"))
        ' Al debe la mercadería sin IVA, al haber el proveedor por el total; en la moneda de la compra.
        Assert.Equal("4100 1 1401 100000 0|4100 1 2101 110000 1|4101 7000 1401 10 0|4101 7000 2101 11 1", Texto("SELECT C.CODCOMPRA, C.COTIZACION1, D.CODPLANCUENTA, " & _
            "D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA IN (4100, 4101) ORDER BY C.CODCOMPRA, D.CONLINEA"))
        Assert.Equal("10000|1", Texto("SELECT IMPORTEIVA FROM CONCOMPRAS WHERE CODCOMPRA IN (4100, 4101) ORDER BY CODCOMPRA"))
        ' Una segunda corrida, o un día sin compras, no encuentra nada.
        Assert.Equal("No existen comprobantes para la integración!", proceso.ComprasStockUltimo(1, 1, 0, Fecha("02/02/2026"), 1))
        ' Una importación exenta en dos cuentas de mercadería, 100.000 de factura y 15.000 de gastos: la diferencia va a la cuenta de importación y cuadra.
        Maestros(710)
        Ejecutar("UPDATE CONFIGURACION SET CUENTAIMPORTACION = 2102 WHERE CODEMPRESA = 1 " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA, IMPORTACION) VALUES(7100, 1, 710, 400, 400, '7100', '21/07/2026', 1, 1, 1, 1, 100000, 0, 115000, 100000, 1) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, COSTOUNITARIO, IVA, [DESC], FACTORPROMEDIO) VALUES(7100, 400, 1, 60000, 60000, 0, 0, 10000) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, COSTOUNITARIO, IVA, [DESC], FACTORPROMEDIO) VALUES(7100, 401, 1, 40000, 40000, 0, 0, 5000)")
        Assert.Equal("Se ha Integrado 1 Comprobante ...", proceso.ComprasStockUltimo(1, 1, 0, Fecha("21/07/2026"), 1))
        Assert.Equal("1401 70000 0 0|1402 45000 0 0|2102 0 15000 1|2101 100000 0 1", Texto("SELECT D.CODPLANCUENTA, D.IMPORTEEXENTO, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO " & _
            "FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA = 7100 ORDER BY D.CONLINEA"))
    End Sub

    <Fact>
    Public Sub VentasStockFormaCobroPasaAlLibroDeVentasLasVentasDelPeriodo()
        Maestros(411)
        Venta(4110, 411, "03/02/2026", 1, 1, 1, 2, 55000)
        Venta(4111, 411, "03/02/2026", 2, 7000, 0, 1, 11)
        ' La venta de contado fue cobrada en caja, en efectivo.
        Ejecutar("INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(4111, 4111) " & _
            "INSERT INTO CAJAFORMACOBRO(CODINGRESO, CODFORCOBRO, IMPORTE, COTIZACION1) VALUES(4111, 400, 11, 7000)")
        Assert.Equal("El proceso de integración de la fecha 03/02/2026 ha culminado satisfactoriamente!", _
            proceso.VentasStockFormaCobro(1, 1, 0, 0, "03/02/2026", "03/02/2026", "", "", 99, "", "", "03/02/2026", "03/02/2026"))
        ' Al haber la venta sin IVA; al debe el cliente (crédito) o el comprobante (contado) por el total.
        Assert.Equal("4110 4301 100000 1|4110 1301 110000 0|4111 4301 10 1|4111 1104 11 0", Texto("SELECT C.CODVENTA, D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO " & _
            "FROM CONVENTAS C INNER JOIN CONVENTASDETALLE D ON C.CODCONVENTAS = D.CODCONVENTAS WHERE C.CODVENTA IN (4110, 4111) ORDER BY C.CODVENTA, D.CONLINEA"))
        Assert.Equal("4110 100000 10000|4111 10 1", Texto("SELECT CODVENTA, IMPORTEBASEIMPO, IMPORTEIVA FROM CONVENTAS WHERE CODVENTA IN (4110, 4111) ORDER BY CODVENTA"))
    End Sub

    <Fact>
    Public Sub CostosDeVentasProponeElCostoDeLoVendido()
        Maestros(412)
        Venta(4120, 412, "04/02/2026", 1, 1, 1, 2, 55000)
        Venta(4121, 412, "04/02/2026", 2, 7000, 1, 1, 11)
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.CostosDeVentas(1, 1, 22, 0, 1, 412, 0, Fecha("04/02/2026")))
        ' Un asiento por mes: cantidad x costo promedio x cotización de cada venta.
        Assert.Equal("1401 0 4201200|5301 4201200 0", PropuestaDe("CODVENTA", 4121))
        ' Mensual: septiembre de 2025 y septiembre de 2026 dan un asiento cada uno.
        Maestros(660)
        Ejecutar("DELETE FROM VENTASDETALLE WHERE CODVENTA IN (6600, 6601) DELETE FROM VENTAS WHERE CODVENTA IN (6600, 6601)")
        Venta(6600, 660, "10/09/2025", 1, 1, 1, 2, 55000)
        Venta(6601, 660, "10/09/2026", 1, 1, 1, 3, 55000)
        Assert.Equal("Se han Integrado 4 Comprobantes...", proceso.CostosDeVentas(1, 1, 22, 0, 1, 660, 0, Septiembres(660)))
        Assert.Equal("1401 0 1200|5301 1200 0", PropuestaDe("CODVENTA", 6600))
        ' Tres meses seguidos: la venta del mes del medio va a la propuesta de su mes, no a la del siguiente.
        Maestros(428)
        Venta(4280, 428, "10/10/2025", 1, 1, 1, 1, 55000)
        Venta(4281, 428, "10/11/2025", 1, 1, 1, 2, 55000)
        Venta(4282, 428, "10/12/2025", 1, 1, 1, 3, 55000)
        Assert.Equal("Se han Integrado 6 Comprobantes...", proceso.CostosDeVentas(1, 1, 22, 0, 1, 428, 0, _
            "AND FECHA >= CAST('01/10/2025' AS DATETIME) AND FECHA <= CAST('31/12/2025' AS DATETIME) AND S.CODSUCURSAL = 428 "))
        Assert.Equal("1401 0 1200|5301 1200 0", PropuestaDe("CODVENTA", 4281))
    End Sub

    <Fact>
    Public Sub CostosDeVentasDiarioProponeElCostoDeCadaDia()
        Maestros(413)
        Venta(4130, 413, "05/02/2026", 1, 1, 1, 3, 55000)
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.CostosDeVentasDiario(1, 1, 22, 0, 1, 413, 0, Fecha("05/02/2026")))
        Assert.Equal("1401 0 1800|5301 1800 0", PropuestaDe("CODVENTA", 4130))
    End Sub

    <Fact>
    Public Sub CobrosAClientesCajaProponeLaCajaAlDebeYElClienteAlHaber()
        Maestros(414)
        ' Un recibo en dólares y otro en guaraníes, cobrados en efectivo en la caja 414 (cuenta 1107).
        Ejecutar("INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('414', 414, 1107) " & _
            "INSERT INTO CUENTACAJA(NUMCAJA, CODFORCOBRO, CODPLANCUENTA) VALUES('414', 400, 1107) " & _
            "INSERT INTO CAJAINGRESOS(CODINGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, FECINGRESO, IMPORTE, COTIZACION1) VALUES(4140, 1, '414', 400, '06/02/2026', 120000, 1) " & _
            "INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, CODINGRESO, CODFORCOBRO) VALUES(4140, 4140, 400) " & _
            "INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, CODINGRESO, CODFORCOBRO) VALUES(4141, 4140, 400)")
        Cobranza(4140, 414, "06/02/2026", 2, 7000, 10, 1)
        Cobranza(4141, 414, "06/02/2026", 1, 1, 50000, 1)
        Assert.Equal("Registros Generados...", proceso.CobrosAClientesCaja(1, 1, 18, 0, 1, 414, 0, Fecha("06/02/2026"), 1))
        ' Un asiento por recibo, en guaraníes.
        Assert.Equal("1107 70000 0|1301 0 70000", PropuestaDe("CODCOBRANZA", 4140))
        Assert.Equal("1107 50000 0|1301 0 50000", PropuestaDe("CODCOBRANZA", 4141))
    End Sub

    <Fact>
    Public Sub DevolucionesDeVentasProponenLaVentaYElIvaAlDebeYElClienteAlHaber()
        Maestros(415)
        Venta(4150, 415, "07/01/2026", 1, 1, 1, 1, 55000)
        Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
            "VALUES(4150, 1, 415, 400, 400, '4150', '07/02/2026', 1, 1, 1, 0) UPDATE DEVOLUCION SET CODVENTA = 4150 WHERE CODDEVOLUCION = 4150 " & _
            "INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) VALUES(4150, 400, 1, 55000, 10, 0, 600)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.DevolucionesDeVentas(1, 1, 14, 0, 1, 415, 0, Fecha("07/02/2026"), 1))
        ' La devolución de una venta a crédito: venta e IVA al debe, el cliente al haber; y el costo vuelve a mercaderías.
        Assert.Equal("1301 0 55000|1401 600 0|1410 5000 0|4301 50000 0|5301 0 600", PropuestaDe("CODDEVOLUCION", 4150))
        ' Una devolución sin venta unida va, como la de contado, al cliente.
        Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
            "VALUES(4151, 1, 415, 400, 400, '4151', '07/02/2026', 1, 1, 1, 0) " & _
            "INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) VALUES(4151, 400, 1, 55000, 10, 0, 600)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.DevolucionesDeVentas(1, 1, 14, 0, 1, 415, 0, Fecha("07/02/2026"), 1))
        Assert.Equal("1301 0 55000|1401 600 0|1410 5000 0|4301 50000 0|5301 0 600", PropuestaDe("CODDEVOLUCION", 4151))
        ' Por día: la devolución sin venta al cliente y la de una venta a la cuenta del comprobante de la venta, cada una por lo suyo.
        Venta(4153, 415, "07/01/2026", 1, 1, 1, 1, 11000)
        For Each d As Object() In New Object()() {New Object() {4152, 55000}, New Object() {4153, 11000}}
            Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
                "VALUES(@0, 1, 415, 400, 400, CONVERT(VARCHAR, @0), '24/03/2026', 1, 1, 1, 0) INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) " & _
                "VALUES(@0, 400, 1, @1, 10, 0, 600)", d(0), d(1))
        Next
        Ejecutar("UPDATE DEVOLUCION SET CODVENTA = 4153 WHERE CODDEVOLUCION = 4153")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.DevolucionesDeVentas(1, 1, 14, 0, 1, 415, 0, Fecha("24/03/2026"), 2))
        Assert.Equal("1104 0 11000|1301 0 55000|1401 1200 0|1410 6000 0|4301 60000 0|5301 0 1200", PropuestaDe("CODDEVOLUCION", 4152))
        ' Un día solo exento: dos devoluciones de 100,4 van al debe redondeadas y al haber juntas; la última línea del debe toma la diferencia.
        For Each codigo As Integer In New Integer() {4154, 4155}
            Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
                "VALUES(@0, 1, 415, 400, 400, CONVERT(VARCHAR, @0), '25/03/2026', 1, 1, 1, 0) INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) " & _
                "VALUES(@0, 400, 1, 100.4, 0, 0, 100)", codigo)
        Next
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.DevolucionesDeVentas(1, 1, 14, 0, 1, 415, 0, Fecha("25/03/2026"), 2))
        Assert.Equal("1301 0 201|1401 200 0|4301 201 0|5301 0 200", PropuestaDe("CODDEVOLUCION", 4154))
    End Sub

    <Fact>
    Public Sub DepositosProponenElBancoAlDebeYElTipoDeCreditoAlHaber()
        Maestros(416)
        Ejecutar("INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(416, '416-1', 1, 1116) " & _
            "INSERT INTO TIPOCREDITO(CODTIPOCREDITO, CODEMPRESA, CODPLANCUENTA, DESTIPOCREDITO) VALUES(416, 1, 1105, 'DEPOSITO') " & _
            "INSERT INTO CREDITOS(CODCREDITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPOCREDITO, FECHA, IMPORTE, EFECTIVO, COTIZACION1, NUMDEPOSITO) VALUES(4160, 1, 416, '416-1', 416, '08/02/2026', 80000, 20000, 1, 4160)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.Depositos(1, 1, 20, 0, 1, 416, 0, Fecha("08/02/2026"), 1))
        ' Cheques más efectivo depositados.
        Assert.Equal("1105 0 100000|1116 100000 0", PropuestaDe("CODCREDITO", 4160))
    End Sub

    <Fact>
    Public Sub ChequesProponenElTipoDeDebitoAlDebeYElBancoAlHaber()
        Maestros(417)
        Ejecutar("INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(417, '417-1', 2, 1117) " & _
            "INSERT INTO TIPODEBITO(CODTIPODEBITO, CODEMPRESA, CODPLANCUENTA, DESTIPODEBITO) VALUES(417, 1, 2101, 'CHEQUE') " & _
            "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPODEBITO, FECHA, FECHAVENCIMIENTO, IMPORTE, COTIZACION1, ANULADO, NOMBREBENE, NUMBOLETA) " & _
            "VALUES(4170, 1, 417, '417-1', 417, '09/02/2026', '09/02/2026', 5, 7000, 0, 'PROVEEDOR UNO', '4170')")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.Cheques(1, 1, 21, 0, 1, 417, 0, Fecha("09/02/2026"), 1))
        Assert.Equal("1117 0 35000|2101 35000 0", PropuestaDe("CODDEBITO", 4170))
    End Sub

    <Fact>
    Public Sub PagosAProveedoresCajaProponenElProveedorAlDebeYLaFormaDePagoAlHaber()
        Maestros(418)
        Pago(4180, 418, "10/02/2026", 2, 7000, 10, 1)
        ' Pagos con cheque no debitado: el de un cheque de otro tipo de pago (diferido) no se asienta solo al debe.
        Ejecutar("INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(418, 1, 'CHE', 'CHEQUE', 1106) " & _
            "INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(419, 1, 'CHED', 'CHEQUE DIFERIDO', 1107) " & _
            "INSERT INTO CHEQUEEMITIDO(CODPAGANZAS, CODBANCO, NUMEROCHEQUE, NUMCUENTA, IMPORTE, CODTIPOPAGO) VALUES(4181, 418, '4181', '1', 60000, 418) " & _
            "INSERT INTO CHEQUEEMITIDO(CODPAGANZAS, CODBANCO, NUMEROCHEQUE, NUMCUENTA, IMPORTE, CODTIPOPAGO) VALUES(4182, 418, '4182', '1', 40000, 419)")
        Pago(4181, 418, "10/02/2026", 1, 1, 60000, 1)
        Pago(4182, 418, "10/02/2026", 1, 1, 40000, 1)
        Ejecutar("UPDATE PAGANZAS SET CODTIPOPAGO = 418 WHERE CODPAGANZAS IN (4181, 4182)")
        Assert.Equal("Registros Generados...", proceso.PagosAProveedoresCaja(1, 1, 19, 0, 1, 418, 0, Fecha("10/02/2026"), "", 1))
        Assert.Equal("1105 0 70000|2101 70000 0", PropuestaDe("CODPAGANZAS", 4180))
        Assert.Equal("1106 0 60000|2101 60000 0", PropuestaDe("CODPAGANZAS", 4181))
        Assert.Equal("", PropuestaDe("CODPAGANZAS", 4182))
    End Sub

    <Fact>
    Public Sub DevolucionesDeComprasProponenElProveedorAlDebeYMercaderiaEIvaAlHaber()
        Maestros(419)
        Ejecutar("INSERT INTO DEVOLUCIONCOMPRA(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALDEVOLUCION) VALUES(4190, 1, 419, 400, 400, '4190', '11/02/2026', 1, 1, 1, 55000) " & _
            "INSERT INTO DEVOLUCIONCOMPRADETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, COSTOBRUTO, IVA) VALUES(4190, 400, 1, 55000, 10)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.DevolucionesDeCompras(1, 1, 15, 0, 1, 419, 0, Fecha("11/02/2026")))
        Assert.Equal("1104 55000 0|1401 0 50000|2410 0 5000", PropuestaDe("CODDEVOLUCIONCOMPRA", 4190))
    End Sub

    <Fact>
    Public Sub DiferenciaCambioProponeLaPerdidaYLaGananciaContraElProveedor()
        Maestros(420)
        ' Dos diferencias de cambio de pagos en dólares: una pérdida (DCP) y una ganancia (DCN).
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(4200, 1, 420, 400, 401, 401, '4200', '12/02/2026', 5, 1, 1, 3000, 4100, 4180) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(4201, 1, 420, 400, 401, 402, '4201', '12/02/2026', 5, 1, 1, 1000, 4100, 4180)")
        Assert.Equal("Se han Integrado 4 Comprobantes...", proceso.DiferenciaCambioCompraProv(1, 1, 0, 0, 1, Fecha("12/02/2026"), 420))
        Assert.Equal("2101 1000 3000|4401 0 1000|5401 3000 0", PropuestaDe("CODCOMPRA", 4200))
        ' La versión mensual arma el mismo asiento.
        Ejecutar("UPDATE COMPRAS SET FECHACOMPRA = '13/02/2026', CODCOMPRA = CODCOMPRA + 2 WHERE CODCOMPRA IN (4200, 4201)")
        Assert.Equal("Se han Integrado 4 Comprobantes...", proceso.DiferenciaCambioMES(1, 1, 0, 0, 1, Fecha("13/02/2026"), 420))
        Assert.Equal("2101 1000 3000|4401 0 1000|5401 3000 0", PropuestaDe("CODCOMPRA", 4202))
        ' Mensual: septiembre de 2025 y septiembre de 2026 dan un asiento cada uno.
        Maestros(661)
        Ejecutar("DELETE FROM COMPRAS WHERE CODCOMPRA IN (6610, 6611) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(6610, 1, 661, 400, 401, 401, '6610', '12/09/2025', 5, 1, 1, 3000, 4100, 4180) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(6611, 1, 661, 400, 401, 401, '6611', '12/09/2026', 5, 1, 1, 1000, 4100, 4180)")
        Assert.Equal("Se han Integrado 4 Comprobantes...", proceso.DiferenciaCambioMES(1, 1, 0, 0, 1, Septiembres(661), 661))
        Assert.Equal("2101 0 3000|5401 3000 0", PropuestaDe("CODCOMPRA", 6610))
        ' Con tres meses, la compra del mes del medio va al asiento de su mes.
        For Each compra As Object() In New Object()() {New Object() {4205, "12/01/2026", 100}, New Object() {4206, "12/02/2026", 200}, New Object() {4207, "12/03/2026", 400}}
            Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
                "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(@0, 1, 661, 400, 401, 401, CONVERT(VARCHAR, @0), @1, 5, 1, 1, @2, 4100, 4180)", compra)
        Next
        Assert.Equal("Se han Integrado 6 Comprobantes...", proceso.DiferenciaCambioMES(1, 1, 0, 0, 1, Septiembres(661), 661))
        Assert.Equal("2101 0 200|5401 200 0", PropuestaDe("CODCOMPRA", 4206))
        ' El asiento lleva el centro de costo de las compras de la empresa, no el de otra empresa.
        Maestros(730)
        Ejecutar("DELETE FROM COMPRAS WHERE CODCOMPRA IN (7300, 7301)")
        For Each compra As Object() In New Object()() {New Object() {7300, 1, 730}, New Object() {7301, 2, 731}}
            Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, CODCENTRO, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, " & _
                "COTIZACION1, TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(@0, @1, 730, 400, 401, 401, @2, CONVERT(VARCHAR, @0), '17/02/2026', 5, 1, 1, 500, 4100, 4180)", compra)
        Next
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.DiferenciaCambioCompraProv(1, 1, 0, 0, 1, Fecha("17/02/2026"), 730))
        Assert.Equal("730", Texto("SELECT CODCENTRO FROM MOVIASIENTO WHERE CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODCOMPRA = 7300)"))
    End Sub

    <Fact>
    Public Sub RetencionesProponenElComprobanteAlDebeYLaRetencionAlHaber()
        Maestros(421)
        Ejecutar("INSERT INTO PAGORETENCION(CODRETEN, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMRETEN, FECHA, FECHAEMISION, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, ESTADO) " & _
            "VALUES(4210, 1, 421, 400, 400, '4210', '14/02/2026', '14/02/2026', 1, 1, 1, 3000, 0)")
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.Retenciones(1, 1, 0, 0, 1, 421, Fecha("14/02/2026"), 1, "14/02/2026"))
        Assert.Equal("1104 3000 0|2201 0 3000", PropuestaDe("CODRETENCION", 4210))
        ' Mensual: septiembre de 2025 y septiembre de 2026 dan un asiento cada uno.
        Maestros(662)
        Ejecutar("DELETE FROM PAGORETENCION WHERE CODRETEN IN (6620, 6621) " & _
            "INSERT INTO PAGORETENCION(CODRETEN, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMRETEN, FECHA, FECHAEMISION, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, ESTADO) " & _
            "VALUES(6620, 1, 662, 400, 400, '6620', '14/09/2025', '14/09/2025', 1, 1, 1, 3000, 0) " & _
            "INSERT INTO PAGORETENCION(CODRETEN, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMRETEN, FECHA, FECHAEMISION, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, ESTADO) " & _
            "VALUES(6621, 1, 662, 400, 400, '6621', '14/09/2026', '14/09/2026', 1, 1, 1, 1000, 0)")
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.Retenciones(1, 1, 0, 0, 1, 662, Septiembres(662), 3, "30/09/2026"))
        Assert.Equal("1104 3000 0|2201 0 3000", PropuestaDe("CODRETENCION", 6620))
        ' Un mes con solo una retención anulada no da un asiento vacío.
        Maestros(731)
        Ejecutar("DELETE FROM PAGORETENCION WHERE CODRETEN = 7300 " & _
            "INSERT INTO PAGORETENCION(CODRETEN, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMRETEN, FECHA, FECHAEMISION, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, ESTADO) " & _
            "VALUES(7300, 1, 731, 400, 400, '7300', '15/09/2026', '15/09/2026', 1, 1, 1, 2000, 1)")
        Assert.Equal("No existen comprobantes para la integración!", proceso.Retenciones(1, 1, 0, 0, 1, 731, Septiembres(731), 3, "30/09/2026"))
    End Sub

    <Fact>
    Public Sub AjustesProponenLaPerdidaAlDebeYLaMercaderiaAlHaber()
        Maestros(422)
        Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE, ESTADO) " & _
            "VALUES(4220, 1, 422, 402, 4220, '15/02/2026', 1, 1, 1, 0, NULL) " & _
            "INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(4220, 400, 2, 600)")
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.Ajustes(1, 1, 17, 0, 1, 422, 0, Fecha("15/02/2026"), 1, "15/02/2026"))
        Assert.Equal("1401 0 1200|5601 1200 0", PropuestaDe("CODAJUSTE", 4220))
        ' Mensual: septiembre de 2025 y septiembre de 2026 dan un asiento cada uno.
        Maestros(663)
        Ejecutar("IF NOT EXISTS (SELECT * FROM CONCEPTO WHERE CODCONCEPTO = 663) INSERT INTO CONCEPTO(CODCONCEPTO, DESCONCEPTO) VALUES(663, 'AJUSTE') " & _
            "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE IN (6630, 6631) DELETE FROM AJUSTE WHERE CODAJUSTE IN (6630, 6631)")
        For Each ajuste As Object() In New Object()() {New Object() {6630, "15/09/2025", 2}, New Object() {6631, "15/09/2026", 3}}
            Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODCONCEPTO, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE, ESTADO) " & _
                "VALUES(@0, 1, 663, 402, 663, @0, @1, 1, 1, 1, 0, NULL) INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 400, @2, 600)", ajuste)
        Next
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.Ajustes(1, 1, 17, 0, 1, 663, 0, Septiembres(663), 3, "30/09/2026"))
        Assert.Equal("1401 0 1200|5601 1200 0", PropuestaDe("CODAJUSTE", 6630))
    End Sub

    <Fact>
    Public Sub OrdenesDeProduccionPasanLaMateriaPrimaAlProducto()
        Maestros(423)
        Ejecutar("INSERT INTO ORDENPRODUCCION(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4230, 1, 423, '4230', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4230, 400, 401, 10, 150) " & _
            "INSERT INTO ORDENPRODUCCIONDERIVADO(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4231, 1, 423, '4231', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONDERIVADOMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4231, 400, 401, 10, 160) " & _
            "INSERT INTO ORDENPRODUCCIONFABRICA(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4232, 1, 423, '4232', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONDETALLEFABRICA(CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4232, 400, 10, 170) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMAFABRICA(CODORDENPRODUCCION, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4232, 401, 10, 170) " & _
            "INSERT INTO ORDENPRODCOCINADO(CODORDENPROD, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4233, 1, 423, '4233', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODCOCINADOMP(CODORDENPROD, CODPRODUCTO, CODPRODUCTOMP, CANTIDAD, COSTO) VALUES(4233, 400, 401, 10, 180)")
        Dim integrado As String = "Se han Integrado 1 Comprobantes..."
        Assert.Equal(integrado, proceso.OrdenProduccionBalanceados(1, 1, 28, 0, 1, 423, 0, Fecha("16/02/2026"), 1, "16/02/2026"))
        Assert.Equal(integrado, proceso.OrdenProduccionDerivados(1, 1, 28, 0, 1, 423, 0, Fecha("16/02/2026"), 1, "16/02/2026"))
        Assert.Equal(integrado, proceso.OrdenProduccionFabrica(1, 1, 28, 0, 1, 423, 0, Fecha("16/02/2026"), 1, "16/02/2026"))
        Assert.Equal(integrado, proceso.OrdenProduccionCocinados(1, 1, 28, 0, 1, 423, 0, Fecha("16/02/2026"), 1, "16/02/2026"))
        ' Al debe la mercadería del producto, al haber la de la materia prima: cantidad x costo.
        Assert.Equal("1401 1500 0|1402 0 1500", PropuestaDe("CODORDENPRODUCCION", 4230))
        Assert.Equal("1401 1600 0|1402 0 1600", PropuestaDe("CODORDENPRODUCCIONDERIVADO", 4231))
        Assert.Equal("1401 1700 0|1402 0 1700", PropuestaDe("CODORDENPRODUCCIONFABRICA", 4232))
        Assert.Equal("1401 1800 0|1402 0 1800", PropuestaDe("CODORDENPRODCOCINADO", 4233))
        ' Por sucursal: la orden 4234, con una materia prima sin cuenta de mercadería, queda fuera del asiento de su día y no se une a él.
        Maestros(687)
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA) VALUES(687, 1, 'SIN CUENTA', 410) " & _
            "INSERT INTO ORDENPRODUCCIONFABRICA(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4234, 1, 687, '4234', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONDETALLEFABRICA(CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4234, 400, 10, 190) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMAFABRICA(CODORDENPRODUCCION, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4234, 401, 5, 190) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMAFABRICA(CODORDENPRODUCCION, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4234, 687, 5, 190) " & _
            "INSERT INTO ORDENPRODUCCIONFABRICA(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4235, 1, 687, '4235', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONDETALLEFABRICA(CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4235, 400, 10, 170) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMAFABRICA(CODORDENPRODUCCION, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(4235, 401, 10, 170)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.OrdenProduccionFabrica(1, 1, 28, 0, 1, 687, 0, Fecha("16/02/2026") & "AND OP.CODSUCURSAL = 687 ", 2, "16/02/2026"))
        Assert.Equal("1401 1700 0|1402 0 1700", PropuestaDe("CODORDENPRODUCCIONFABRICA", 4235))
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODORDENPRODUCCIONFABRICA = 4234"))
        ' Mensuales: septiembre de 2025 y septiembre de 2026 dan un asiento cada uno.
        Maestros(664)
        Ejecutar("DELETE FROM ORDENPRODUCCIONMATERIAPRIMA WHERE CODORDENPRODUCCION IN (6640, 6641) DELETE FROM ORDENPRODUCCION WHERE CODORDENPRODUCCION IN (6640, 6641) " & _
            "DELETE FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA WHERE CODORDENPRODUCCION IN (6640, 6641) DELETE FROM ORDENPRODUCCIONDERIVADO WHERE CODORDENPRODUCCION IN (6640, 6641)")
        For Each orden As Object() In New Object()() {New Object() {6640, "16/09/2025", 10}, New Object() {6641, "16/09/2026", 20}}
            Ejecutar("INSERT INTO ORDENPRODUCCION(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 664, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO ORDENPRODUCCIONMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(@0, 400, 401, @2, 150) " & _
                "INSERT INTO ORDENPRODUCCIONDERIVADO(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 664, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO ORDENPRODUCCIONDERIVADOMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(@0, 400, 401, @2, 160)", orden)
        Next
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.OrdenProduccionBalanceados(1, 1, 28, 0, 1, 664, 0, Septiembres(664), 3, "30/09/2026"))
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.OrdenProduccionDerivados(1, 1, 28, 0, 1, 664, 0, Septiembres(664), 3, "30/09/2026"))
        Assert.Equal("1401 1500 0|1402 0 1500", PropuestaDe("CODORDENPRODUCCION", 6640))
        Assert.Equal("1401 1600 0|1402 0 1600", PropuestaDe("CODORDENPRODUCCIONDERIVADO", 6640))
        ' Mensuales: marzo de 2025 y marzo de 2026 de la sucursal 680 dan una propuesta cada uno.
        Maestros(680)
        Ejecutar("DELETE FROM ORDENPRODUCCIONFABRICA WHERE CODORDENPRODUCCION IN (6800, 6801) DELETE FROM ORDENPRODUCCIONDETALLEFABRICA WHERE CODORDENPRODUCCION IN (6800, 6801) " & _
            "DELETE FROM ORDENPRODUCCIONMATERIAPRIMAFABRICA WHERE CODORDENPRODUCCION IN (6800, 6801) DELETE FROM ORDENPRODCOCINADO WHERE CODORDENPROD IN (6800, 6801) " & _
            "DELETE FROM ORDENPRODCOCINADOMP WHERE CODORDENPROD IN (6800, 6801)")
        For Each orden As Object() In New Object()() {New Object() {6800, "06/03/2025", 10}, New Object() {6801, "06/03/2026", 20}}
            Ejecutar("INSERT INTO ORDENPRODUCCIONFABRICA(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 680, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO ORDENPRODUCCIONDETALLEFABRICA(CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(@0, 400, @2, 170) " & _
                "INSERT INTO ORDENPRODUCCIONMATERIAPRIMAFABRICA(CODORDENPRODUCCION, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(@0, 401, @2, 170) " & _
                "INSERT INTO ORDENPRODCOCINADO(CODORDENPROD, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 680, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO ORDENPRODCOCINADOMP(CODORDENPROD, CODPRODUCTO, CODPRODUCTOMP, CANTIDAD, COSTO) VALUES(@0, 400, 401, @2, 180)", orden)
        Next
        Dim meses As String = "AND FECHA >= CAST('01/03/2025' AS DATETIME) AND FECHA <= CAST('31/03/2026' AS DATETIME) AND OP.CODSUCURSAL = 680 "
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.OrdenProduccionFabrica(1, 1, 28, 0, 1, 680, 0, meses, 3, "31/03/2026"))
        Assert.Equal("Se han Integrado 2 Comprobantes...", proceso.OrdenProduccionCocinados(1, 1, 28, 0, 1, 680, 0, meses, 3, "31/03/2026"))
        Assert.Equal("1401 1700 0|1402 0 1700", PropuestaDe("CODORDENPRODUCCIONFABRICA", 6800))
        Assert.Equal("1401 1800 0|1402 0 1800", PropuestaDe("CODORDENPRODCOCINADO", 6800))
    End Sub

    <Fact>
    Public Sub ProduccionesYTransferenciasDePollosPasanLoIngresadoALoProducido()
        Maestros(424)
        Ejecutar("IF NOT EXISTS (SELECT * FROM PRODUCCIONCONFIG) INSERT INTO PRODUCCIONCONFIG(CODEMPRESA, CODSUBPRODUCTO, CODPOLLO, CODPOLLITO) VALUES(1, 0, 401, 400) " & _
            "INSERT INTO FAMILIA(CODFAMILIA, NUMFAMILIA, DESFAMILIA) VALUES(424, '9', 'GRASERIA') " & _
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODFAMILIA, CUENTAVENTA, CUENTAMERCADERIA) VALUES(424, 1, 'GRASA', 424, 4304, 1405) " & _
            "INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4240, 1, 424, '4240', '17/02/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(4240, 401, 10, 20, 100) " & _
            "INSERT INTO PRODUCCIONMATADEROSUB(CODPRODUCCIONSUB, CODEMPRESA, CODSUCURSAL, NUMPRODUCCIONSUB, FECHAPRODSUB, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4241, 1, 424, '4241', '17/02/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROSUBINGRESO(CODPRODUCCIONSUB, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4241, 401, 5, 100) " & _
            "INSERT INTO PRODUCCIONHUEVO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODFIN, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4242, 1, 424, '4242', '17/02/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONHUEVOINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4242, 401, 8, 100) " & _
            "INSERT INTO PRODUCCIONHUEVOSALIDA(CODPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4242, 400, 8, 100) " & _
            "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA, CODMONEDA, COTIZACION1, COTIZACION2, CODUSUARIO) " & _
            "VALUES(4243, 1, 424, 424, 400, '4243', '17/02/2026', 1, 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONPOLLODETALLE(CODTRANSFERENCIA) VALUES(4243) " & _
            "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO) VALUES(4243, 401, 10, 70)")
        ' Otra producción de matadero con un producto sin cuenta de mercadería queda afuera ella sola.
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO) VALUES(681, 1, 'SIN CUENTA') " & _
            "INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4244, 1, 424, '4244', '16/02/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(4244, 681, 10, 20, 100)")
        Assert.Equal("Registros Generados 1 ...", proceso.ProduccionMatadero(1, 1, 27, 0, 1, 424, 0, Fecha("17/02/2026"), 1, "17/02/2026"))
        Ejecutar("DELETE FROM PRODUCCIONMATADEROINGRESO WHERE CODPRODUCCION = 4244 DELETE FROM PRODUCCIONMATADERO WHERE CODPRODUCCION = 4244")
        ' Otra grasería del día con un producto sin cuenta de mercadería queda fuera, y la 4241 se integra igual.
        Ejecutar("INSERT INTO PRODUCCIONMATADEROSUB(CODPRODUCCIONSUB, CODEMPRESA, CODSUCURSAL, NUMPRODUCCIONSUB, FECHAPRODSUB, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(4244, 1, 424, '4244', '17/02/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROSUBINGRESO(CODPRODUCCIONSUB, CODPRODUCTO, CANTIDAD, COSTO) VALUES(4244, 681, 5, 100)")
        Assert.Equal("Registros Generados 1 ...", proceso.ProduccionGraseria(1, 1, 27, 0, 1, 424, 0, Fecha("17/02/2026"), 1, "17/02/2026"))
        Assert.Equal("", PropuestaDe("CODPRODUCCIONMATADEROSUB", 4244))
        Ejecutar("DELETE FROM PRODUCCIONMATADEROSUBINGRESO WHERE CODPRODUCCIONSUB = 4244")
        Assert.Equal("Registros Generados...", proceso.ProduccionPollitos(1, 1, 27, 0, 1, 424, 0, Fecha("17/02/2026"), 1, "17/02/2026"))
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.TrProduccionPollito(1, 1, 16, 0, 1, 424, 0, Fecha("17/02/2026"), 1, "17/02/2026", _
            "AND TR.FECHATRANSFERENCIA >= CAST('17/02/2026' AS DATETIME) AND TR.FECHATRANSFERENCIA <= CAST('17/02/2026' AS DATETIME) "))
        ' Una segunda corrida no vuelve a proponer la transferencia ya propuesta.
        Assert.Equal("No existen comprobantes para la integración!", proceso.TrProduccionPollito(1, 1, 16, 0, 1, 424, 0, Fecha("17/02/2026"), 1, "17/02/2026", _
            "AND TR.FECHATRANSFERENCIA >= CAST('17/02/2026' AS DATETIME) AND TR.FECHATRANSFERENCIA <= CAST('17/02/2026' AS DATETIME) "))
        ' Matadero: al pollo faenado de la configuración; grasería: a la mercadería de la familia 9; pollitos: de la cuenta extra de lo ingresado.
        Assert.Equal("1402 0 1000|1404 1000 0", PropuestaDe("CODPRODUCCIONMATADERO", 4240))
        Assert.Equal("1402 0 500|1405 500 0", PropuestaDe("CODPRODUCCIONMATADEROSUB", 4241))
        Assert.Equal("1401 800 0|1403 0 800", PropuestaDe("CODPRODUCCIONHUEVO", 4242))
        ' Transferencia de pollos vivos: a la mercadería del pollo desde la del pollito.
        Assert.Equal("1401 0 700|1402 700 0", PropuestaDe("CODTRANSFERENCIA", 4243))
        ' Mensuales: marzo de 2025 y marzo de 2026 de la sucursal 681 dan una propuesta cada uno.
        Maestros(681)
        Ejecutar("DELETE FROM PRODUCCIONMATADERO WHERE CODPRODUCCION IN (6810, 6811) DELETE FROM PRODUCCIONMATADEROINGRESO WHERE CODPRODUCCION IN (6810, 6811) " & _
            "DELETE FROM PRODUCCIONMATADEROSUB WHERE CODPRODUCCIONSUB IN (6810, 6811) DELETE FROM PRODUCCIONMATADEROSUBINGRESO WHERE CODPRODUCCIONSUB IN (6810, 6811) " & _
            "DELETE FROM PRODUCCIONHUEVO WHERE CODPRODUCCION IN (6810, 6811) DELETE FROM PRODUCCIONHUEVOINGRESO WHERE CODPRODUCCION IN (6810, 6811) " & _
            "DELETE FROM PRODUCCIONHUEVOSALIDA WHERE CODPRODUCCION IN (6810, 6811)")
        For Each produccion As Object() In New Object()() {New Object() {6810, "06/03/2025", 10}, New Object() {6811, "06/03/2026", 20}}
            Ejecutar("INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 681, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(@0, 401, @2, 20, 100) " & _
                "INSERT INTO PRODUCCIONMATADEROSUB(CODPRODUCCIONSUB, CODEMPRESA, CODSUCURSAL, NUMPRODUCCIONSUB, FECHAPRODSUB, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 681, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO PRODUCCIONMATADEROSUBINGRESO(CODPRODUCCIONSUB, CODPRODUCTO, CANTIDAD, COSTO) VALUES(@0, 401, @2, 50) " & _
                "INSERT INTO PRODUCCIONHUEVO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODFIN, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 681, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO PRODUCCIONHUEVOINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(@0, 401, @2, 80) " & _
                "INSERT INTO PRODUCCIONHUEVOSALIDA(CODPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO) VALUES(@0, 400, @2, 80)", produccion)
        Next
        Dim meses As String = "AND FECHA >= CAST('01/03/2025' AS DATETIME) AND FECHA <= CAST('31/03/2026' AS DATETIME) AND M.CODSUCURSAL = 681 "
        Assert.Equal("Registros Generados 2 ...", proceso.ProduccionMatadero(1, 1, 27, 0, 1, 681, 0, meses, 3, "31/03/2026"))
        Assert.Equal("Registros Generados 2 ...", proceso.ProduccionGraseria(1, 1, 27, 0, 1, 681, 0, meses, 3, "31/03/2026"))
        Assert.Equal("Registros Generados...", proceso.ProduccionPollitos(1, 1, 27, 0, 1, 681, 0, meses, 3, "31/03/2026"))
        Assert.Equal("1402 0 1000|1404 1000 0", PropuestaDe("CODPRODUCCIONMATADERO", 6810))
        Assert.Equal("1402 0 500|1405 500 0", PropuestaDe("CODPRODUCCIONMATADEROSUB", 6810))
        Assert.Equal("1401 800 0|1403 0 800", PropuestaDe("CODPRODUCCIONHUEVO", 6810))
    End Sub

    <Fact>
    Public Sub TransferenciaCajaProponeLaCajaDestinoAlDebeYLaOrigenAlHaber()
        Maestros(425)
        Ejecutar("INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('4251', 425, 1108) " & _
            "INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('4252', 425, 1109) " & _
            "INSERT INTO TIPOEGRESO(CODTIPOEGRESO, DESTIPOEGRESO, CODPLANCUENTA) VALUES(425, 'TRANSFERENCIA', 1109) " & _
            "INSERT INTO CAJAINGRESOS(CODINGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, FECINGRESO, IMPORTE, COTIZACION1) VALUES(4250, 1, '4252', 400, '18/02/2026', 40000, 1) " & _
            "INSERT INTO CAJAEGRESOS(CODEGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, CODTIPOEGRESO, CODINGRESOTRANSF, FECHAMOVIMIENTO, FECHAEGRESO, IMPORTE, COTIZACION1, CODMONEDA) " & _
            "VALUES(4250, 1, '4251', 400, 425, 4250, '18/02/2026', '18/02/2026', 40000, 1, 1)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.TransferenciaCaja(1, 1, 0, 0, 1, 425, 0, Fecha("18/02/2026"), 1))
        Assert.Equal("1108 0 40000|1109 40000 0", PropuestaDe("CODEGRESO", 4250))
    End Sub

    <Fact>
    Public Sub AplicacionesDePagosYCobrosPasanElAnticipoALaCuentaCorriente()
        Maestros(426)
        Pago(4260, 426, "01/02/2026", 1, 1, 30000, 0)
        Cobranza(4261, 426, "01/02/2026", 1, 1, 20000, 0)
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, NUMCOMPRA, FECHACOMPRA) VALUES(4260, 1, 426, 400, '4260', '01/02/2026') " & _
            "INSERT INTO APLICACIONRECIBOPAGO(CODAPLICACION, CODPAGANZAS, CODCOMPRA, CODPAGOAFECTADA, FECHAAPLICACION, IMPMONPAGO) VALUES(4260, 4260, 4260, 4260, '19/02/2026', 30000) " & _
            "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODCOBRANZA, CODAFECTADA, FECHAAPLICACION, IMPMONCOBRO, COTIZACION1REC) VALUES(4261, 4261, 4261, '19/02/2026', 20000, 1)")
        Assert.Equal("Se han Integrado 1 Comprobantes...", proceso.PagosAProveedoresAplicacion(1, 1, 0, 0, 1, 426, 0, Fecha("19/02/2026"), ""))
        proceso.CobrosAClientesAplicacion(1, 1, 0, 0, 1, 426, 0, Fecha("19/02/2026"), 1)
        ' Pago: proveedor al debe, anticipo al proveedor (1201) al haber; cobro: anticipo del cliente (2301) al debe, cliente al haber.
        Assert.Equal("1201 0 30000|2101 30000 0", PropuestaDe("CODAPLICACION", 4260))
        Assert.Equal("1301 0 20000|2301 20000 0", PropuestaDe("CODAPLICACIONC", 4261))
        ' Un cobro aplicado a dos facturas queda unido con las dos: otra corrida no lo vuelve a pasar.
        Maestros(740)
        Cobranza(7400, 740, "20/02/2026", 1, 1, 30000, 0)
        Ejecutar("INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODCOBRANZA, CODAFECTADA, FECHAAPLICACION, IMPMONCOBRO, COTIZACION1REC) VALUES(7400, 7400, 7400, '20/02/2026', 10000, 1) " & _
            "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODCOBRANZA, CODAFECTADA, FECHAAPLICACION, IMPMONCOBRO, COTIZACION1REC) VALUES(7400, 7400, 7401, '20/02/2026', 20000, 1)")
        proceso.CobrosAClientesAplicacion(1, 1, 0, 0, 1, 740, 0, Fecha("20/02/2026"), 1)
        proceso.CobrosAClientesAplicacion(1, 1, 0, 0, 1, 740, 0, Fecha("20/02/2026"), 1)
        Assert.Equal("1301 0 30000|2301 30000 0", PropuestaDe("CODAPLICACIONC", 7400))
        ' Resumido por día: cada cliente lleva al debe su propia cuenta de anticipos.
        Cobranza(7401, 740, "21/02/2026", 1, 1, 10000, 0)
        Cobranza(7402, 740, "21/02/2026", 1, 1, 5000, 0)
        Ejecutar("IF NOT EXISTS (SELECT * FROM CLIENTES WHERE CODCLIENTE = 7400) INSERT INTO CLIENTES(CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODPLANCUENTA, " & _
            "CODPLANCTAANTICIPO, CODTIPOCLIENTE) VALUES(7400, 1, '7400', 'CLIENTE', 'DOS', 1302, 2302, 400) UPDATE COBRANZAS SET CODCLIENTE = 7400 WHERE CODCOBRANZA = 7402 " & _
            "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODCOBRANZA, CODAFECTADA, FECHAAPLICACION, IMPMONCOBRO, COTIZACION1REC) VALUES(7401, 7401, 7402, '21/02/2026', 10000, 1) " & _
            "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODCOBRANZA, CODAFECTADA, FECHAAPLICACION, IMPMONCOBRO, COTIZACION1REC) VALUES(7402, 7402, 7403, '21/02/2026', 5000, 1)")
        proceso.CobrosAClientesAplicacion(1, 1, 0, 0, 1, 740, 0, Fecha("21/02/2026"), 2)
        Assert.Equal("1301 0 10000|1302 0 5000|2301 10000 0|2302 5000 0", PropuestaDe("CODAPLICACIONC", 7401))
    End Sub

    <Fact>
    Public Sub VentasClientesYComprasProveedoresPasanAlLibroLosComprobantesSinDetalle()
        Maestros(427)
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO, TIPOVENTA) VALUES(4270, 1, 427, 400, 400, '4270', '20/02/2026', 1, 1, 1, 1, 1, 0, 100000, 10000, 1, 1) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA) VALUES(4271, 1, 427, 400, 400, 400, '4271', '20/02/2026', 5, 1, 1, 1, 0, 50000, 5000) " & _
            "INSERT INTO MAGICIVA(CODVENTA, CODIVA, IMPORTE, IMPUESTO) VALUES(4270, 410, 110000, 10000) " & _
            "INSERT INTO MAGICIVA(CODCOMPRA, CODIVA, IMPORTE, IMPUESTO) VALUES(4271, 410, 55000, 5000)")
        Dim culminado As String = "El proceso de integración ha culminado satisfactoriamente!"
        Assert.Equal(culminado, proceso.VentasClientes(1, 1, 0, Fecha("20/02/2026"), 427))
        Assert.Equal(culminado, proceso.ComprasProveedores(1, 1, 0, Fecha("20/02/2026"), 427))
        ' Venta: cliente al debe por el total, la cuenta de ventas gravadas de los parámetros al haber sin IVA.
        Assert.Equal("1301 110000 0|4301 100000 1", Texto("SELECT D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO FROM CONVENTAS C " & _
            "INNER JOIN CONVENTASDETALLE D ON C.CODCONVENTAS = D.CODCONVENTAS WHERE C.CODVENTA = 4270 ORDER BY D.CONLINEA"))
        ' El libro guarda el tipo de IVA de la venta.
        Assert.Equal("1", Texto("SELECT TIPOIVA FROM CONVENTAS WHERE CODVENTA = 4270"))
        ' Compra: el tipo de gasto al debe sin IVA, el proveedor al haber por el total.
        Assert.Equal("5501 50000 0|2101 55000 1", Texto("SELECT D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO FROM CONCOMPRAS C " & _
            "INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA = 4271 ORDER BY D.CONLINEA"))
        ' Dos meses en una corrida: el libro numera las ventas por su fecha, no por el texto dd/mm/aaaa.
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO) VALUES(@0, 1, 427, 400, 400, CONVERT(VARCHAR, @0), @1, 1, 1, 1, 1, 5, 1000, 0, 0, 1)", 4272, "05/03/2026")
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO) VALUES(@0, 1, 427, 400, 400, CONVERT(VARCHAR, @0), @1, 1, 1, 1, 1, 5, 1000, 0, 0, 1)", 4273, "10/02/2026")
        Assert.Equal(culminado, proceso.VentasClientes(1, 1, 0, "AND FECHA >= CAST('10/02/2026' AS DATETIME) AND FECHA <= CAST('05/03/2026' AS DATETIME) AND S.CODSUCURSAL = 427 ", 427))
        Assert.Equal("4273|4272", Texto("SELECT CODVENTA FROM CONVENTAS WHERE CODVENTA IN (4272, 4273) ORDER BY NUMVENTA"))
    End Sub

    ''' <summary>El filtro de la pantalla de septiembre de 2025 a septiembre de 2026, con la sucursal de la prueba.</summary>
    Private Function Septiembres(ByVal codSucursal As Long) As String
        Return "AND FECHA >= CAST('01/09/2025' AS DATETIME) AND FECHA <= CAST('30/09/2026' AS DATETIME) AND S.CODSUCURSAL = " & codSucursal & " "
    End Function

End Class
