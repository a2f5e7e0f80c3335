Imports Xunit

''' <summary>
''' Los procesos de WelriTix.welriTix (C#) tal como los llaman las pantallas de préstamos y bancos.
''' </summary>
Public Class WelriTixTests
    Implements IClassFixture(Of Limpieza)

    ''' <summary>
    ''' Un ingreso varios de caja de la sucursal en la fecha: cabecera en dólares (cotización 7000) y su
    ''' detalle con el concepto 402 (cuenta 4201). Prepara la configuración de préstamos (cuenta de caja
    ''' 1101) y el módulo Ingreso del sistema 3 si la base aún no los tiene.
    ''' </summary>
    Private Sub IngresoVario(ByVal codIngreso As Long, ByVal codSucursal As Long, ByVal fecha As String, ByVal importe As Decimal)
        Apertura()
        ' Runs with the same branch code that the header insert below receives as @1.
        Maestros(codSucursal)
        ' The three IF NOT EXISTS guards let tests that share one database create the
        ' configuration, the module and concept 402 only once. The header and detail inserts have
        ' no guard, so each call needs a CODINGRESO not used before. Parameters bind by position:
        ' @0 codIngreso, @1 codSucursal, @2 fecha, @3 importe. The detail repeats @3, so a fresh
        ' income has one line equal to its header; 10 dollars at 7000 is 70000 in the main
        ' currency.
        Ejecutar("IF NOT EXISTS (SELECT * FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = 1) INSERT INTO PRESTAMOCONFIGURACION(CODEMPRESA, CTACAJA) VALUES(1, 1101) " & _
            "IF NOT EXISTS (SELECT * FROM MODULOS WHERE DESMODULO = 'Ingreso') INSERT INTO MODULOS(CODMODULO, CODEMPRESA, CODSISTEMAS, DESMODULO) SELECT MAX(CODMODULO) + 1, 1, (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3'), 'Ingreso' FROM MODULOS " & _
            "IF NOT EXISTS (SELECT * FROM PRESTAMOCAJACONCEPTO WHERE CODCONCEPTO = 402) INSERT INTO PRESTAMOCAJACONCEPTO(CODCONCEPTO, CODEMPRESA, CODPLANCUENTA, DESCONCEPTO) VALUES(402, 1, 4201, 'INGRESO VARIO') " & _
            "INSERT INTO PRESTAMOCAJAINGRESOCAB(CODINGRESO, CODEMPRESA, CODSUCURSAL, CODMONEDA, COTIZACION1, ELIMINADO, FECHAINGRESO, IMPORTE) VALUES(@0, 1, @1, 2, 7000, 0, @2, @3) " & _
            "INSERT INTO PRESTAMOCAJAINGRESODET(CODINGRESO, CODINGRESODET, CODCONCEPTO, IMPORTE) VALUES(@0, 1, 402, @3)", codIngreso, codSucursal, fecha, importe)
    End Sub

    ''' <summary>
    ''' Two incomes of 10 dollars each at rate 7000 give 70000 + 70000 = 140000, as debit on cash
    ''' account 1101 and credit on concept account 4201. The first run is expected to return 2 for
    ''' these two incomes, although they hold three detail lines between them.
    ''' </summary>
    <Fact>
    Public Sub IngresosVariosProponeCajaAlDebeYConceptoAlHaberEnMonedaPrincipal()
        IngresoVario(4101, 401, "10/03/2026", 10)
        ' Otro ingreso del día con dos renglones (4 y 6 de sus 10 dólares): cuenta una vez.
        IngresoVario(32201, 401, "10/03/2026", 10)
        Ejecutar("UPDATE PRESTAMOCAJAINGRESODET SET IMPORTE = 4 WHERE CODINGRESO = 32201 INSERT INTO PRESTAMOCAJAINGRESODET(CODINGRESO, CODINGRESODET, CODCONCEPTO, IMPORTE) VALUES(32201, 2, 402, 6)")
        Dim welriTix As New WelriTix.welriTix
        Assert.Equal(2L, welriTix.IngresosVarios(Sucursal("401"), 1, 1, 401, "0", 1, 1))
        ' The expected text gives account, debit and credit for each line, with lines joined by
        ' "|".
        Assert.Equal("1101 140000 0|4201 0 140000", Propuesta(401))
        ' Ya integrado: una segunda corrida no encuentra nada.
        Assert.Equal(0L, welriTix.IngresosVarios(Sucursal("401"), 1, 1, 401, "0", 1, 1))
    End Sub

    ''' <summary>
    ''' The proposal from IngresosVarios (20 dollars × 7000 = 140000) is posted, checked line by
    ''' line and then reverted. Each operation returns a fixed message that the test compares
    ''' exactly, and on a second call each reports that it found nothing.
    ''' </summary>
    <Fact>
    Public Sub TraspasoAContabilidadCopiaLaPropuestaYRevertirAsientoLaDeshace()
        IngresoVario(4201, 402, "11/03/2026", 20)
        Dim welriTix As New WelriTix.welriTix
        welriTix.IngresosVarios(Sucursal("402"), 1, 1, 402, "0", 1, 1)
        Dim rango As String = Sucursal("402")
        Assert.Equal("Registros traspasados", welriTix.TraspasoAContabilidad(rango, 1, 1))
        ' The code of the posted entry is read from the proposal row of branch 402 and then used
        ' to inspect DETASIENTO and ASIENTOS.
        Dim asiento As Object = Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODSUCURSAL = 402")
        Assert.Equal("1101 140000 0|4201 0 140000", Texto("SELECT CODPLANCUENTA, IMPORTED, IMPORTEH FROM DETASIENTO WHERE CODASIENTO = @0 ORDER BY CODDETASIENTO", asiento))
        ' The new ASIENTOS row must carry the number now held in CONPARAMETRO.ULTIMOASIENTO, so
        ' posting leaves the company's last entry number at the one it just used.
        Assert.Equal(Valor("SELECT NUMASIENTO FROM ASIENTOS WHERE CODASIENTO = @0", asiento), Valor("SELECT ULTIMOASIENTO FROM CONPARAMETRO WHERE CODEMPRESA = 1"))
        ' Lo ya traspasado no se vuelve a traspasar.
        Assert.Equal("Registros no fueron traspasados", welriTix.TraspasoAContabilidad(rango, 1, 1))

        ' The fragment refers to aliases M, MM and IDE, so it only works inside a statement that
        ' defines M and MM. It limits the reversal to movements tied to cash income detail lines,
        ' and it ends in a WHERE on the company, after which rango is appended.
        Dim ingresos As String = " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON MM.CODINGRESO = IDE.CODINGRESO  AND MM.CODINGRESODET = IDE.CODINGRESODET  WHERE M.CODEMPRESA = 1 "
        Assert.Equal("Registros eliminados", welriTix.RevertirAsiento(ingresos & rango, "", 1, 1))
        ' Reverting deletes both the ASIENTOS header and its DETASIENTO lines, so both counts drop
        ' to 0.
        Assert.Equal("0 0", Texto("SELECT COUNT(*), (SELECT COUNT(*) FROM DETASIENTO WHERE CODASIENTO = @0) FROM ASIENTOS WHERE CODASIENTO = @0", asiento))
        ' The proposal row stays, but its link to the deleted entry is set back to NULL.
        Assert.Equal(DBNull.Value, Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODSUCURSAL = 402"))
        Assert.Equal("No existen registros a eliminar", welriTix.RevertirAsiento(ingresos & rango, "", 1, 1))
    End Sub

    <Fact>
    Public Sub TraspasoAContabilidadCobroPerJuntaLasLineasDeCadaCuenta()
        IngresoVario(4301, 403, "12/03/2026", 1)
        ' Inserted directly rather than through IngresoVario so that the currency and rate are 1
        ' and 1 instead of 2 and 7000.
        Ejecutar("INSERT INTO PRESTAMOCAJAINGRESOCAB(CODINGRESO, CODEMPRESA, CODSUCURSAL, CODMONEDA, COTIZACION1, ELIMINADO, FECHAINGRESO, IMPORTE) VALUES(4302, 1, 403, 1, 1, 0, '12/03/2026', 3000) " & _
            "INSERT INTO PRESTAMOCAJAINGRESODET(CODINGRESO, CODINGRESODET, CODCONCEPTO, IMPORTE) VALUES(4302, 1, 402, 3000)")
        Dim welriTix As New WelriTix.welriTix
        welriTix.IngresosVarios(Sucursal("403"), 1, 1, 403, "0", 1, 1)
        Assert.Equal("Registros traspasados", welriTix.TraspasoAContabilidadCobroPer(Sucursal("403"), 1, 1))
        Assert.Equal("1 1101 10000 0|2 4201 0 10000", Texto("SELECT D.CODDETASIENTO, D.CODPLANCUENTA, D.IMPORTED, D.IMPORTEH FROM MOVIASIENTO M " & _
            "INNER JOIN DETASIENTO D ON D.CODASIENTO = M.CODASIENTOCONTA WHERE M.CODSUCURSAL = 403 ORDER BY D.CODDETASIENTO"))
    End Sub

    ''' <summary>
    ''' The 5-dollar income produces a proposal that is deleted before any posting; the deletion
    ''' also removes its MOVIASIENTOMOVI links, and a second call finds nothing. The success text is
    ''' "Registros Eliminados" with a capital E, unlike the one from RevertirAsiento, and the
    ''' assertions compare exactly.
    ''' </summary>
    <Fact>
    Public Sub EliminaPropuestaAsientoBorraLaPropuestaSinTraspasarYModulosDejaDeListarla()
        IngresoVario(4401, 404, "13/03/2026", 5)
        Dim welriTix As New WelriTix.welriTix
        welriTix.IngresosVarios(Sucursal("404"), 1, 1, 404, "0", 1, 1)
        Dim modulos As DataTable = welriTix.Modulos(1).Tables("Table")
        ' While the proposal exists, the module list holds a row "Ingresos Varios", which is
        ' different text from the 'Ingreso' module row that IngresoVario inserts.
        Assert.Contains(modulos.Rows.Cast(Of DataRow), Function(fila) fila("DESMODULO") = "Ingresos Varios")
        ' The added condition, on alias MA, keeps only proposals whose CODASIENTOCONTA is still
        ' NULL, that is, not yet posted.
        Dim rango As String = Sucursal("404") & "AND MA.CODASIENTOCONTA IS NULL"
        Assert.Equal("Registros Eliminados", welriTix.EliminaPropuestaAsiento(rango, 1))
        Assert.Equal("", Propuesta(404))
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODINGRESO = 4401"))
        Assert.Equal("No existen registros para eliminar", welriTix.EliminaPropuestaAsiento(rango, 1))
    End Sub

    ''' <summary>Las cuentas 405-1 y 32201 del banco 405 (cuenta contable 1102), con un tipo de crédito (4102) y uno de débito (5102).</summary>
    Private Sub Banco()
        ' The whole batch runs only while credit type 405 is missing, so calls from later tests
        ' insert nothing. The debit type and both bank accounts depend on that same single check.
        ' Both accounts use currency 1 and ledger account 1102.
        Ejecutar("IF NOT EXISTS (SELECT * FROM TIPOCREDITO WHERE CODTIPOCREDITO = 405) BEGIN " & _
            "INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(405, '405-1', 1, 1102) " & _
            "INSERT INTO CUENTABANCARIA(CODBANCO, NUMCUENTA, CODMONEDA, CODPLANCUENTA) VALUES(405, '32201', 1, 1102) " & _
            "INSERT INTO TIPOCREDITO(CODTIPOCREDITO, CODEMPRESA, CODPLANCUENTA, DESTIPOCREDITO) VALUES(405, 1, 4102, 'INTERESES') " & _
            "INSERT INTO TIPODEBITO(CODTIPODEBITO, CODEMPRESA, CODPLANCUENTA, DESTIPODEBITO) VALUES(405, 1, 5102, 'COMISION') END")
    End Sub

    ''' <summary>
    ''' Only the credits of account '405-1' on 16/03 match the filter: 100000 at rate 1 plus 10 at
    ''' rate 7000 give 100000 + 70000 = 170000, as debit 1102 and credit 4102. A second run returns
    ''' 0, so credits already integrated are not proposed twice.
    ''' </summary>
    <Fact>
    Public Sub CreditosBancariosProponenBancoAlDebeYTipoDeCreditoAlHaber()
        Banco()
        Ejecutar("INSERT INTO CREDITOS(CODCREDITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPOCREDITO, FECHA, IMPORTE, EFECTIVO, COTIZACION1) VALUES(4501, 1, 405, '405-1', 405, '16/03/2026', 100000, 0, 1) " & _
            "INSERT INTO CREDITOS(CODCREDITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPOCREDITO, FECHA, IMPORTE, EFECTIVO, COTIZACION1) VALUES(4502, 1, 405, '405-1', 405, '16/03/2026', 10, 0, 7000) " & _
            "INSERT INTO CREDITOS(CODCREDITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPOCREDITO, FECHA, IMPORTE, EFECTIVO, COTIZACION1) VALUES(32201, 1, 405, '32201', 405, '16/03/2026', 500, 0, 1)")
        ' The filter is spliced in as SQL text with alias C and covers the whole day, from
        ' 00:00:00 to 23:59:59. The NUMCUENTA condition leaves out credit 32201.
        Dim fecha As String = " AND C.FECHA >= CAST('16/03/2026 00:00:00 ' AS DATETIME) AND C.FECHA <= CAST('16/03/2026 23:59:59 ' AS DATETIME) AND C.NUMCUENTA = '405-1' "
        Dim welriTix As New WelriTix.welriTix
        Assert.Equal(2L, welriTix.CreditosBancarios(fecha, 1, 1, 405, "0", 1, 1))
        Assert.Equal("1102 170000 0|4102 0 170000", Propuesta(405))
        ' Each of the two matched credits gets exactly one link row.
        Assert.Equal("2", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODCREDITO IN (4501, 4502)"))
        ' El crédito de la otra cuenta, fuera del filtro, queda sin integrar.
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODCREDITO = 32201"))
        Assert.Equal(0L, welriTix.CreditosBancarios(fecha, 1, 1, 405, "0", 1, 1))
    End Sub

    ''' <summary>
    ''' Of the three debits only 4601 (25000 at rate 1) passes: 4602 is marked ANULADO, and 32201 is
    ''' on account '32201'. It is proposed as debit 5102 and credit 1102 for 25000, the reverse
    ''' sides of a bank credit.
    ''' </summary>
    <Fact>
    Public Sub DebitosBancariosProponenTipoDeDebitoAlDebeYBancoAlHaber()
        Banco()
        Ejecutar("INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPODEBITO, FECHA, FECHAVENCIMIENTO, IMPORTE, COTIZACION1, ANULADO) VALUES(4601, 1, 405, '405-1', 405, '17/03/2026', '17/03/2026', 25000, 1, 0) " & _
            "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPODEBITO, FECHA, FECHAVENCIMIENTO, IMPORTE, COTIZACION1, ANULADO) VALUES(4602, 1, 405, '405-1', 405, '17/03/2026', '17/03/2026', 99000, 1, 1) " & _
            "INSERT INTO DEBITOS(CODDEBITO, CODEMPRESA, CODBANCO, NUMCUENTA, CODTIPODEBITO, FECHA, FECHAVENCIMIENTO, IMPORTE, COTIZACION1, ANULADO) VALUES(32201, 1, 405, '32201', 405, '17/03/2026', '17/03/2026', 700, 1, 0)")
        ' Filters on FECHAVENCIMIENTO rather than FECHA, with alias D; here both dates are the
        ' same day.
        Dim fecha As String = " AND D.FECHAVENCIMIENTO >= CAST('17/03/2026 00:00:00 ' AS DATETIME) AND D.FECHAVENCIMIENTO <= CAST('17/03/2026 23:59:59 ' AS DATETIME) AND D.NUMCUENTA = '405-1' "
        Dim welriTix As New WelriTix.welriTix
        ' Passes 406 where the credit test passes 405, and the proposal is then read with 406. The
        ' expected return is 2.
        Assert.Equal(2L, welriTix.DebitosBancarios(fecha, 1, 1, 406, "0", 1, 1))
        ' El débito anulado queda afuera, y el de la otra cuenta, fuera del filtro, sin integrar.
        Assert.Equal("1102 0 25000|5102 25000 0", Propuesta(406))
        Assert.Equal("0", Texto("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODDEBITO = 32201"))
    End Sub

    ''' <summary>
    ''' There are three purchases on 18/03. 4701 has ESTADO 5, a book row with no entry and one
    ''' detail line. 4702 has ESTADO NULL, and its CODCONCOMPRA points at book row 4702. 4703 has a
    ''' book row already tied to entry 99. After the supplier and stock removals only book row 4703
    ''' remains, 4701's detail line is gone, and purchase 4702 no longer points at a book row.
    ''' </summary>
    <Fact>
    Public Sub EliminarIntegracionDeComprasQuitaDelLibroLoQueNoPasoAAsientos()
        Maestros(407)
        Ejecutar("INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHACOMPRA) VALUES(4701, 1, 407, 5, '18/03/2026') " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHACOMPRA, CODCONCOMPRA) VALUES(4702, 1, 407, NULL, '18/03/2026', 4702) " & _
            "INSERT INTO COMPRAS(CODCOMPRA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHACOMPRA) VALUES(4703, 1, 407, 5, '18/03/2026') " & _
            "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, CODEMPRESA, CODASIENTO) VALUES(4701, 4701, 1, NULL) " & _
            "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, CODEMPRESA, CODASIENTO) VALUES(4702, 4702, 1, NULL) " & _
            "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, CODEMPRESA, CODASIENTO) VALUES(4703, 4703, 1, 99) " & _
            "INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA) VALUES(4701, 1, 1101)")
        ' Casting a date with no time gives midnight, so >= and <= the same date only match rows
        ' stored at midnight, as these inserts are.
        Dim fecha As String = "AND C.FECHACOMPRA >= CAST('18/03/2026' AS DATETIME) AND C.FECHACOMPRA <= CAST('18/03/2026' AS DATETIME) "
        Dim welriTix As New WelriTix.welriTix
        ' Both success texts begin with a space, and the comparison is exact.
        Assert.Equal(" Registros eliminados correctamente", welriTix.EliminarIntegracionComprasProveedores(1, fecha))
        Assert.Equal(" Registros eliminados correctamente", welriTix.EliminarIntegracionComprasStock(1, fecha))
        ' Queda solo la compra que ya tiene asiento.
        Assert.Equal("4703 0", Texto("SELECT CODCONCOMPRA, (SELECT COUNT(*) FROM CONCOMPRASDETALLE WHERE CODCONCOMPRA = 4701) FROM CONCOMPRAS WHERE CODCONCOMPRA BETWEEN 4701 AND 4703"))
        Assert.Equal(DBNull.Value, Valor("SELECT CODCONCOMPRA FROM COMPRAS WHERE CODCOMPRA = 4702"))
        ' On a second call nothing is left to remove; note the capital R in this message.
        Assert.Equal("No existen Registros para eliminar", welriTix.EliminarIntegracionComprasProveedores(1, fecha))
    End Sub

    ''' <summary>
    ''' An ordinary sale (VENTAS 4801) and a loan sale (PRESTAMOVENTAS 4802) both have book rows
    ''' without an entry. After the client and stock removals, neither CONVENTAS row nor 4801's
    ''' detail line remains.
    ''' </summary>
    <Fact>
    Public Sub EliminarIntegracionDeVentasQuitaDelLibroLoQueNoPasoAAsientos()
        Maestros(408)
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHAVENTA) VALUES(4801, 1, 408, 1, '19/03/2026') " & _
            "INSERT INTO PRESTAMOVENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHAVENTA) VALUES(4802, 1, 408, 0, '19/03/2026') " & _
            "INSERT INTO PRESTAMOVENTASDETALLE(CODVENTA, CODCONCEPTO, CANTIDADVENTA, PRECIOVENTABRUTO) VALUES(4802, 402, 1, 1000) " & _
            "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, CODEMPRESA, CODASIENTO) VALUES(4801, 4801, 1, NULL) " & _
            "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, CODEMPRESA, CODASIENTO) VALUES(4802, 4802, 1, NULL) " & _
            "INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA) VALUES(4801, 1, 1101)")
        Dim fecha As String = "AND V.FECHAVENTA >= CAST('19/03/2026' AS DATETIME) AND V.FECHAVENTA <= CAST('19/03/2026' AS DATETIME) "
        Dim welriTix As New WelriTix.welriTix
        Assert.Equal(" Registros eliminados correctamente", welriTix.EliminarIntegracionVentasClientes(1, fecha))
        Assert.Equal(" Registros eliminados correctamente", welriTix.EliminarIntegracionVentasStock(1, fecha))
        Assert.Equal("0 0", Texto("SELECT COUNT(*), (SELECT COUNT(*) FROM CONVENTASDETALLE WHERE CODCONVENTAS = 4801) FROM CONVENTAS WHERE CODCONVENTAS IN (4801, 4802)"))
    End Sub

    ''' <summary>
    ''' IngresoVario supplies the loan configuration and concept 402, and also adds a 1-dollar
    ''' income that the egress proposal leaves out. Egress 4902 has ELIMINADO = 1, so only the 30000
    ''' of 4901 is proposed, as debit 4201 and credit 1101. The expected count is 2.
    ''' </summary>
    <Fact>
    Public Sub EgresosVariosProponenConceptoAlDebeYCajaAlHaber()
        IngresoVario(4901, 409, "20/03/2026", 1)
        Ejecutar("INSERT INTO PRESTAMOCAJAEGRESO(CODEGRESO, CODEMPRESA, CODSUCURSAL, CODCONCEPTO, CODMONEDA, COTIZACION1, ELIMINADO, FECHAEGRESO, IMPORTE) VALUES(4901, 1, 409, 402, 1, 1, 0, '20/03/2026', 30000) " & _
            "INSERT INTO PRESTAMOCAJAEGRESO(CODEGRESO, CODEMPRESA, CODSUCURSAL, CODCONCEPTO, CODMONEDA, COTIZACION1, ELIMINADO, FECHAEGRESO, IMPORTE) VALUES(4902, 1, 409, 402, 1, 1, 1, '20/03/2026', 90000)")
        Dim welriTix As New WelriTix.welriTix
        ' The branch filter, on alias SU, compares NUMSUCURSAL as text between '409' and '409'.
        Assert.Equal(2L, welriTix.EgresosVarios("AND SU.NUMSUCURSAL >= '409' AND SU.NUMSUCURSAL <= '409' ", 1, 1, 409, "0", 1, 1))
        ' El egreso eliminado queda afuera.
        Assert.Equal("1101 0 30000|4201 30000 0", Propuesta(409))
    End Sub

End Class
