Imports Xunit

''' <summary>
''' Los procesos de WelriTix.IntegracionContable tal como los llaman sus pantallas: el filtro de
''' fechas sobre la columna del documento, la empresa 1 y el usuario 1.
''' </summary>
Public Class IntegracionContableTests
    Implements IClassFixture(Of Limpieza)

    ''' <summary>
    ''' One integration object per test-class instance. xUnit builds a new instance of the class for
    ''' every test, so the public fields set by some tests (sucursal, condiciones, cenCosto,
    ''' porcentajeIva, coheficienteIva, fechaasiento) do not carry into the next test. Within one
    ''' test they stay set for every later call on this object.
    ''' </summary>
    Private integracion As New WelriTix.IntegracionContable

    ''' <summary>El filtro de un solo día que arman las pantallas sobre la columna dada.</summary>
    Private Function Dia(ByVal columna As String, ByVal fecha As String) As String
        ' Both bounds use the same date, so the filter keeps one calendar day when the stored
        ' dates carry no time part. Dates such as '13/04/2026' only convert if the database reads
        ' the text day first, as every date in these tests assumes. The trailing space lets
        ' callers append further conditions, for example the importation filter in CompraDeStock.
        Return "AND " & columna & " >= CAST('" & fecha & "' AS DATETIME) AND " & columna & " <= CAST('" & fecha & "' AS DATETIME) "
    End Function

    ''' <summary>
    ''' Traspasa a contabilidad las propuestas de la sucursal, como la pantalla de traspaso, y las
    ''' revierte con la reversión dada; devuelve lo que dice la reversión. Luego no queda traspasada ninguna.
    ''' </summary>
    Private Function TraspasarYRevertir(ByVal numSucursal As String, ByVal reversion As Func(Of String)) As String
        ' Apertura uses IF NOT EXISTS, so calling it again in each test that transfers adds no
        ' second opening entry.
        Apertura()
        ' Sucursal puts the same branch number on both ends of the range, so only that branch's
        ' proposals are transferred, for company 1 and user 1. The exact message is asserted so
        ' that a transfer that fails stops the test before the reversal runs.
        Assert.Equal("Registros traspasados", New WelriTix.welriTix().TraspasoAContabilidad(Sucursal(numSucursal), 1, 1))
        ' The reversal runs only after the transfer, so it is tested against proposals that
        ' already carry an accounting entry.
        Dim mensaje As String = reversion()
        ' The join through SUCURSAL filters by the branch number as text, matching what was
        ' transferred. Any proposal of that branch still holding a CODASIENTOCONTA means the
        ' reversal left a transferred row behind.
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTO M INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL WHERE S.NUMSUCURSAL = @0 AND M.CODASIENTOCONTA IS NOT NULL", numSucursal))
        ' The reversal's own text is returned so that each caller can assert its wording.
        Return mensaje
    End Function

    <Fact>
    Public Sub ComprasStockYComprasProveedoresPasanAlLibroDeCompras()
        ' Maestros creates branch 501 with its cost center, plus the shared masters if the
        ' database does not have them yet; later calls find them and skip.
        Maestros(501)
        ' Two purchases on the same day. Purchase 5010 is a stock purchase of 2 units at 55000
        ' gross, totalling 110000 with 10000 VAT on a base of 100000. Purchase 5011 is a supplier
        ' purchase with expense type 400 and ESTADO 5, whose 5000 VAT lives only in its MAGICIVA
        ' row of 55000.
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA) VALUES(5010, 1, 501, 400, 400, '5010', '01/04/2026', 1, 1, 1, 1, 110000, 10000, 100000, 0) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, COSTOUNITARIO, IVA, [DESC]) VALUES(5010, 400, 2, 55000, 50000, 10, 0) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA) VALUES(5011, 1, 501, 400, 400, 400, '5011', '01/04/2026', 5, 1, 1, 1, 0, 50000, 5000) " & _
            "INSERT INTO MAGICIVA(CODCOMPRA, CODIVA, IMPORTE, IMPUESTO) VALUES(5011, 410, 55000, 5000)")
        ' The same one-day filter, on alias C, serves both processes and both reversals below.
        Dim fecha As String = Dia("C.FECHACOMPRA", "01/04/2026")
        ' The singular count means the stock process takes just one of the two purchases of the
        ' day. The check at the end of the document shows that it is 5010.
        Assert.Equal("Se ha Integrado 1 Comprobante ...", integracion.ComprasStock(1, 1, 0, fecha))
        ' The supplier process reports success with a different fixed message, which is asserted
        ' word for word.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.ComprasProveedores(1, 1, 0, fecha))
        ' Stock: mercadería sin IVA al debe, proveedor al haber; proveedores: el tipo de gasto al debe.
        Assert.Equal("5010 1401 100000 0|5010 2101 110000 1|5011 5501 50000 0|5011 2101 55000 1", Texto("SELECT C.CODCOMPRA, D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, " & _
            "D.TIPOMOVIMIENTO FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA IN (5010, 5011) ORDER BY C.CODCOMPRA, D.CONLINEA"))
        ' Texto returns keys as "a|b", and the Replace turns that into "a, b" for an IN list. The
        ' keys must be read now, because the reversals below delete these CONCOMPRAS rows and the
        ' final count could not find them afterwards.
        Dim libro As String = Texto("SELECT CODCONCOMPRA FROM CONCOMPRAS WHERE CODCOMPRA IN (5010, 5011)").Replace("|", ", ")
        ' 15000 = 10000 VAT of the stock purchase + 5000 of the supplier purchase. Both book
        ' entries therefore copy their VAT into MAGICIVA under their CODCONCOMPRA.
        Assert.Equal("15000", Texto("SELECT SUM(IMPUESTO) FROM MAGICIVA WHERE CODCONCOMPRA IN (" & libro & ")"))
        ' Las reversiones del libro quitan lo que aún no pasó a asientos, con su IVA.
        Assert.Equal(" Registros eliminados correctamente", integracion.EliminarIntegracionComprasStock(1, fecha))
        ' The supplier reversal takes the same filter and returns the same leading-space message
        ' as the stock reversal.
        Assert.Equal(" Registros eliminados correctamente", integracion.EliminarIntegracionComprasProveedores(1, fecha))
        ' Both counts must be zero: the book headers of 5010 and 5011 and the MAGICIVA rows found
        ' through the keys captured earlier.
        Assert.Equal("0 0", Texto("SELECT COUNT(*), (SELECT COUNT(*) FROM MAGICIVA WHERE CODCONCOMPRA IN (" & libro & ")) FROM CONCOMPRAS WHERE CODCOMPRA IN (5010, 5011)"))
        ' Una compra sin centro de costo no toma el centro de la compra anterior.
        For Each compra As Object() In New Object()() {New Object() {5012, 501}, New Object() {5013, DBNull.Value}}
            ' Purchase 5012 (center 501) is inserted before 5013 (NULL center) on the same day. A
            ' process that reused the previous row's center would therefore show 501 for 5013.
            Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, CODCENTRO, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, " & _
                "COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA) VALUES(@0, 1, 501, 400, 400, 400, @1, CONVERT(VARCHAR, @0), '09/04/2026', 5, 1, 1, 1, 0, 50000, 5000) " & _
                "INSERT INTO MAGICIVA(CODCOMPRA, CODIVA, IMPORTE, IMPUESTO) VALUES(@0, 410, 55000, 5000)", compra(0), compra(1))
        Next
        ' Only 09/04/2026 is integrated, so the earlier purchases of 01/04 cannot affect the
        ' result.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.ComprasProveedores(1, 1, 0, Dia("C.FECHACOMPRA", "09/04/2026")))
        ' The book stores 0 for the purchase without a center. A NULL would render as an empty
        ' value through Texto and fail this check.
        Assert.Equal("5012 501|5013 0", Texto("SELECT CODCOMPRA, CODCENTRO FROM CONCOMPRAS WHERE CODCOMPRA IN (5012, 5013) ORDER BY CODCOMPRA"))
    End Sub

    ''' <summary>
    ''' Una compra del proveedor 400 con el producto 400 (mercadería 1401) y la materia prima 401 (1402), IVA 10 %
    ''' incluido en el costo; integrada como la pantalla Compras › Stock, devuelve el libro "cuenta importe movimiento|...".
    ''' </summary>
    Private Function CompraDeStock(ByVal codCompra As Long, ByVal fecha As String, ByVal importacion As Integer, ByVal codMoneda As Long, ByVal cotizacion As Decimal, _
        ByVal costo400 As Decimal, ByVal costo401 As Decimal, ByVal iva As Decimal, ByVal total As Decimal) As String
        ' Every call uses branch 512; Maestros skips the inserts when the branch already exists,
        ' so one test can call this helper more than once.
        Maestros(512)
        ' BASEIMPONIBLE is computed in SQL as cost400 + cost401 − iva. For the local case that is
        ' 550000 + 440000 − 90000 = 900000; for the import case it is 2200 + 1100 − 300 = 3000.
        ' Both detail lines are 1 unit at 10 % VAT with averaging factor 1. The import account
        ' 2102 is set in CONFIGURACION before the process reads it.
        Ejecutar("UPDATE CONFIGURACION SET CUENTAIMPORTACION = 2102 WHERE CODEMPRESA = 1 " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA, IMPORTACION) VALUES(@0, 1, 512, 400, 400, CONVERT(VARCHAR, @0), @1, 1, @3, @4, 1, @8, @7, @5 + @6 - @7, 0, @2) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA, [DESC], FACTORPROMEDIO) VALUES(@0, 400, 1, @5, 10, 0, 1) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA, [DESC], FACTORPROMEDIO) VALUES(@0, 401, 1, @6, 10, 0, 1)", _
            codCompra, fecha, importacion, codMoneda, cotizacion, costo400, costo401, iva, total)
        ' With importacion = 1 only imports are taken. Otherwise ISNULL treats a missing flag as
        ' local and excludes imports. Either way, exactly one voucher must be integrated.
        Assert.Equal("Se ha Integrado 1 Comprobante ...", integracion.ComprasStock(1, 1, 0, Dia("C.FECHACOMPRA", fecha) & _
            If(importacion = 1, "AND C.IMPORTACION = 1 ", "AND ISNULL(C.IMPORTACION, 0) <> 1 ")))
        ' Lines are ordered by CONLINEA, so the expected string follows the order in which the
        ' book wrote them.
        Return Texto("SELECT D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA " & _
            "WHERE C.CODCOMPRA = @0 ORDER BY D.CONLINEA", codCompra)
    End Function

    <Fact>
    Public Sub ComprasStockLocalesLlevaACadaCuentaDeMercaderiaSoloSusProductos()
        ' 550.000 y 440.000 con IVA: 500.000 y 400.000 a sus cuentas, el proveedor por el total.
        Assert.Equal("1401 500000 0|1402 400000 0|2101 990000 1", CompraDeStock(5120, "13/04/2026", 0, 1, 1, 550000, 440000, 90000, 990000))
        ' The header keeps the purchase's TOTALIVA, 90000 = 50000 + 40000, the VAT inside 550000
        ' and 440000 at 10 %.
        Assert.Equal("90000", Texto("SELECT IMPORTEIVA FROM CONCOMPRAS WHERE CODCOMPRA = 5120"))
        ' Al contado, 20.000 exentos pagados con un cheque de 80.000 y 50.000 en efectivo: lo exento va una sola vez, en el cheque.
        Ejecutar("DELETE FROM COMPRASFORMAPAGO WHERE CODCOMPRA = 5122 " & _
            "INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(512, 1, 'CHE', 'CHEQUE', 1106) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALCOMPRA, TOTALIVA, BASEIMPONIBLE, TOTALEXENTA, IMPORTACION) VALUES(5122, 1, 512, 400, 400, '5122', '15/04/2026', 0, 1, 1, 1, 130000, 10000, 100000, 20000, 0) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA, [DESC], FACTORPROMEDIO) VALUES(5122, 400, 1, 110000, 10, 0, 1) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA, [DESC], FACTORPROMEDIO) VALUES(5122, 401, 1, 20000, 0, 0, 1) " & _
            "INSERT INTO COMPRASFORMAPAGO(CODCOMPRA, CODTIPOPAGO, COTIZACION1, IMPORTE) VALUES(5122, 512, 1, 80000) " & _
            "INSERT INTO COMPRASFORMAPAGO(CODCOMPRA, CODTIPOPAGO, COTIZACION1, IMPORTE) VALUES(5122, 400, 1, 50000)")
        ' Purchase 5122 is cash (MODALIDADPAGO 0) and local, so the book credits the payment forms
        ' instead of the supplier.
        Assert.Equal("Se ha Integrado 1 Comprobante ...", integracion.ComprasStock(1, 1, 0, Dia("C.FECHACOMPRA", "15/04/2026") & "AND ISNULL(C.IMPORTACION, 0) <> 1 "))
        ' Product 400 at 110000 with 10 % gives 100000 taxed on 1401, and product 401 at 0 % gives
        ' 20000 exempt on 1402. The cheque of 80000 splits into 20000 exempt and 60000 taxed,
        ' while cash carries 50000 taxed. Credits total 20000 + 60000 + 50000 = 130000, the same
        ' as 100000 + 20000 + 10000 VAT.
        Assert.Equal("1401 0 100000 0|1402 20000 0 0|1106 20000 60000 1|1105 0 50000 1", Texto("SELECT D.CODPLANCUENTA, D.IMPORTEEXENTO, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO " & _
            "FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA = 5122 ORDER BY D.CONLINEA"))
    End Sub

    ''' <summary>
    ''' Although the purchase is in currency 2 at 7000, the book amounts stay in the document's
    ''' dollars. 2200 / 1.1 = 2000 and 1100 / 1.1 = 1000; the base is 3000, and 2102 gets 3000 + 300
    ''' − 2000 = 1300.
    ''' </summary>
    <Fact>
    Public Sub ComprasStockImportacionesCuadraConElIvaDelDespacho()
        ' Una factura de US$ 2.000 que con los gastos cuesta 2.000 + 1.000 sin IVA, más US$ 300 de IVA: la cuenta de
        ' importación (2102) toma la diferencia y el IVA, 1.300, para que el debe (3.000 + 300) iguale al haber.
        Assert.Equal("1401 2000 0|1402 1000 0|2102 1300 1|2101 2000 1", CompraDeStock(5121, "14/04/2026", 1, 2, 7000, 2200, 1100, 300, 2000))
        ' IMPORTEIVA is the 300 passed as the purchase's TOTALIVA, not recomputed from the lines.
        Assert.Equal("300", Texto("SELECT IMPORTEIVA FROM CONCOMPRAS WHERE CODCOMPRA = 5121"))
    End Sub

    <Fact>
    Public Sub ComprasPrecioBrutoCuadraCadaCompraConSuProveedor()
        ' Branch 524 supplies the default cost center that the second purchase, which has no
        ' CODCENTRO, must receive.
        Maestros(524)
        ' Una compra por 99.000 con IVA a dos cuentas de mercadería y con su centro de costo; al día siguiente otra en una moneda de dos decimales, con centavos y sin centro.
        Ejecutar("IF NOT EXISTS (SELECT * FROM MONEDA WHERE CODMONEDA = 4630) INSERT INTO MONEDA(CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, DECIMALES) VALUES(4630, 1, '4630', 'DOLAR', 2) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2, CODCENTRO) " & _
            "VALUES(4640, 1, 524, 400, 400, '4640', '23/04/2026', 1, 1, 1, 1, 777) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA) VALUES(4640, 400, 1, 55000, 10) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA) VALUES(4640, 401, 1, 44000, 10) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, MODALIDADPAGO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(4641, 1, 524, 400, 400, '4641', '24/04/2026', 1, 4630, 7000, 1) " & _
            "INSERT INTO COMPRASDETALLE(CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOBRUTO, IVA) VALUES(4641, 400, 1, 55.55, 10)")
        ' This process reads its filters from public fields instead of parameters. sucursal holds
        ' a whole BETWEEN fragment, not a bare number.
        integracion.sucursal = "BETWEEN '524' AND '524'"
        ' The range spans both purchase days, 23 and 24 April, so both purchases go into one run.
        integracion.condiciones = "AND C.FECHACOMPRA >= CAST('23/04/2026' AS DATETIME) AND C.FECHACOMPRA <= CAST('24/04/2026' AS DATETIME) "
        ' The expected rows show this center only on 4641, which has no CODCENTRO; 4640 keeps its
        ' own 777.
        integracion.cenCosto = 524
        ' The VAT rate and coefficient are passed as text, the coefficient written with a comma as
        ' the decimal separator.
        integracion.porcentajeIva = "10"
        integracion.coheficienteIva = "1,1"
        ' The process returns the generic success message; the per-line results are checked in the
        ' query below.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.ComprasPrecioBruto(1, 1, 2))
        ' Cada cuenta sin IVA al debe, el proveedor por el total al haber; el IVA de toda la compra.
        Assert.Equal("4640 777 1401 50000 0|4640 777 1402 40000 0|4640 777 2101 99000 1|4641 524 1401 50.5 0|4641 524 2101 55.55 1", Texto("SELECT C.CODCOMPRA, C.CODCENTRO, " & _
            "D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, D.TIPOMOVIMIENTO FROM CONCOMPRAS C INNER JOIN CONCOMPRASDETALLE D ON C.CODCONCOMPRA = D.CODCONCOMPRA WHERE C.CODCOMPRA IN (4640, 4641) ORDER BY C.CODCOMPRA, D.CONLINEA"))
        ' 99000 − 90000 = 9000 for 4640. For 4641, 55.55 / 1.1 = 50.5, leaving 5.05 of VAT, kept
        ' with the currency's two decimals. The sum covers every MAGICIVA row of each book entry.
        Assert.Equal("4640 9000|4641 5.05", Texto("SELECT C.CODCOMPRA, SUM(M.IMPUESTO) FROM CONCOMPRAS C INNER JOIN MAGICIVA M ON C.CODCONCOMPRA = M.CODCONCOMPRA " & _
            "WHERE C.CODCOMPRA IN (4640, 4641) GROUP BY C.CODCOMPRA ORDER BY C.CODCOMPRA"))
    End Sub

    <Fact>
    Public Sub CobrosAClientesProponenLaCajaAlDebeYElClienteAlHaber()
        ' Branch 502 owns the cash box created next.
        Maestros(502)
        ' The cash box 502 and its mapping for payment form 400 both point to 1107. The 70000 cash
        ' income is linked to receipt 5020 through CAJAFACTURASCREDITO.
        Ejecutar("INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('502', 502, 1107) " & _
            "INSERT INTO CUENTACAJA(NUMCAJA, CODFORCOBRO, CODPLANCUENTA) VALUES('502', 400, 1107) " & _
            "INSERT INTO CAJAINGRESOS(CODINGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, FECINGRESO, IMPORTE, COTIZACION1) VALUES(5020, 1, '502', 400, '02/04/2026', 70000, 1) " & _
            "INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, CODINGRESO, CODFORCOBRO) VALUES(5020, 5020, 400)")
        ' The receipt is for 10 dollars at 7000, meaning 70000 in the main currency, matching the
        ' cash income.
        Cobranza(5020, 502, "02/04/2026", 2, 7000, 10, 1)
        ' The process takes its dates from the C O-aliased FECHACOBRO filter and returns the
        ' generic generated message.
        Assert.Equal("Registros Generados...", integracion.CobrosAClientes(1, 1, 18, 0, 1, 502, 0, Dia("CO.FECHACOBRO", "02/04/2026"), 1))
        ' The debit goes to 1105, the account of payment form 400, and not to the box's 1107. The
        ' amount is converted to 70000 and credited to the client's 1301.
        Assert.Equal("1105 70000 0|1301 0 70000", PropuestaDe("CODCOBRANZA", 5020))
        ' This reversal takes two filters: one on the proposal date (alias MA) and one on the
        ' receipt date (alias C).
        Assert.Equal(" Registros eliminados correctamente", TraspasarYRevertir("502", Function() integracion.EliminarAsientosCobranzas(1, 1, _
            " AND MA.FECHAASIENTO = CAST('02/04/2026' AS DATETIME) ", Dia("C.FECHACOBRO", "02/04/2026"))))
    End Sub

    <Fact>
    Public Sub CobranzasPorSucursalVanAlAsientoDeSuSucursalConUnaLineaPorCuenta()
        ' OtraCuenta must run first: it creates client 561 (account 1302) used by one receipt
        ' below.
        OtraCuenta()
        ' Each of the two branches needs its own branch and cost center row before receipts are
        ' booked there.
        Maestros(562)
        Maestros(563)
        ' Por sucursal: en la 562 un recibo en efectivo del cliente 400 y uno en cheque del cliente 561; en la 563 otro del cliente 400.
        For Each corrida As Object() In New Object()() {New Object() {5021, "27/04/2026"}, New Object() {5024, "28/04/2026"}}
            ' In each row, index 0 is the offset added to the base code, then branch, client,
            ' payment form (400 cash, 401 cheque) and amount.
            For Each c As Object() In New Object()() {New Object() {0, 562, 400, 400, 30000}, New Object() {1, 562, 561, 401, 10000}, New Object() {2, 563, 400, 400, 40000}}
                ' corrida(0) + c(0) adds two Object values, which Visual Basic resolves at run
                ' time as numbers, giving the receipt codes.
                Ejecutar("INSERT INTO COBRANZAS(CODCOBRANZA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMCOMPROBANTE, CODFORCOBRO, FECHACOBRO, CODMONEDA, IMPORTECOBRO, " & _
                    "COTIZACION1, IMPORTERECIBO, COTIZACION1MR, TIPCOBRO) VALUES(@0, 1, @1, @2, 400, CONVERT(VARCHAR, @0), @3, @4, 1, @5, 1, @5, 1, 1)", corrida(0) + c(0), c(1), c(2), c(3), corrida(1), c(4))
            Next
        Next
        ' sucursal names only 562, while the conditions span 562–563. The expected rows still put
        ' 563's receipt in its own branch.
        integracion.sucursal = "562"
        ' The first run covers only 27/04, so the second day's receipts are left for the next
        ' process.
        integracion.condiciones = Dia("CO.FECHACOBRO", "27/04/2026") & "AND SU.NUMSUCURSAL BETWEEN '562' AND '563' "
        ' CobranzasCliente handles the first day and CobranzasClienteUlt the second. Both must
        ' yield the same entry layout.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.CobranzasCliente(1, 1, 1, #4/28/2026#, False))
        integracion.condiciones = Dia("CO.FECHACOBRO", "28/04/2026") & "AND SU.NUMSUCURSAL BETWEEN '562' AND '563' "
        ' The date argument is the same for both calls; only the day in condiciones changes
        ' between them.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.CobranzasClienteUlt(1, 1, 1, #4/28/2026#, False))
        ' Las formas de cobro al debe y una línea por cuenta de cliente al haber, en el asiento de la sucursal de cada cobro.
        For Each primero As Long In New Long() {5021, 5024}
            ' Branch 562 debits 1105 30000 and 1106 10000, then credits 1301 30000 and 1302 10000,
            ' one line per client account. Branch 563 debits 1105 and credits 1301 for 40000.
            Assert.Equal("562 1105 30000 0|562 1106 10000 0|562 1301 0 30000|562 1302 0 10000|563 1105 40000 0|563 1301 0 40000", Texto("SELECT S.NUMSUCURSAL, D.CODPLANCUENTA, " & _
                "D.IMPORTEDEBE, D.IMPORTEHABER FROM MOVIASIENTODET D INNER JOIN MOVIASIENTO M ON D.CODASIENTO = M.CODASIENTO INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                "WHERE M.CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODCOBRANZA BETWEEN @0 AND @0 + 2) ORDER BY S.NUMSUCURSAL, D.CODPLANCUENTA", primero))
        Next
    End Sub

    <Fact>
    Public Sub DepositosYChequesProponenLosMovimientosDelBanco()
        ' Branch 503 owns the cash box used by the deposit.
        Maestros(503)
        ' Bank account 503-1 maps to 1116, the credit type to 1105 and the debit type to 2101. The
        ' deposit is 80000 plus 20000 cash, and the cheque is 5 at 7000.
        Ejecutar("INSERT INTO BANCO(CODBANCO, NUMBANCO, DESBANCO) VALUES(503, '503', 'BANCO') INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('503', 503, 1107) " & _
            "INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(503, '503-1', 1, 1116) " & _
            "INSERT INTO TIPOCREDITO(CODTIPOCREDITO, CODEMPRESA, CODPLANCUENTA, DESTIPOCREDITO) VALUES(503, 1, 1105, 'DEPOSITO') " & _
            "INSERT INTO TIPODEBITO(CODTIPODEBITO, CODEMPRESA, CODPLANCUENTA, DESTIPODEBITO) VALUES(503, 1, 2101, 'CHEQUE') " & _
            "INSERT INTO CREDITOS(CODCREDITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPOCREDITO, FECHA, IMPORTE, EFECTIVO, COTIZACION1, COTIZACION2, NUMDEPOSITO, DETALLE, NUMCAJA) VALUES(5030, 1, 503, '503-1', 503, '03/04/2026', 80000, 20000, 1, 1, 5030, 'DEPOSITO', '503') " & _
            "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPODEBITO, FECHA, FECHAVENCIMIENTO, IMPORTE, COTIZACION1, COTIZACION2, ANULADO, NOMBREBENE, NUMBOLETA) " & _
            "VALUES(5031, 1, 503, '503-1', 503, '03/04/2026', '03/04/2026', 5, 7000, 1, 0, 'PROVEEDOR UNO', '5031')")
        ' Deposits are filtered on the credit date, alias C.
        Assert.Equal("Registros Generados...", integracion.Depositos(1, 1, 20, 0, 1, 503, 0, Dia("C.FECHA", "03/04/2026"), 1))
        ' El centro de costo que propone la pantalla: el de prioridad 1, que la base nueva da a la sucursal central.
        Dim centro As Long = CLng(Valor("SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = 1"))
        ' Cheques are filtered on the due date, alias D, and get the priority-1 center read just
        ' above.
        Assert.Equal("Registros Generados...", integracion.Cheques(1, 1, 21, 0, 1, 503, centro, Dia("D.FECHAVENCIMIENTO", "03/04/2026"), 1))
        ' 100000 = IMPORTE 80000 + EFECTIVO 20000. The bank 1116 is debited and the credit type's
        ' 1105 credited.
        Assert.Equal("1105 0 100000|1116 100000 0", PropuestaDe("CODCREDITO", 5030))
        ' 5 × 7000 = 35000: the bank 1116 is credited and the debit type's 2101 debited.
        Assert.Equal("1116 0 35000|2101 35000 0", PropuestaDe("CODDEBITO", 5031))
        ' The cheque's proposal sits in branch 001 with center 001, not in 503. That is why its
        ' reversal below transfers branch "001".
        Assert.Equal("001 001", Texto("SELECT S.NUMSUCURSAL, C.NUMCENTRO FROM MOVIASIENTO M INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
            "INNER JOIN CENTROCOSTO C ON M.CODCENTRO = C.CODCENTRO AND C.CODSUCURSAL = S.CODSUCURSAL WHERE M.CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODDEBITO = 5031)"))
        ' Only the deposit's proposal belongs to branch 503, so this round trip covers credits
        ' only.
        Assert.Equal(" Registros eliminados correctamente", TraspasarYRevertir("503", Function() integracion.EliminarAsientosBancosCreditos(1, 1, "", Dia("C.FECHA", "03/04/2026"))))
        ' Los cheques se proponen en la sucursal central 001.
        Assert.Equal(" Registros eliminados correctamente", TraspasarYRevertir("001", Function() integracion.EliminarAsientosBancosDebitos(1, 1, "", Dia("D.FECHAVENCIMIENTO", "03/04/2026"))))
    End Sub

    <Fact>
    Public Sub DevolucionesDeVentasYDeComprasProponenSusAsientos()
        ' Branch 504 holds the sale and the sales return.
        Maestros(504)
        ' Branch 507 holds the purchase return, which the process still reaches when called with
        ' 504.
        Maestros(507)
        ' The sale dated 04/03 is the one the sales return points to through CODVENTA.
        Venta(5040, 504, "04/03/2026", 1, 1, 1, 1, 55000)
        ' Sales return 5040 is 1 unit at 55000 with cost 600. Purchase return 5041 in branch 507
        ' is 55000 at 10 %.
        Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO, CODVENTA) " & _
            "VALUES(5040, 1, 504, 400, 400, '5040', '04/04/2026', 1, 1, 1, 0, 5040) " & _
            "INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) VALUES(5040, 400, 1, 55000, 10, 0, 600) " & _
            "INSERT INTO DEVOLUCIONCOMPRA(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALDEVOLUCION) VALUES(5041, 1, 507, 400, 400, '5041', '04/04/2026', 1, 1, 1, 55000) " & _
            "INSERT INTO DEVOLUCIONCOMPRADETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, COSTOBRUTO, IVA) VALUES(5041, 400, 1, 55000, 10)")
        ' Sales returns are filtered on D.FECHADEVOLUCION; the two empty strings are passed as the
        ' screen leaves them.
        Assert.Equal("Registros Generados...", integracion.DevolucionesDeVentas(1, 1, 14, 0, 1, 504, 0, Dia("D.FECHADEVOLUCION", "04/04/2026"), "", "", 1))
        ' The purchase-return process takes the same day filter with alias D.
        Assert.Equal("Registros Generados...", integracion.DevolucionesDeCompras(1, 1, 15, 0, 1, 504, 0, Dia("D.FECHADEVOLUCION", "04/04/2026"), "", "", 1))
        ' Ventas: la venta exenta de la configuración (4306) y el IVA de notas de crédito (2411) al debe; el costo vuelve a mercaderías.
        Assert.Equal("1301 0 55000|1401 600 0|2411 5000 0|4306 50000 0|5301 0 600", PropuestaDe("CODDEVOLUCION", 5040))
        ' 55000 at 10 % gives 50000 off merchandise 1401 and 5000 to the credit-note VAT account
        ' 1411. The debit of 55000 goes to 1104, the account of voucher 400.
        Assert.Equal("1104 55000 0|1401 0 50000|1411 0 5000", PropuestaDe("CODDEVOLUCIONCOMPRA", 5041))
        ' Only the sales return's proposal belongs to 504; the reversal is expected to clear it
        ' with its standard message.
        Assert.Equal(" Registros eliminados correctamente", TraspasarYRevertir("504", Function() integracion.EliminarAsientosDevoluciones(1, 1, "", Dia("D.FECHADEVOLUCION", "04/04/2026"))))
        ' Por día, en dólares con dos decimales, pasados a la moneda principal con la cotización de la devolución: el IVA se redondea como la mercadería y el asiento cuadra.
        Ejecutar("INSERT INTO DEVOLUCIONCOMPRA(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, " & _
            "TOTALDEVOLUCION) VALUES(5042, 1, 504, 400, 400, '5042', '05/04/2026', 2, 7000, 1, 100.05) " & _
            "INSERT INTO DEVOLUCIONCOMPRADETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, COSTOBRUTO, IVA) VALUES(5042, 400, 1, 100.05, 10)")
        ' The call differs from the earlier one only in the fourth argument and the last one (2),
        ' with the filter moved to 05/04.
        Assert.Equal("Registros Generados...", integracion.DevolucionesDeCompras(1, 1, 15, 2, 1, 504, 0, Dia("D.FECHADEVOLUCION", "05/04/2026"), "", "", 2))
        ' 100.05 × 7000 = 700350 goes to the supplier. 700350 / 1.1 = 636681.818…, rounded to
        ' 636681.82 on 1401, and the VAT is 700350 − 636681.82 = 63668.18. That keeps debit and
        ' credit equal.
        Assert.Equal("1401 0 636681.82|1411 0 63668.18|2101 700350 0", PropuestaDe("CODDEVOLUCIONCOMPRA", 5042))
    End Sub

    <Fact>
    Public Sub CostoDevolucionDevuelveAMercaderiasElCostoDeLoDevueltoYUneSoloLasVentasDevueltas()
        ' Branch 32100 and its center are the only masters this test needs from Maestros; it
        ' builds its own product and currency.
        Maestros(32100)
        ' El producto 32100 en su propia moneda (costo promedio 0,5 a 7.000); dos ventas sin integrar, de la primera se devuelven 2 de 3.
        Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODVENTA IN (32100, 32101) DELETE FROM VENTAS WHERE CODVENTA IN (32100, 32101) " & _
            "DELETE FROM VENTASDETALLE WHERE CODVENTA IN (32100, 32101) DELETE FROM DEVOLUCION WHERE CODDEVOLUCION = 32100 " & _
            "DELETE FROM DEVOLUCIONDETALLE WHERE CODDEVOLUCION = 32100 DELETE FROM PRODUCTOS WHERE CODPRODUCTO = 32100 " & _
            "DELETE FROM MONEDA WHERE CODMONEDA = 32100 DELETE FROM COTIZACION WHERE CODMONEDA = 32100 " & _
            "INSERT INTO MONEDA(CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, DECIMALES) VALUES(32100, 1, '32100', 'DOLAR', 2) " & _
            "INSERT INTO COTIZACION(CODEMPRESA, CODMONEDA, FACTORVENTA, FACTORCOBRO, FECHAMOVIMIENTO) VALUES(1, 32100, 7000, 7000, '01/01/2026') " & _
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CODMONEDA, CUENTAMERCADERIA, CUENTACOSTO, COSTOPP, FECHAPP) VALUES(32100, 1, 'PRODUCTO', 410, 32100, 1401, 5301, 0.5, '01/01/2026')")
        ' Two sales of 3 units each on 10/12/2026, with 3500 as the detail's average cost.
        For Each codVenta As Integer In New Integer() {32100, 32101}
            Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
                "VALUES(@0, 1, 32100, 400, 400, CONVERT(VARCHAR, @0), '10/12/2026', 1, 1, 1, 0) " & _
                "INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC], COSTOPROMEDIO) VALUES(@0, 32100, 3, 5500, 10, 0, 3500)", codVenta)
        Next
        ' The return of 2 units points to sale 32100 only, through CODVENTA.
        Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO, CODVENTA) " & _
            "VALUES(32100, 1, 32100, 400, 400, '32100', '11/12/2026', 1, 1, 1, 0, 32100) " & _
            "INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) VALUES(32100, 32100, 2, 5500, 10, 0, 3500)")
        ' Like the other field-driven processes, the branch is a BETWEEN fragment and the dates go
        ' in condiciones.
        integracion.sucursal = "BETWEEN '32100' AND '32100'"
        integracion.condiciones = Dia("D.FECHADEVOLUCION", "11/12/2026")
        integracion.cenCosto = 32100
        ' 2 × 0.5 × 7000 = 7000. That equals 2 × 3500 from the detail, so this figure cannot tell
        ' which of the two costs the process uses.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.CostoDevolucion(1, 32100, 1, 1))
        ' Lo devuelto, 2 x 0,5 x 7.000, vuelve a mercaderías y sale del costo, como en DevolucionesDeVentas; la venta sin devolución queda para su costo de venta.
        Assert.Equal("1401 7000 0|5301 0 7000", PropuestaDe("CODVENTA", 32100))
        ' Sale 32101 has no return, so nothing may be linked to it by this process.
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODVENTA = 32101"))
    End Sub

    ''' <summary>El cliente 561 (cuenta 1302) y la nota de crédito 561 (cuenta 1105), para días con dos cuentas.</summary>
    Private Sub OtraCuenta()
        ' Maestros(561) also creates client 400's masters, which the returns of client 400 need.
        Maestros(561)
        ' Both inserts are guarded by IF NOT EXISTS, so the several tests calling OtraCuenta do
        ' not collide. The client has no advance account, and voucher 561 is flagged as a credit
        ' note (NCREDITO 1) with account 1105.
        Ejecutar("IF NOT EXISTS (SELECT * FROM CLIENTES WHERE CODCLIENTE = 561) INSERT INTO CLIENTES(CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODPLANCUENTA, CODTIPOCLIENTE) " & _
            "VALUES(561, 1, '561', 'CLIENTE', 'DOS', 1302, 400) IF NOT EXISTS (SELECT * FROM TIPOCOMPROBANTE WHERE CODCOMPROBANTE = 561) " & _
            "INSERT INTO TIPOCOMPROBANTE(CODCOMPROBANTE, CODEMPRESA, NUMCOMPROBANTE, DESCOMPROBANTE, CODPLANCUENTA, NUMTIPOCOMPRO, NCREDITO) VALUES(561, 1, 'NC', 'NOTA DE CREDITO', 1105, 'NC', 1)")
    End Sub

    <Fact>
    Public Sub DevolucionesPorDiaAsientanCadaCuentaYUnenCadaDevolucionUnaVez()
        ' The returns use branch 561 and client 561, both created here.
        OtraCuenta()
        ' Por día, como la pantalla (Diario) y DevolucionesVentas: el primer día dos devoluciones de clientes, comprobantes y cuentas distintas; el segundo, una.
        For Each corrida As Object() In New Object()() {New Object() {5042, "27/04/2026", "28/04/2026"}, New Object() {5045, "29/04/2026", "30/04/2026"}}
            ' Offset 0 is client 400 for 55000 (cost 600), offset 1 is client 561 for 22000 (cost
            ' 300), both on the first day. Offset 2 is client 400 for 11000 (cost 100) on the
            ' second day.
            For Each d As Object() In New Object()() {New Object() {0, 400, corrida(1), 55000, 600}, New Object() {1, 561, corrida(1), 22000, 300}, New Object() {2, 400, corrida(2), 11000, 100}}
                ' The client code also serves as the voucher code (@1 twice): 400 gives voucher
                ' 400 (1104), and 561 gives the credit note (1105).
                Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
                    "VALUES(@0, 1, 561, @1, @1, CONVERT(VARCHAR, @0), @2, 1, 1, 1, 0) INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) " & _
                    "VALUES(@0, 400, 1, @3, 10, 0, @4)", corrida(0) + d(0), d(1), d(2), d(3), d(4))
            Next
        Next
        ' @1 and @2 are plain text placeholders replaced with Replace, not query parameters.
        Dim dias As String = "AND D.FECHADEVOLUCION >= CAST('@1' AS DATETIME) AND D.FECHADEVOLUCION <= CAST('@2' AS DATETIME) "
        ' The two-day range goes in as a parameter, and the last argument 2 matches the screen's
        ' daily mode.
        Assert.Equal("Registros Generados...", integracion.DevolucionesDeVentas(1, 1, 14, 0, 1, 561, 0, dias.Replace("@1", "27/04/2026").Replace("@2", "28/04/2026"), "", "", 2))
        ' This variant reads its dates from the condiciones field instead.
        integracion.condiciones = dias.Replace("@1", "29/04/2026").Replace("@2", "30/04/2026")
        Assert.Equal("Registros Generados...", integracion.DevolucionesVentas(1, 1, 0, 1, #4/30/2026#))
        ' Cada comprobante y cada cliente con lo suyo; el IVA de notas de crédito o del IVA 10 %; el costo vuelve a mercaderías.
        Assert.Equal("1104 50000 0|1105 20000 0|1301 0 55000|1302 0 22000|1401 900 0|2411 7000 0|5301 0 900", PropuestaDe("CODDEVOLUCION", 5042))
        ' Same figures for 5045, but this process puts the VAT on the 10 % rate's 1410 instead of
        ' the credit-note account 2411.
        Assert.Equal("1104 50000 0|1105 20000 0|1301 0 55000|1302 0 22000|1401 900 0|1410 7000 0|5301 0 900", PropuestaDe("CODDEVOLUCION", 5045))
        ' Cada devolución unida una vez a su asiento de venta y una a su asiento de costo.
        Assert.Equal("2 2 2 2 2 2", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODDEVOLUCION BETWEEN 5042 AND 5047 GROUP BY CODDEVOLUCION ORDER BY CODDEVOLUCION").Replace("|", " "))
        ' Un día solo exento: dos devoluciones de 100,4 van al debe redondeadas (200) y al haber juntas (201); la última línea del debe
        ' toma la diferencia. Las propuestas llevan la moneda principal.
        For Each codigo As Integer In New Integer() {5048, 5049}
            ' Two exempt returns of 100.4 each, cost 100, dated 26/04, so they share one daily
            ' entry.
            Ejecutar("INSERT INTO DEVOLUCION(CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMDEVOLUCION, FECHADEVOLUCION, CODMONEDA, COTIZACION1, COTIZACION2, ESTADO) " & _
                "VALUES(@0, 1, 561, 400, 400, CONVERT(VARCHAR, @0), '26/04/2026', 1, 1, 1, 0) INSERT INTO DEVOLUCIONDETALLE(CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA, PRECIOBRUTO, IVA, [DESC], COSTOPROMEDIO) " & _
                "VALUES(@0, 400, 1, 100.4, 0, 0, 100)", codigo)
        Next
        ' The 26/04 day is run alone, so the earlier days' proposals are untouched.
        Assert.Equal("Registros Generados...", integracion.DevolucionesDeVentas(1, 1, 14, 0, 1, 561, 0, dias.Replace("@1", "26/04/2026").Replace("@2", "26/04/2026"), "", "", 2))
        ' Debits 201 + 200 = 401 and credits 201 + 200 = 401, which Propuesta checks before
        ' returning. 1104 takes 201, the credit total of 200.8 rounded.
        Assert.Equal("1104 201 0|1301 0 201|1401 200 0|5301 0 200", PropuestaDe("CODDEVOLUCION", 5048))
        ' Both day entries carry currency 1, so one DISTINCT row results.
        Assert.Equal("1", Texto("SELECT DISTINCT CODMONEDA FROM MOVIASIENTO WHERE CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE CODDEVOLUCION IN (5042, 5048))"))
    End Sub

    <Fact>
    Public Sub PagosAProveedoresProponenElProveedorAlDebeYLaFormaDePagoAlHaber()
        ' Branch 505 and supplier 400 serve every payment of this test.
        Maestros(505)
        ' The payment is 10 dollars at 7000, cash type 400, cancelling invoices.
        Pago(5050, 505, "05/04/2026", 2, 7000, 10, 1)
        ' The second filter belongs to the credit-note query. It starts with WHERE 1 = 1 so that
        ' Dia's leading AND attaches.
        Assert.Equal("Registros Generados...", integracion.PagosAProveedores(1, 1, 19, 0, 1, 505, 0, Dia("P.FECHAPAGO", "05/04/2026"), " WHERE 1 = 1 " & Dia("NC.FECHACOMPROBANTE", "05/04/2026"), 1))
        ' 10 × 7000 = 70000: the supplier 2101 is debited and cash 1105 credited.
        Assert.Equal("1105 0 70000|2101 70000 0", PropuestaDe("CODPAGANZAS", 5050))
        ' The first payment is transferred and reversed before the next payments are booked.
        Assert.Equal(" Registros eliminados correctamente", TraspasarYRevertir("505", Function() integracion.EliminarAsientosPagosProveedores(1, 1, "", Dia("P.FECHAPAGO", "05/04/2026"))))
        ' Pagos con cheque: el cheque con el número y el banco de un débito de otra cuenta no está debitado,
        ' y el pago de un cheque anterior, sin cheque emitido, lleva la forma de pago al haber.
        Ejecutar("INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(505, 1, 'CHE', 'CHEQUE', 1106) " & _
            "INSERT INTO TIPODEBITO(CODTIPODEBITO, CODEMPRESA, CODPLANCUENTA, DESTIPODEBITO) VALUES(505, 1, 1116, 'CHEQUE') " & _
            "INSERT INTO CHEQUEEMITIDO(CODPAGANZAS, CODBANCO, NUMEROCHEQUE, NUMCUENTA, IMPORTE, CODTIPOPAGO) VALUES(5051, 505, '5051', '1', 60000, 505) " & _
            "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, CODTIPODEBITO, NUMBOLETA, NUMCUENTA, IMPORTE) VALUES(5051, 1, 505, 505, '5051', '2', 60000)")
        ' Payment 5051 matches the emitted cheque 5051. The debit with the same number and bank is
        ' on account '2', not '1'.
        Pago(5051, 505, "25/04/2026", 1, 1, 60000, 1)
        ' Payment 5052 has no emitted cheque at all.
        Pago(5052, 505, "25/04/2026", 1, 1, 40000, 1)
        ' El pago de un cheque no debitado de otro tipo de pago (diferido) no se asienta solo al debe.
        Ejecutar("INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(506, 1, 'CHED', 'CHEQUE DIFERIDO', 1107) " & _
            "INSERT INTO CHEQUEEMITIDO(CODPAGANZAS, CODBANCO, NUMEROCHEQUE, NUMCUENTA, IMPORTE, CODTIPOPAGO) VALUES(5054, 505, '5054', '1', 30000, 506)")
        ' Payment 5054's cheque belongs to payment type 506, not to the payment's own type.
        Pago(5054, 505, "25/04/2026", 1, 1, 30000, 1)
        ' Pago always books type 400, so the three payments are switched to cheque type 505
        ' afterwards.
        Ejecutar("UPDATE PAGANZAS SET CODTIPOPAGO = 505 WHERE CODPAGANZAS IN (5051, 5052, 5054)")
        ' El último pago, de USD 11 con una nota de crédito de 10 más 1 de IVA a 7.350,55, redondea cada línea:
        ' la diferencia de 1 va a la última línea de su asiento.
        Pago(5053, 505, "25/04/2026", 2, 7350.55D, 11, 1)
        ' The deletes make the inserts repeatable, since PAGONOTACREDITO and MAGICIVA rows with
        ' key 5053 are not cleared by Limpieza.
        Ejecutar("DELETE FROM PAGONOTACREDITO WHERE CODPAGANZAS = 5053 DELETE FROM MAGICIVA WHERE CODNCREDITO = 5053 " & _
            "INSERT INTO PAGONOTACREDITO(CODNCREDITO, CODPAGANZAS, COTIZACION1, FECHACOMPROBANTE, TOTALDESCUENTO, TOTALEXENTA, TOTALGRAVADA) VALUES(5053, 5053, 7350.55, '25/04/2026', 0, 0, 10) " & _
            "INSERT INTO MAGICIVA(CODNCREDITO, CODIVA, IMPORTE, IMPUESTO) VALUES(5053, 410, 11, 1)")
        ' Filters for 25/04 on both the payments and the credit notes.
        Assert.Equal("Registros Generados...", integracion.PagosAProveedores(1, 1, 19, 0, 1, 505, 0, Dia("P.FECHAPAGO", "25/04/2026"), " WHERE 1 = 1 " & Dia("NC.FECHACOMPROBANTE", "25/04/2026"), 1))
        ' The debit on account '2' does not count, so cheque 5051 credits the payment type's 1106.
        Assert.Equal("1106 0 60000|2101 60000 0", PropuestaDe("CODPAGANZAS", 5051))
        ' Without an emitted cheque, 5052 credits its payment type's 1106 for 40000.
        Assert.Equal("1106 0 40000|2101 40000 0", PropuestaDe("CODPAGANZAS", 5052))
        ' 11 × 7350.55 = 80856.05, giving 80856 to 2101. 10 × 7350.55 = 73505.5 gives 73506, and
        ' 7350.55 gives 7351. Credits reach 80857, so the 1 of difference is debited on 2410, the
        ' last line.
        Assert.Equal("1105 0 73506|2101 80856 0|2410 1 7351", PropuestaDe("CODPAGANZAS", 5053))
        ' An empty result means no proposal is linked to payment 5054.
        Assert.Equal("", PropuestaDe("CODPAGANZAS", 5054))
    End Sub

    <Fact>
    Public Sub PagosAProveedoresAplicacionConNotaDeCreditoAcreditaElAnticipoUnaVezYElIvaASuCuenta()
        ' Maestros(32110) creates the branch used as the payment's branch.
        Maestros(32110)
        ' Un pago de 33.000 con una nota de crédito de 30.000 más 3.000 de IVA, aplicado a una factura.
        Ejecutar("DELETE FROM PAGANZAS WHERE CODPAGANZAS = 32110 DELETE FROM PAGONOTACREDITO WHERE CODPAGANZAS = 32110 DELETE FROM MAGICIVA WHERE CODNCREDITO = 32110 " & _
            "DELETE FROM COMPRAS WHERE CODCOMPRA = 32110 DELETE FROM APLICACIONRECIBOPAGO WHERE CODAPLICACION = 32110")
        ' A payment of 33000 cancelling invoices, in branch 32110.
        Pago(32110, 32110, "22/12/2026", 1, 1, 33000, 1)
        ' The credit note is 30000 taxed with 3000 VAT. The invoice 32110 and the application of
        ' 33000 tie the payment to it.
        Ejecutar("INSERT INTO PAGONOTACREDITO(CODNCREDITO, CODPAGANZAS, COTIZACION1, FECHACOMPROBANTE, TOTALDESCUENTO, TOTALEXENTA, TOTALGRAVADA) VALUES(32110, 32110, 1, '22/12/2026', 0, 0, 30000) " & _
            "INSERT INTO MAGICIVA(CODNCREDITO, CODIVA, IMPORTE, IMPUESTO) VALUES(32110, 410, 33000, 3000) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, NUMCOMPRA, FECHACOMPRA) VALUES(32110, 1, 32110, 400, '32110', '01/02/2026') " & _
            "INSERT INTO APLICACIONRECIBOPAGO(CODAPLICACION, CODPAGANZAS, CODCOMPRA, CODPAGOAFECTADA, FECHAAPLICACION, IMPMONPAGO) VALUES(32110, 32110, 32110, 32110, '22/12/2026', 33000)")
        ' The filter is only the branch, so no dates limit the run. Expected: 1201 credited once
        ' for 33000, 2101 debited for 33000, and 2410 both credited and debited 3000, making each
        ' side 36000.
        Assert.Equal("Registros Generados...", integracion.PagosAProveedoresAplicacion(1, 1, 0, 0, 1, 32110, 0, "AND P.CODSUCURSAL = 32110", "", 1))
        ' El anticipo (1201) al haber una sola vez; el IVA de la nota (2410) al haber, y al debe la diferencia que cuadra el asiento.
        Assert.Equal("1201 0 33000|2101 33000 0|2410 3000 3000", PropuestaDe("CODAPLICACION", 32110))
    End Sub

    <Fact>
    Public Sub PagosConDosChequesCuadraElProveedorConLosCheques()
        ' Branch 522 with its own cheque payment type and debit type.
        Maestros(522)
        ' Payment 4620 of 100000 with payment type 522, the cheque type inserted just before.
        Ejecutar("INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA) VALUES(522, 1, 'CHE', 'CHEQUE', 1106) " & _
            "INSERT INTO TIPODEBITO(CODTIPODEBITO, CODEMPRESA, CODPLANCUENTA, DESTIPODEBITO) VALUES(522, 1, 1116, 'CHEQUE') " & _
            "INSERT INTO PAGANZAS(CODPAGANZAS, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPROBANTE, CODTIPOPAGO, FECHAPAGO, CODMONEDA, IMPORTE, COTIZACION1) " & _
            "VALUES(4620, 1, 522, 400, 400, '4620', 522, '20/04/2026', 1, 100000, 1)")
        ' Un pago de 100.000 con dos cheques, de 60.000 y 40.000: el proveedor va al debe una sola vez.
        For Each cheque As Object() In New Object()() {New Object() {4620, 60000}, New Object() {4621, 40000}}
            ' Each cheque has a debit with the same number in NUMBOLETA, for 60000 and 40000.
            Ejecutar("INSERT INTO CHEQUEEMITIDO(CODPAGANZAS, CODBANCO, NUMEROCHEQUE, IMPORTE, CODTIPOPAGO) VALUES(4620, 522, CONVERT(VARCHAR, @0), @1, 522) " & _
                "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, CODTIPODEBITO, NUMBOLETA, IMPORTE) VALUES(@0, 1, 522, 522, CONVERT(VARCHAR, @0), @1)", cheque(0), cheque(1))
        Next
        ' Pagos reads its dates from condiciones on the payment date, alias P.
        integracion.condiciones = Dia("P.FECHAPAGO", "20/04/2026")
        ' The last argument is True here, unlike the cobranza processes.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.Pagos(1, 1, 1, #4/20/2026#, True))
        ' The bank 1116 is credited 60000 + 40000 = 100000 from the debit type, and the supplier
        ' 2101 is debited 100000 once, not per cheque.
        Assert.Equal("1116 0 100000|2101 100000 0", PropuestaDe("CODPAGANZAS", 4620))
    End Sub

    <Fact>
    Public Sub AjustesOrdenesMataderoYTransferenciasProponenSusAsientos()
        ' Branch 506 owns the adjustment, order, slaughter and transfer below.
        Maestros(506)
        ' Adjustment 2 × 600, order 10 units of raw material at 150, slaughter 10 units at 100,
        ' transfer 10 units at 70, all on 06/04/2026.
        Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE, ESTADO) " & _
            "VALUES(5060, 1, 506, 402, 5060, '06/04/2026', 1, 1, 1, 0, NULL) " & _
            "INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(5060, 400, 2, 600) " & _
            "INSERT INTO ORDENPRODUCCION(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(5061, 1, 506, '5061', '06/04/2026', 1, 1, 1) " & _
            "INSERT INTO ORDENPRODUCCIONMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(5061, 400, 401, 10, 150) " & _
            "INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(5062, 1, 506, '5062', '06/04/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(5062, 401, 10, 20, 100) " & _
            "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA, CODMONEDA, COTIZACION1, COTIZACION2, CODUSUARIO) " & _
            "VALUES(5063, 1, 506, 506, 400, '5063', '06/04/2026', 1, 1, 1, 1) " & _
            "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO) VALUES(5063, 401, 10, 70)")
        ' The row is added only when the table is empty, so an existing configuration is kept.
        Ejecutar("IF NOT EXISTS (SELECT * FROM PRODUCCIONCONFIG) INSERT INTO PRODUCCIONCONFIG(CODEMPRESA, CODSUBPRODUCTO, CODPOLLO, CODPOLLITO) VALUES(1, 0, 401, 400)")
        ' Otra producción del día con un producto sin cuenta de mercadería queda fuera, y la 5062 se integra igual.
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO) VALUES(506, 1, 'SIN CUENTA') " & _
            "INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(5066, 1, 506, '5066', '06/04/2026', 1, 1, 1) " & _
            "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(5066, 506, 10, 20, 100)")
        ' Every process below returns this same message, so one variable holds it.
        Dim generados As String = "Registros Generados..."
        ' Adjustments are filtered on alias AJ; the final 1 is the same mode used by the other
        ' single-day calls here.
        Assert.Equal(generados, integracion.Ajustes(1, 1, 17, 0, 1, 506, 0, Dia("AJ.FECHAAJUSTE", "06/04/2026"), 1))
        Assert.Equal(generados, integracion.OrdenProduccionBalanceados(1, 1, 28, 0, 1, 506, 0, Dia("OP.FECHAOP", "06/04/2026"), 1))
        ' Slaughter production 5062 and 5066 share the day; only 5062 has products with a
        ' merchandise account.
        Assert.Equal(generados, integracion.ProduccionMatadero(1, 1, 27, 0, 1, 506, 0, Dia("M.FECHAPRODUCCION", "06/04/2026"), 1))
        ' 5066's only product, 506, has no accounts, so no proposal may be linked to it.
        Assert.Equal("", PropuestaDe("CODPRODUCCIONMATADERO", 5066))
        ' The check on 5066 is done; its ingress row is removed before the remaining processes
        ' run.
        Ejecutar("DELETE FROM PRODUCCIONMATADEROINGRESO WHERE CODPRODUCCION = 5066")
        Assert.Equal(generados, integracion.Transferencias(1, 1, 16, 0, 1, 506, 0, Dia("TR.FECHATRANSFERENCIA", "06/04/2026"), 1))
        ' 2 × 600 = 1200 leaves merchandise 1401 and goes to voucher 402's 5601.
        Assert.Equal("1401 0 1200|5601 1200 0", PropuestaDe("CODAJUSTE", 5060))
        ' 10 × 150 = 1500: finished product 1401 is debited and raw material 1402 credited.
        Assert.Equal("1401 1500 0|1402 0 1500", PropuestaDe("CODORDENPRODUCCION", 5061))
        ' 10 × 100 = 1000 goes from raw material 1402 to 1404, the processed-chicken account set
        ' in CONFIGURACION.
        Assert.Equal("1402 0 1000|1404 1000 0", PropuestaDe("CODPRODUCCIONMATADERO", 5062))
        ' 10 × 70 = 700: 1402 is debited and 1401 credited.
        Assert.Equal("1401 0 700|1402 700 0", PropuestaDe("CODTRANSFERENCIA", 5063))
        ' Mensuales: marzo de 2025 y marzo de 2026 dan una propuesta cada uno.
        For Each orden As Object() In New Object()() {New Object() {5064, "06/03/2025", 10}, New Object() {5065, "06/03/2026", 20}}
            ' Orden is passed whole as the ParamArray, so its three items become @0, @1 and @2.
            Ejecutar("INSERT INTO ORDENPRODUCCION(CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMEROOP, FECHAOP, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 506, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO ORDENPRODUCCIONMATERIAPRIMA(CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CANTIDAD, COSTO) VALUES(@0, 400, 401, @2, 150) " & _
                "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA, CODMONEDA, COTIZACION1, COTIZACION2, CODUSUARIO) " & _
                "VALUES(@0, 1, 506, 506, 400, CONVERT(VARCHAR, @0), @1, 1, 1, 1, 1) " & _
                "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO) VALUES(@0, 401, @2, 70) " & _
                "INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 506, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(@0, 401, @2, 20, 100)", orden)
        Next
        ' {0} takes the date column and {1} the alias whose CODSUCURSAL limits the run to 506.
        Dim meses As String = "AND {0} >= CAST('01/03/2025' AS DATETIME) AND {0} <= CAST('31/03/2026' AS DATETIME) AND {1}.CODSUCURSAL = 506 "
        ' The final 3 is the monthly mode, over a range that spans two years.
        Assert.Equal(generados, integracion.OrdenProduccionBalanceados(1, 1, 28, 0, 1, 506, 0, String.Format(meses, "OP.FECHAOP", "OP"), 3))
        Assert.Equal(generados, integracion.Transferencias(1, 1, 16, 0, 1, 506, 0, String.Format(meses, "TR.FECHATRANSFERENCIA", "TR"), 3))
        Assert.Equal(generados, integracion.ProduccionMatadero(1, 1, 27, 0, 1, 506, 0, String.Format(meses, "M.FECHAPRODUCCION", "M"), 3))
        ' 10 × 150 = 1500, so March 2026's 20 units were not merged into March 2025.
        Assert.Equal("1401 1500 0|1402 0 1500", PropuestaDe("CODORDENPRODUCCION", 5064))
        ' 10 × 70 = 700 for March 2025's transfer alone.
        Assert.Equal("1401 0 700|1402 700 0", PropuestaDe("CODTRANSFERENCIA", 5064))
        ' 10 × 100 = 1000 for March 2025's slaughter alone.
        Assert.Equal("1402 0 1000|1404 1000 0", PropuestaDe("CODPRODUCCIONMATADERO", 5064))
        ' Mensual con el rango dentro del mes: la propuesta suma sólo lo del rango.
        Maestros(771)
        ' Branch 771 has runs on 05/04 (10 units) and 20/04 (20 units); the range below ends on
        ' 10/04.
        For Each produccion As Object() In New Object()() {New Object() {7710, "05/04/2026", 10}, New Object() {7711, "20/04/2026", 20}}
            Ejecutar("INSERT INTO PRODUCCIONMATADERO(CODPRODUCCION, CODEMPRESA, CODSUCURSAL, NUMPRODUCCION, FECHAPRODUCCION, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 771, CONVERT(VARCHAR, @0), @1, 1, 1, 1) " & _
                "INSERT INTO PRODUCCIONMATADEROINGRESO(CODPRODUCCION, CODPRODUCTO, CANTIDAD, PESO, COSTO) VALUES(@0, 401, @2, 20, 100)", produccion)
        Next
        ' Monthly mode over 01–10 April, limited to branch 771.
        Assert.Equal(generados, integracion.ProduccionMatadero(1, 1, 27, 0, 1, 771, 0, _
            "AND M.FECHAPRODUCCION >= CAST('01/04/2026' AS DATETIME) AND M.FECHAPRODUCCION <= CAST('10/04/2026' AS DATETIME) AND M.CODSUCURSAL = 771 ", 3))
        ' 1000 = 10 × 100 from 7710 only; 7711's 2000 lies outside the range.
        Assert.Equal("1402 0 1000|1404 1000 0", PropuestaDe("CODPRODUCCIONMATADERO", 7710))
    End Sub

    <Fact>
    Public Sub VentasClientesVentasStockYCostosDeVentasComoLosCorreIntegracionDatos()
        ' Branch 508 holds both sales.
        Maestros(508)
        ' Sale 5080 is 2 units at 55000, that is 110000 with 10 % VAT and cost 600 each.
        Venta(5080, 508, "08/04/2026", 1, 1, 1, 2, 55000)
        ' Sale 5081 has ESTADO 5, stated totals and a MAGICIVA row; it has no detail lines.
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO, TIPOVENTA) VALUES(5081, 1, 508, 400, 400, '5081', '08/04/2026', 1, 1, 1, 1, 5, 0, 100000, 10000, 1, 1) " & _
            "INSERT INTO MAGICIVA(CODVENTA, CODIVA, IMPORTE, IMPUESTO) VALUES(5081, 410, 110000, 10000)")
        ' La condición que arma la pantalla de ventas a clientes y completa IntegracionDatos con la sucursal.
        Dim condicion As String = Dia("V.FECHAVENTA", "08/04/2026") & " AND S.NUMSUCURSAL BETWEEN '508' AND '508' "
        ' Client sales and stock sales share the same condition with alias V and S.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.VentasClientes(1, 1, 0, condicion))
        ' Only one of the two sales is taken by the stock process.
        Assert.Equal("Se ha Integrado 1 Comprobante ...", integracion.VentasStock(1, 1, 0, 0, condicion, 508))
        ' The cost proposal reads its entry date from this field.
        integracion.fechaasiento = "08/04/2026"
        ' Cost of sales uses the same condition, in mode 1.
        Assert.Equal("Registros Generados...", integracion.CostosDeVentas(1, 1, 22, 0, 1, 508, 0, condicion, 1))
        ' Al libro de ventas: venta sin IVA al haber, cliente al debe por el total.
        Assert.Equal("5080 4301 100000 1|5080 1301 110000 0|5081 1301 110000 0|5081 4301 100000 1", Texto("SELECT C.CODVENTA, D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, " & _
            "D.TIPOMOVIMIENTO FROM CONVENTAS C INNER JOIN CONVENTASDETALLE D ON C.CODCONVENTAS = D.CODCONVENTAS WHERE C.CODVENTA IN (5080, 5081) ORDER BY C.CODVENTA, D.CONLINEA"))
        ' El libro guarda el tipo de IVA de la venta.
        Assert.Equal("1", Texto("SELECT TIPOIVA FROM CONVENTAS WHERE CODVENTA = 5081"))
        ' 2 × 600 = 1200: merchandise 1401 is credited and cost 5301 debited.
        Assert.Equal("1401 0 1200|5301 1200 0", PropuestaDe("CODVENTA", 5080))
        ' The book keys are captured before the reversals delete the CONVENTAS rows.
        Dim libro As String = Texto("SELECT CODCONVENTAS FROM CONVENTAS WHERE CODVENTA IN (5080, 5081)").Replace("|", ", ")
        ' 20000 = 10000 VAT of each book entry in MAGICIVA.
        Assert.Equal("20000", Texto("SELECT SUM(IMPUESTO) FROM MAGICIVA WHERE CODCONVENTAS IN (" & libro & ")"))
        ' Las reversiones del libro de ventas que llama la pantalla, con el alias VE, quitan también su IVA.
        Assert.Equal(" Registros eliminados correctamente", integracion.EliminarIntegracionVentasClientes(1, Dia("VE.FECHAVENTA", "08/04/2026")))
        ' The stock reversal uses the same VE filter and message.
        Assert.Equal(" Registros eliminados correctamente", integracion.EliminarIntegracionVentasStock(1, Dia("VE.FECHAVENTA", "08/04/2026")))
        ' Both the book headers and their MAGICIVA rows must be gone.
        Assert.Equal("0 0", Texto("SELECT COUNT(*), (SELECT COUNT(*) FROM MAGICIVA WHERE CODCONVENTAS IN (" & libro & ")) FROM CONVENTAS WHERE CODVENTA IN (5080, 5081)"))
        ' Dos meses en una corrida: el libro numera las ventas por su fecha, no por el texto dd/mm/aaaa.
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO) VALUES(@0, 1, 508, 400, 400, CONVERT(VARCHAR, @0), @1, 1, 1, 1, 1, 5, 1000, 0, 0, 1)", 5082, "05/05/2026")
        ' 5083, dated 10/04, is inserted after 5082, dated 05/05. As text "05/05" sorts before
        ' "10/04", but as dates it is the other way round.
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, CODUSUARIO) VALUES(@0, 1, 508, 400, 400, CONVERT(VARCHAR, @0), @1, 1, 1, 1, 1, 5, 1000, 0, 0, 1)", 5083, "10/04/2026")
        ' One run covers 10/04 to 05/05, spanning two months.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.VentasClientes(1, 1, 0, "AND V.FECHAVENTA >= CAST('10/04/2026' AS DATETIME) " & _
            "AND V.FECHAVENTA <= CAST('05/05/2026' AS DATETIME) AND S.NUMSUCURSAL BETWEEN '508' AND '508' "))
        ' Ordering by NUMVENTA puts 5083 before 5082, so the number follows the real date.
        Assert.Equal("5083|5082", Texto("SELECT CODVENTA FROM CONVENTAS WHERE CODVENTA IN (5082, 5083) ORDER BY NUMVENTA"))
    End Sub

    <Fact>
    Public Sub VentasPrecioBrutoLlevaACadaCuentaDeVentaTodosSusProductos()
        ' Branch 523 holds both sales.
        Maestros(523)
        ' Una venta de dos productos de la cuenta 4301, por 55.000 y 33.000 con IVA; otra en una moneda de dos decimales, con centavos.
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CUENTAVENTA) VALUES(523, 1, 'OTRO PRODUCTO', 410, 4301)")
        ' Sale 4630 is product 400 at 55000, and the next line adds product 523 at 33000, both on
        ' 4301.
        Venta(4630, 523, "21/04/2026", 1, 1, 1, 1, 55000)
        Ejecutar("INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC]) VALUES(4630, 523, 1, 33000, 10, 0)")
        ' The guard lets this test and ComprasPrecioBrutoCuadraCadaCompraConSuProveedor both
        ' create currency 4630 in either order.
        Ejecutar("IF NOT EXISTS (SELECT * FROM MONEDA WHERE CODMONEDA = 4630) INSERT INTO MONEDA(CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, DECIMALES) VALUES(4630, 1, '4630', 'DOLAR', 2)")
        ' 55.55 in a two-decimal currency at 7000; the book keeps the dollar amount.
        Venta(4631, 523, "21/04/2026", 4630, 7000, 1, 1, 55.55)
        ' Like other field-driven processes, the branch is a BETWEEN fragment.
        integracion.sucursal = "BETWEEN '523' AND '523'"
        integracion.condiciones = Dia("V.FECHAVENTA", "21/04/2026")
        integracion.porcentajeIva = "10"
        integracion.coheficienteIva = "1,1"
        ' 55000 + 33000 = 88000, and / 1.1 gives 80000 on one 4301 line. 55.55 / 1.1 = 50.5.
        Assert.Equal("El proceso de integración ha culminado satisfactoriamente!", integracion.VentasPrecioBruto(1, 1, 2))
        ' La venta sin IVA al haber, el cliente por el total al debe.
        Assert.Equal("4630 4301 80000 1|4630 1301 88000 0|4631 4301 50.5 1|4631 1301 55.55 0", Texto("SELECT C.CODVENTA, D.CODPLANCUENTA, D.IMPORTENETOGRAVADO, " & _
            "D.TIPOMOVIMIENTO FROM CONVENTAS C INNER JOIN CONVENTASDETALLE D ON C.CODCONVENTAS = D.CODCONVENTAS WHERE C.CODVENTA IN (4630, 4631) ORDER BY C.CODVENTA, D.CONLINEA"))
    End Sub

    <Fact>
    Public Sub VentasStockLlevaAlHaberLasVentasExentasDeCadaCuentaDeVenta()
        ' Products 540 and 541 are exempt (VAT 400), with sales accounts 4301 and 4303 and the
        ' same private-credit account 4308.
        Maestros(540)
        ' Dos productos exentos con distinta cuenta de venta (4301, 4303) y la misma de crédito privado (4308).
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CUENTAVENTA, CUENTAVENTAPUBLICO, CUENTAVENTACREDITOPRIVADO, CUENTAVENTACONTADOPUBLICO, " & _
            "CUENTAVENTACREDITOPUBLICO) SELECT 540 + N, 1, 'EXENTO', 400, 4301 + 2 * N, 4302, 4308, 4302, 4302 FROM (SELECT 0 AS N UNION SELECT 1) P")
        ' Una venta contado a precio exento (tipo 2) y una a crédito a precio normal (tipo 1), cada una de los dos productos.
        For venta As Integer = 0 To 1
            ' Sale 4540 is cash (modality 0) with price type 2, and 4541 is credit (modality 1)
            ' with type 1. Each holds 30000 + 20000 of the two products.
            Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
                "TIPOVENTA, TIPOPRECIO, CODUSUARIO) VALUES(@0, 1, 540, 400, 400, CONVERT(VARCHAR, @0), '20/04/2026', 1, 1, 1, @1, 0, 1, 2 - @1, 1) " & _
                "INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC]) VALUES(@0, 540, 1, 30000, 0, 0) " & _
                "INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC]) VALUES(@0, 541, 1, 20000, 0, 0)", 4540 + venta, venta)
        Next
        ' 50000 per sale. The check query groups by account because the book may write several
        ' lines for one account.
        Assert.Equal("Se han Integrado 2 Comprobantes...", integracion.VentasStock(1, 1, 0, 0, Dia("V.FECHAVENTA", "20/04/2026") & " AND S.NUMSUCURSAL = '540' "))
        ' Todo lo vendido al haber (exentas de contado 4306, crédito privado 4308); al debe a rendir (1110) o el cliente (1301).
        Assert.Equal("4540 1110 50000 0|4540 4306 50000 1|4541 1301 50000 0|4541 4308 50000 1", Texto("SELECT C.CODVENTA, D.CODPLANCUENTA, SUM(D.IMPORTEEXENTO), " & _
            "D.TIPOMOVIMIENTO FROM CONVENTAS C INNER JOIN CONVENTASDETALLE D ON C.CODCONVENTAS = D.CODCONVENTAS WHERE C.CODVENTA IN (4540, 4541) " & _
            "GROUP BY C.CODVENTA, D.CODPLANCUENTA, D.TIPOMOVIMIENTO ORDER BY C.CODVENTA, D.CODPLANCUENTA"))
    End Sub

    <Fact>
    Public Sub VentasPorProcedimientoConUnSoloLimiteDeSucursal()
        ' Branch 542 is the only upper limit given to the procedure.
        Maestros(542)
        ' One sale of 55000 on 24/04.
        Venta(4542, 542, "24/04/2026", 1, 1, 1, 1, 55000)
        ' Sin sucursal desde: toma las sucursales hasta la 542.
        integracion.VentasStockFormaPagoTorvelix(1, 1, 0, 0, "24/04/2026", "24/04/2026", "", "542", "")
        ' The sale of branch 542 must reach the sales book even with the lower branch limit empty.
        Assert.Equal("1", Texto("SELECT COUNT(*) FROM CONVENTAS WHERE CODVENTA = 4542"))
    End Sub

    <Fact>
    Public Sub CostosDeVentasUneCadaVentaALaPropuestaDeSuMes()
        ' Branch 513 holds the three monthly sales.
        Maestros(513)
        ' Marzo, abril y mayo: una, dos y tres unidades a costo 600.
        For mes As Integer = 3 To 5
            ' Codes 5130, 5131 and 5132 for March, April and May, with quantities 1, 2 and 3 at
            ' cost 600.
            Venta(5127 + mes, 513, "15/0" & mes & "/2026", 1, 1, 1, mes - 2, 55000)
        Next
        ' The field holds the last day of the range, yet each proposal takes its own month's end.
        integracion.fechaasiento = "31/05/2026"
        ' One run from 01/03 to 31/05 in mode 1.
        Assert.Equal("Registros Generados...", integracion.CostosDeVentas(1, 1, 22, 0, 1, 513, 0, "AND V.FECHAVENTA >= CAST('01/03/2026' AS DATETIME) " & _
            "AND V.FECHAVENTA <= CAST('31/05/2026' AS DATETIME) AND S.NUMSUCURSAL BETWEEN '513' AND '513' ", 1))
        ' Una propuesta por mes, al último día del mes, unida a las ventas de ese mes.
        Assert.Equal("1401 0 1200|5301 1200 0", PropuestaDe("CODVENTA", 5131))
        ' May: 3 × 600 = 1800.
        Assert.Equal("1401 0 1800|5301 1800 0", PropuestaDe("CODVENTA", 5132))
        ' April's proposal is dated 30/04, not the 31/05 set in fechaasiento.
        Assert.Equal(#4/30/2026#, Valor("SELECT M.FECHAASIENTO FROM MOVIASIENTO M INNER JOIN MOVIASIENTOMOVI MM ON M.CODASIENTO = MM.CODASIENTO WHERE MM.CODVENTA = 5131"))
        ' Marzo de 2025 y marzo de 2026 dan una propuesta cada uno.
        Maestros(620)
        ' Codes 6200–6201 fall outside Limpieza's document ranges, so the test clears them itself.
        Ejecutar("DELETE FROM VENTASDETALLE WHERE CODVENTA BETWEEN 6200 AND 6201 DELETE FROM VENTAS WHERE CODVENTA BETWEEN 6200 AND 6201")
        ' March 2025, 1 unit.
        Venta(6200, 620, "15/03/2025", 1, 1, 1, 1, 55000)
        ' March 2026, 3 units.
        Venta(6201, 620, "15/03/2026", 1, 1, 1, 3, 55000)
        ' One run across both years for branch 620.
        Assert.Equal("Registros Generados...", integracion.CostosDeVentas(1, 1, 22, 0, 1, 620, 0, "AND V.FECHAVENTA >= CAST('01/03/2025' AS DATETIME) " & _
            "AND V.FECHAVENTA <= CAST('31/03/2026' AS DATETIME) AND S.NUMSUCURSAL BETWEEN '620' AND '620' ", 1))
        ' 1 × 600 = 600, so March 2026's 1800 was kept apart.
        Assert.Equal("1401 0 600|5301 600 0", PropuestaDe("CODVENTA", 6200))
    End Sub

    <Fact>
    Public Sub AjustesCuadranElUltimoAsientoDeCadaCorrida()
        ' Branch 514 holds all three adjustments.
        Maestros(514)
        ' The branch is made to belong to itself.
        Ejecutar("UPDATE SUCURSAL SET CODSUCURSALPERTENECE = 514 WHERE CODSUCURSAL = 514")
        ' Por movimiento, diario y mensual: un ajuste con costos con decimales, cuyas líneas redondeadas (101 + 101) no dan el total (201).
        For Each ajuste As Object() In New Object()() {New Object() {1, 5140, "16/04/2026"}, New Object() {2, 5141, "17/04/2026"}, New Object() {3, 5142, "18/05/2026"}}
            ' Each adjustment has two lines at 100.5, one for product 400 (1401) and one for 401
            ' (1402).
            Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE) " & _
                "VALUES(@0, 1, 514, 402, @0, @1, 1, 1, 1, 0) " & _
                "INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 400, 1, 100.5) " & _
                "INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 401, 1, 100.5)", ajuste(1), ajuste(2))
            ' ajuste(0) gives the mode: 1 by movement, 2 daily, 3 monthly.
            Assert.Equal("Registros Generados...", integracion.Ajustes(1, 1, 17, 0, 1, 514, 0, Dia("AJ.FECHAAJUSTE", ajuste(2)), ajuste(0)))
            ' Each 100.5 line becomes 101, and 5601 takes 101 + 101 = 202, so the entry balances
            ' on the rounded lines.
            Assert.Equal("1401 0 101|1402 0 101|5601 202 0", PropuestaDe("CODAJUSTE", ajuste(1)))
        Next
    End Sub

    <Fact>
    Public Sub AjustesDiarioYMensualNoUnenLosAjustesQueDejanFuera()
        ' Branch 515 is used for both days and months.
        Maestros(515)
        ' Product 515 has a cost account but no merchandise account.
        Ejecutar("UPDATE SUCURSAL SET CODSUCURSALPERTENECE = 515 WHERE CODSUCURSAL = 515 " & _
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CUENTACOSTO) VALUES(515, 1, 'SIN MERCADERIA', 410, 5302)")
        ' Por día y por mes, el mismo día: un ajuste con todas sus cuentas, uno con el producto 515 sin cuenta de mercadería y uno que no es ajuste (tipo 1).
        For Each corrida As Object() In New Object()() {New Object() {2, 5143, "19/04/2026"}, New Object() {3, 5146, "19/06/2026"}}
            ' The three adjustments of a run are codigo, codigo + 1 and codigo + 2.
            Dim codigo As Long = corrida(1)
            ' Tipo 0 and 1 are adjustments (TIPOAJUSTE 0); tipo 2 gets TIPOAJUSTE 1.
            For tipo As Integer = 0 To 2
                ' Each gets 2 units of product 400 at 600.
                Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE) " & _
                    "VALUES(@0, 1, 515, 402, @0, @1, 1, 1, 1, @2) INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 400, 2, 600)", _
                    codigo + tipo, corrida(2), If(tipo = 2, 1, 0))
            Next
            ' codigo + 1 also gets product 515 for 300, whose missing account leaves that
            ' adjustment out.
            Ejecutar("INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 515, 1, 300)", codigo + 1)
            ' corrida(0) gives daily (2) or monthly (3).
            Assert.Equal("Registros Generados...", integracion.Ajustes(1, 1, 17, 0, 1, 515, 0, Dia("AJ.FECHAAJUSTE", corrida(2)), corrida(0)))
            ' Only codigo is proposed: 2 × 600 = 1200.
            Assert.Equal("1401 0 1200|5601 1200 0", PropuestaDe("CODAJUSTE", codigo))
            ' The adjustment left out and the non-adjustment must not be linked.
            Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODAJUSTE IN (@0, @1)", codigo + 1, codigo + 2))
            ' Con su cuenta de mercadería, otra corrida lo propone.
            Ejecutar("UPDATE PRODUCTOS SET CUENTAMERCADERIA = 1402 WHERE CODPRODUCTO = 515")
            ' Same run again, now with product 515 on 1402.
            Assert.Equal("Registros Generados...", integracion.Ajustes(1, 1, 17, 0, 1, 515, 0, Dia("AJ.FECHAAJUSTE", corrida(2)), corrida(0)))
            ' codigo + 1 gets its own entry: 1200 from 400 and 300 from 515, 5601 1500.
            Assert.Equal("1401 0 1200|1402 0 300|5601 1500 0", PropuestaDe("CODAJUSTE", codigo + 1))
            ' Resetting to NULL lets the monthly run repeat the same case.
            Ejecutar("UPDATE PRODUCTOS SET CUENTAMERCADERIA = NULL WHERE CODPRODUCTO = 515")
        Next
        ' Mensual: marzo de 2025 y marzo de 2026 dan una propuesta cada uno.
        For Each ajuste As Object() In New Object()() {New Object() {6000, "06/03/2025", 1}, New Object() {6001, "06/03/2026", 2}}
            ' 6000 is March 2025 with 1 unit, 6001 March 2026 with 2 units, both at 600.
            Ejecutar("INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE) " & _
                "VALUES(@0, 1, 515, 402, @0, @1, 1, 1, 1, 0) INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES(@0, 400, @2, 600)", ajuste)
        Next
        ' Monthly mode over the two years, for branch 515.
        Assert.Equal("Registros Generados...", integracion.Ajustes(1, 1, 17, 0, 1, 515, 0, "AND AJ.FECHAAJUSTE >= CAST('01/03/2025' AS DATETIME) " & _
            "AND AJ.FECHAAJUSTE <= CAST('31/03/2026' AS DATETIME) AND AJ.CODSUCURSAL = 515 ", 3))
        ' March 2025: 1 × 600.
        Assert.Equal("1401 0 600|5601 600 0", PropuestaDe("CODAJUSTE", 6000))
        ' March 2026: 2 × 600, separate from March 2025.
        Assert.Equal("1401 0 1200|5601 1200 0", PropuestaDe("CODAJUSTE", 6001))
        ' Mensual: la sucursal 32300 con cuentas de distintas últimas fechas del mes y la 32301 entre ellas dan una propuesta cada una.
        Maestros(32300)
        ' The two branches each belong to themselves after the update below.
        Maestros(32301)
        ' Branch 32300 has adjustments on 05/07 (product 400) and 20/07 (product 401). Branch
        ' 32301 has one on 10/07, which falls between them.
        Ejecutar("UPDATE SUCURSAL SET CODSUCURSALPERTENECE = CODSUCURSAL WHERE CODSUCURSAL BETWEEN 32300 AND 32301 " & _
            "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE BETWEEN 32300 AND 32302 DELETE FROM AJUSTE WHERE CODAJUSTE BETWEEN 32300 AND 32302 " & _
            "INSERT INTO AJUSTE(CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMAJUSTE, FECHAAJUSTE, CODMONEDA, COTIZACION1, COTIZACION2, TIPOAJUSTE) " & _
            "SELECT 32300, 1, 32300, 402, 32300, '05/07/2026', 1, 1, 1, 0 UNION ALL SELECT 32301, 1, 32300, 402, 32301, '20/07/2026', 1, 1, 1, 0 " & _
            "UNION ALL SELECT 32302, 1, 32301, 402, 32302, '10/07/2026', 1, 1, 1, 0 " & _
            "INSERT INTO AJUSTEDETALLE(CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) SELECT 32300, 400, 1, 600 UNION ALL SELECT 32301, 401, 1, 600 UNION ALL SELECT 32302, 400, 1, 600")
        ' Monthly July run for both branches.
        Assert.Equal("Registros Generados...", integracion.Ajustes(1, 1, 17, 0, 1, 32300, 0, "AND AJ.FECHAAJUSTE >= CAST('01/07/2026' AS DATETIME) " & _
            "AND AJ.FECHAAJUSTE <= CAST('31/07/2026' AS DATETIME) AND AJ.CODSUCURSAL BETWEEN 32300 AND 32301 ", 3))
        ' Both of 32300's adjustments land in one proposal: 600 each from 1401 and 1402.
        Assert.Equal("1401 0 600|1402 0 600|5601 1200 0", PropuestaDe("CODAJUSTE", 32300))
        ' 32301 has its own proposal.
        Assert.Equal("1401 0 600|5601 600 0", PropuestaDe("CODAJUSTE", 32302))
    End Sub

    <Fact>
    Public Sub SueldosProponenAnticiposLiquidacionesYProvision()
        ' Branch 509 and its own bank, department and employee.
        Maestros(509)
        ' Account 509-1 maps to 1119; department 509 gives the advance, payable and expense
        ' accounts. 5090 is an advance (TIPO 2) for the first half of May; 5091 is monthly (TIPO
        ' 1).
        Ejecutar("INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(509, '509-1', 1, 1119) " & _
            "INSERT INTO DEPARTAMENTOEMPRESA(CODDEPARTAMENTO, CODEMPRESA, NUMDEPARTAMENTO, DESDEPARTAMENTO, CUENTAANTICIPOSUELDO, CUENTASUELDOAPAGAR, CUENTASUELDO, CUENTABONIFICACION, " & _
            "CUENTAAGUINALDO, CUENTAVACACION, CUENTAPREAVISO, CUENTAINDEMNIZACION, CUENTAAPORTEPATRONAL, CUENTAIPSAPAGAR) VALUES(509, 1, '509', 'ADMINISTRACION', 1501, 2501, 5701, 5702, 5703, 5704, 5705, 5706, 5707, 2502) " & _
            "INSERT INTO EMPLEADO(CODEMPLEADO, CODDEPARTAMENTO, NUMEMPLEADO, APELLIDO, NOMBRE) VALUES(509, 509, '509', 'EMPLEADO', 'UNO') " & _
            "INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(5090, 1, 509, 509, '509-1', 2, '01/05/2026', '15/05/2026', 1000000, 1, 1, 1) " & _
            "INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(5091, 1, 509, 509, '509-1', 1, '01/05/2026', '31/05/2026', 2000000, 1, 1, 1)")
        ' El anticipo y la liquidación de otra empresa en el mismo mes no entran en las propuestas de la empresa 1.
        Ejecutar("INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(5093, 2, 509, 509, '509-1', 2, '01/05/2026', '15/05/2026', 7000, 1, 1, 1) " & _
            "INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(5094, 2, 509, 509, '509-1', 1, '01/05/2026', '31/05/2026', 500000, 1, 1, 1)")
        ' The half-month filter on alias L.
        Dim quincena As String = "AND L.FECHADESDE >= CAST('01/05/2026' AS DATETIME) AND L.FECHAHASTA <= CAST('15/05/2026' AS DATETIME) "
        ' Every process below returns this same message.
        Dim generados As String = "Registros Generados..."
        ' The advance proposal takes the half-month filter.
        Assert.Equal(generados, integracion.LiquidacionAnticipo(1, 1, 25, 0, 1, 509, 0, quincena, 1))
        ' The crediting of the advance takes the same filter.
        Assert.Equal(generados, integracion.AcreditacionAnticipo(1, 1, 26, 0, 1, 509, 0, quincena, 1))
        ' The monthly run covers all of May.
        Assert.Equal(generados, integracion.LiquidacionMensual(1, 1, 24, 0, 1, 509, 0, "AND L.FECHADESDE >= CAST('01/05/2026' AS DATETIME) AND L.FECHAHASTA <= CAST('31/05/2026' AS DATETIME) ", 1))
        ' El anticipo sale del banco, se acredita contra el sueldo a pagar; la liquidación paga el sueldo desde el banco.
        Assert.Equal("1119 0 1000000|1501 1000000 0", PropuestaDe("CODLIQUIDACION", 5090))
        ' The crediting links through CODLIQUIDACIONANT, not CODLIQUIDACION.
        Assert.Equal("1501 0 1000000|2501 1000000 0", PropuestaDe("CODLIQUIDACIONANT", 5090))
        ' 2000000 from the bank 1119 to salaries payable 2501.
        Assert.Equal("1119 0 2000000|2501 2000000 0", PropuestaDe("CODLIQUIDACION", 5091))
        ' La liquidación de mayo de la empresa 2 no entra en la propuesta de la empresa 1.
        Assert.Equal("", PropuestaDe("CODLIQUIDACION", 5094))
        ' Mensuales: el anticipo de marzo de 2025 y el de marzo de 2026 dan una propuesta cada uno.
        For Each anticipo As Object() In New Object()() {New Object() {6200, "01/03/2025", "15/03/2025", 100000}, New Object() {6201, "01/03/2026", "15/03/2026", 300000}}
            ' 6200–6201 are outside Limpieza's ranges for LIQUIDACIONBANCO, so the test deletes
            ' them first.
            Ejecutar("DELETE FROM LIQUIDACIONBANCO WHERE CODLIQUIDACION = @0 INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, " & _
                "FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(@0, 1, 509, 509, '509-1', 2, @1, @2, @3, 1, 1, 1)", anticipo)
        Next
        ' The employee filter keeps other employees' rows out of the run.
        Dim marzos As String = "AND L.FECHADESDE >= CAST('01/03/2025' AS DATETIME) AND L.FECHAHASTA <= CAST('31/03/2026' AS DATETIME) AND L.CODEMPLEADO = 509 "
        ' The advance proposal over the two Marches.
        Assert.Equal(generados, integracion.LiquidacionAnticipo(1, 1, 25, 0, 1, 509, 0, marzos, 1))
        ' The crediting over the same two Marches.
        Assert.Equal(generados, integracion.AcreditacionAnticipo(1, 1, 26, 0, 1, 509, 0, marzos, 1))
        ' 100000 for March 2025 alone.
        Assert.Equal("1119 0 100000|1501 100000 0", PropuestaDe("CODLIQUIDACION", 6200))
        ' The crediting of 6200 on its own.
        Assert.Equal("1501 0 100000|2501 100000 0", PropuestaDe("CODLIQUIDACIONANT", 6200))
        ' Provisión del cierre de mayo: sueldo menos descuentos y aporte patronal al debe, neto e IPS a pagar al haber.
        Ejecutar("INSERT INTO SUELDOCONFIG(CODEMPRESA, MOVI4, MOVI5, MOVI6, MOVI7, MOVI8, MOVI16, MOVI17) VALUES(1, 604, 605, 606, 607, 608, 616, 617) " & _
            "INSERT INTO TIPOMOVIMIENTOSUELDO(CODTIPOMOV, CODEMPRESA, NUMTIPOMOV, DESTIPOMOV, SUMARESTA) VALUES(601, 1, '1', 'SUELDO', 1) " & _
            "INSERT INTO TIPOMOVIMIENTOSUELDO(CODTIPOMOV, CODEMPRESA, NUMTIPOMOV, DESTIPOMOV, SUMARESTA) VALUES(609, 1, '9', 'IPS OBRERO', 0) " & _
            "INSERT INTO TIPOMOVIMIENTOSUELDO(CODTIPOMOV, CODEMPRESA, NUMTIPOMOV, DESTIPOMOV, SUMARESTA) VALUES(607, 1, '7', 'NETO', 2) " & _
            "INSERT INTO TIPOMOVIMIENTOSUELDO(CODTIPOMOV, CODEMPRESA, NUMTIPOMOV, DESTIPOMOV, SUMARESTA) VALUES(608, 1, '8', 'IPS', 2)")
        ' Per code: sueldo 601 for 3000000, IPS obrero 609 for 270000, neto 607 with NETO 2730000,
        ' and IPS 608 with NETO 3000000. All go on closing 5092.
        For Each movimiento As Object() In New Object()() {New Object() {601, 3000000, 0}, New Object() {609, 270000, 0}, New Object() {607, 0, 2730000}, New Object() {608, 0, 3000000}}
            ' The ParamArray gives the movement type, IMPORTEMOV and NETO.
            Ejecutar("INSERT INTO PROCESOCIERRE(CODCIERRE, CODEMPRESA, CODEMPLEADO, CODTIPOMOV, FECHADESDE, FECHAHASTA, IMPORTEMOV, NETO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                "VALUES(5092, 1, 509, @0, '01/05/2026', '31/05/2026', @1, @2, 1, 1, 1)", movimiento)
        Next
        ' El cierre de mayo de otra empresa no entra en la provisión de la empresa 1.
        Ejecutar("INSERT INTO TIPOMOVIMIENTOSUELDO(CODTIPOMOV, CODEMPRESA, NUMTIPOMOV, DESTIPOMOV, SUMARESTA) VALUES(611, 2, '1', 'SUELDO', 1) " & _
            "INSERT INTO PROCESOCIERRE(CODCIERRE, CODEMPRESA, CODEMPLEADO, CODTIPOMOV, FECHADESDE, FECHAHASTA, IMPORTEMOV, NETO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "VALUES(5095, 2, 509, 611, '01/05/2026', '31/05/2026', 400000, 0, 1, 1, 1)")
        ' The two filters use aliases PC and PCR.
        Assert.Equal(generados, integracion.ProvisionSueldo(1, 1, 23, 0, 1, 509, 0, "AND PC.FECHADESDE >= CAST('01/05/2026' AS DATETIME) AND PC.FECHAHASTA <= CAST('31/05/2026' AS DATETIME) ", _
            "AND PCR.FECHADESDE >= CAST('01/05/2026' AS DATETIME) AND PCR.FECHAHASTA <= CAST('31/05/2026' AS DATETIME) ", 1))
        ' 5701 takes 3000000 − 270000 = 2730000, credited to 2501 as the net. 765000 goes on 5707
        ' and 2502.
        Assert.Equal("2501 0 2730000|2502 0 765000|5701 2730000 0|5707 765000 0", PropuestaDe("CODCIERRE", 5092))
        ' Company 2's closing is not proposed.
        Assert.Equal("", PropuestaDe("CODCIERRE", 5095))
        ' El cierre de junio no tiene descuentos: el sueldo entero al debe.
        Ejecutar("INSERT INTO PROCESOCIERRE(CODCIERRE, CODEMPRESA, CODEMPLEADO, CODTIPOMOV, FECHADESDE, FECHAHASTA, IMPORTEMOV, NETO, CODMONEDA, COTIZACION1, COTIZACION2) " & _
            "SELECT 5093, 1, 509, T, '01/06/2026', '30/06/2026', I, N, 1, 1, 1 FROM (SELECT 601 AS T, 1000000 AS I, 0 AS N UNION SELECT 607, 0, 1000000) M")
        ' June, with only sueldo and neto.
        Assert.Equal(generados, integracion.ProvisionSueldo(1, 1, 23, 0, 1, 509, 0, "AND PC.FECHADESDE >= CAST('01/06/2026' AS DATETIME) AND PC.FECHAHASTA <= CAST('30/06/2026' AS DATETIME) ", _
            "AND PCR.FECHADESDE >= CAST('01/06/2026' AS DATETIME) AND PCR.FECHAHASTA <= CAST('30/06/2026' AS DATETIME) ", 1))
        ' With no discounts, 1000000 goes on both 5701 and 2501.
        Assert.Equal("2501 0 1000000|5701 1000000 0", PropuestaDe("CODCIERRE", 5093))
        ' Marzo de 2025 y marzo de 2026 dan una liquidación y una provisión cada uno.
        Ejecutar("DELETE FROM LIQUIDACIONBANCO WHERE CODLIQUIDACION BETWEEN 6400 AND 6599 DELETE FROM PROCESOCIERRE WHERE CODCIERRE BETWEEN 6400 AND 6599")
        ' mes(3) scales the amounts: 1 for March 2025, 2 for March 2026.
        For Each mes As Object() In New Object()() {New Object() {6400, "01/03/2025", "31/03/2025", 1}, New Object() {6401, "01/03/2026", "31/03/2026", 2}}
            ' Each month gets a liquidation of 1000 × mes(3) and closing lines of 1000, 100 and a
            ' net of 900, all scaled.
            Ejecutar("INSERT INTO LIQUIDACIONBANCO(CODLIQUIDACION, CODEMPRESA, CODEMPLEADO, CODBANCO, NUMCUENTA, TIPO, FECHADESDE, FECHAHASTA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                "VALUES(@0, 1, 509, 509, '509-1', 1, @1, @2, 1000 * @3, 1, 1, 1) " & _
                "INSERT INTO PROCESOCIERRE(CODCIERRE, CODEMPRESA, CODEMPLEADO, CODTIPOMOV, FECHADESDE, FECHAHASTA, IMPORTEMOV, NETO, CODMONEDA, COTIZACION1, COTIZACION2) SELECT @0, 1, 509, T, @1, @2, I * @3, N * @3, 1, 1, 1 " & _
                "FROM (SELECT 601 AS T, 1000 AS I, 0 AS N UNION SELECT 609, 100, 0 UNION SELECT 607, 0, 900) M", mes)
        Next
        ' {0} is the alias and {1} the key column that limits the run to 6400–6599.
        Dim meses As String = "AND {0}.FECHADESDE >= CAST('01/03/2025' AS DATETIME) AND {0}.FECHAHASTA <= CAST('31/03/2026' AS DATETIME) AND {0}.{1} BETWEEN 6400 AND 6599 "
        ' The liquidation run over both Marches.
        Assert.Equal(generados, integracion.LiquidacionMensual(1, 1, 24, 0, 1, 509, 0, String.Format(meses, "L", "CODLIQUIDACION"), 1))
        ' The provision run over both Marches, with the PC and PCR filters.
        Assert.Equal(generados, integracion.ProvisionSueldo(1, 1, 23, 0, 1, 509, 0, String.Format(meses, "PC", "CODCIERRE"), String.Format(meses, "PCR", "CODCIERRE"), 1))
        ' 1000 for March 2025 alone.
        Assert.Equal("1119 0 1000|2501 1000 0", PropuestaDe("CODLIQUIDACION", 6400))
        ' 1000 − 100 = 900.
        Assert.Equal("2501 0 900|5701 900 0", PropuestaDe("CODCIERRE", 6400))
    End Sub

    <Fact>
    Public Sub DiferenciaCambioDeComprasYTraspasoResumenDeCaja()
        ' Branch 510 holds the exchange purchases.
        Maestros(510)
        ' Voucher 401 and expense type 401 (loss). The purchases are exempt for 3000 (10/04) and
        ' 2000 (11/04), both pointing to purchase 5010 and payment 5050.
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(5100, 1, 510, 400, 401, 401, '5100', '10/04/2026', 5, 1, 1, 3000, 5010, 5050) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
            "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(5101, 1, 510, 400, 401, 401, '5101', '11/04/2026', 5, 1, 1, 2000, 5010, 5050)")
        ' One process per day.
        Assert.Equal("Registros Generados...", integracion.DiferenciaCambioCompraProv(1, 1, 0, 0, 1, 510, Dia("C.FECHACOMPRA", "10/04/2026")))
        ' The monthly process over one day.
        Assert.Equal("Registros Generados...", integracion.DiferenciaCambioMES(1, 1, 0, 0, 1, 510, Dia("C.FECHACOMPRA", "11/04/2026")))
        ' Pérdida por diferencia de cambio contra el proveedor.
        Assert.Equal("2101 0 3000|5401 3000 0", PropuestaDe("CODCOMPRA", 5100))
        ' 2000 for the 11/04 purchase.
        Assert.Equal("2101 0 2000|5401 2000 0", PropuestaDe("CODCOMPRA", 5101))
        ' Mensual: marzo de 2025, junio de 2025 y marzo de 2026 dan una propuesta cada uno.
        Ejecutar("DELETE FROM COMPRAS WHERE CODCOMPRA BETWEEN 6400 AND 6599")
        ' 6400 is March 2025 (300), 6401 March 2026 (600) and 6402 June 2025 (900); the array is
        ' not in date order.
        For Each compra As Object() In New Object()() {New Object() {6400, "10/03/2025", 300}, New Object() {6401, "06/03/2026", 600}, New Object() {6402, "10/06/2025", 900}}
            Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, CODTIPOGASTODET, NUMCOMPRA, FECHACOMPRA, ESTADO, CODMONEDA, COTIZACION1, " & _
                "TOTALEXENTA, CODCOMPRADIF, CODPAGODIF) VALUES(@0, 1, 510, 400, 401, 401, CONVERT(VARCHAR, @0), @1, 5, 1, 1, @2, 5010, 5050)", compra)
        Next
        ' Monthly mode over the two years, limited to codes 6400–6599.
        Assert.Equal("Registros Generados...", integracion.DiferenciaCambioMES(1, 1, 0, 0, 1, 510, _
            "AND C.FECHACOMPRA >= CAST('01/03/2025' AS DATETIME) AND C.FECHACOMPRA <= CAST('31/03/2026' AS DATETIME) AND C.CODCOMPRA BETWEEN 6400 AND 6599 "))
        ' 300 alone.
        Assert.Equal("2101 0 300|5401 300 0", PropuestaDe("CODCOMPRA", 6400))
        ' 600 alone.
        Assert.Equal("2101 0 600|5401 600 0", PropuestaDe("CODCOMPRA", 6401))
        ' 900 alone.
        Assert.Equal("2101 0 900|5401 900 0", PropuestaDe("CODCOMPRA", 6402))
    End Sub

    <Fact>
    Public Sub TraspasoContabilidadCajaResumenJuntaEnUnAsientoLasPropuestasDelDia()
        ' Branch 511 with its cash box.
        Maestros(511)
        ' The opening entry lets the transfer number its entries.
        Apertura()
        ' Box 511 and its form 400 both map to 1107; the income is 90000 on 12/04.
        Ejecutar("INSERT INTO CAJA(NUMCAJA, CODSUCURSAL, CODPLANCUENTA) VALUES('511', 511, 1107) " & _
            "INSERT INTO CUENTACAJA(NUMCAJA, CODFORCOBRO, CODPLANCUENTA) VALUES('511', 400, 1107) " & _
            "INSERT INTO CAJAINGRESOS(CODINGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, FECINGRESO, IMPORTE, COTIZACION1) VALUES(5110, 1, '511', 400, '12/04/2026', 90000, 1)")
        ' Two receipts of 45000 each, both linked to income 5110.
        For Each codigo As Integer In New Integer() {5110, 5111}
            Cobranza(codigo, 511, "12/04/2026", 1, 1, 45000, 1)
            Ejecutar("INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, CODINGRESO, CODFORCOBRO) VALUES(@0, 5110, 400)", codigo)
        Next
        ' A separate process class books the cash proposals.
        Dim proceso As New WelriTix.ProcesoIntegracionContable
        ' Fecha filters on an unaliased FECHA, as the transfer screen builds it.
        proceso.CobrosAClientesCaja(1, 1, 18, 0, 1, 511, 0, Fecha("12/04/2026"), 1)
        ' Las fechas, la sucursal y el módulo como los pasa la pantalla de traspaso de caja.
        Assert.Equal("El proceso de integración del  12/04/2026 hasta el 12/04/2026 ha culminado satisfactoriamente!", _
            integracion.TraspasoContabilidadCajaResumen(1, 1, "12/04/2026", "12/04/2026", "511", "511", "18"))
        ' One accounting entry for all of branch 511's proposals.
        Assert.Equal("1", Texto("SELECT COUNT(DISTINCT CODASIENTOCONTA) FROM MOVIASIENTO WHERE CODSUCURSAL = 511"))
        ' 1107 debited 2 × 45000 = 90000 and 1301 credited, in the accounting lines.
        Assert.Equal("1107 90000 0|1301 0 90000", Texto("SELECT D.CODPLANCUENTA, D.IMPORTED, D.IMPORTEH FROM DETASIENTO D WHERE D.CODASIENTO = " & _
            "(SELECT MAX(CODASIENTOCONTA) FROM MOVIASIENTO WHERE CODSUCURSAL = 511) ORDER BY D.CODDETASIENTO"))
        ' Sin fechas, como las deja vacías la pantalla, el traspaso no limita el periodo.
        Ejecutar("INSERT INTO CAJAINGRESOS(CODINGRESO, CODEMPRESA, NUMCAJA, CODFORCOBRO, FECINGRESO, IMPORTE, COTIZACION1) VALUES(5112, 1, '511', 400, '13/04/2026', 45000, 1)")
        ' A second day with one receipt of 45000.
        Cobranza(5112, 511, "13/04/2026", 1, 1, 45000, 1)
        Ejecutar("INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, CODINGRESO, CODFORCOBRO) VALUES(5112, 5112, 400)")
        ' The second day's proposal is booked.
        proceso.CobrosAClientesCaja(1, 1, 18, 0, 1, 511, 0, Fecha("13/04/2026"), 1)
        ' Empty dates do not limit the period.
        Assert.EndsWith("ha culminado satisfactoriamente!", integracion.TraspasoContabilidadCajaResumen(1, 1, "", "", "511", "511", "18"))
        ' A second distinct entry, for the second day.
        Assert.Equal("2", Texto("SELECT COUNT(DISTINCT CODASIENTOCONTA) FROM MOVIASIENTO WHERE CODSUCURSAL = 511"))
        ' El periodo fiscal que la pantalla compara con las fechas.
        Assert.Equal(#1/1/2026#, CDate(integracion.CargarParametrosContables(1, "INICIO")))
    End Sub

End Class
