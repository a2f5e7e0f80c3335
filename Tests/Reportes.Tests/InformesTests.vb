Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Datos de los informes (TalnoTec.Informes) pedidos como los piden las pantallas, contra la base de
''' prueba. Cada prueba carga sus filas con claves 91xx, que borra antes de cargarlas.
''' </summary>
Public Class InformesTests

    ''' <summary>
    ''' xUnit builds a new class instance for each fact, so every fact works with its own Informes
    ''' object.
    ''' </summary>
    Private informe As New TalnoTec.Informes

    ''' <summary>
    ''' Every row must hold a value in the column, because Field(Of Decimal) cannot take DBNull.
    ''' </summary>
    Private Shared Function Total(ByVal tabla As DataTable, ByVal columna As String) As Decimal
        Return tabla.AsEnumerable.Sum(Function(r) r.Field(Of Decimal)(columna))
    End Function

    ''' <summary>
    ''' Values come back in table order, so assertions on the array also check row order.
    ''' </summary>
    Private Shared Function Columna(ByVal tabla As DataTable, ByVal nombre As String) As String()
        Return tabla.AsEnumerable.Select(Function(r) r.Field(Of String)(nombre)).ToArray
    End Function

    ' Sucursal T91, cuentas 9.1.01 y 9.1.02 y la moneda 9101 (dólar de prueba).
    Private Shared Sub Maestros()
        ' The 91xx values are only keys. These rows belong to company 1, which is the company the
        ' report calls receive.
        Fila("SUCURSAL", "CODSUCURSAL,NUMSUCURSAL,DESSUCURSAL,CODEMPRESA", 9101, "T91", "Sucursal prueba", 1)
        Fila("PLANCUENTAS", "CODPLANCUENTA,NUMPLANCUENTA,DESPLANCUENTA,CODEMPRESA", 9101, "9.1.01", "Caja prueba", 1)
        Fila("PLANCUENTAS", "CODPLANCUENTA,NUMPLANCUENTA,DESPLANCUENTA,CODEMPRESA", 9102, "9.1.02", "Ventas prueba", 1)
        Fila("MONEDA", "CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,CODEMPRESA", 9101, "U91", "Dolar prueba", 2, 1)
    End Sub

    <Fact>
    Public Sub PropuestaDeAsientoFiltraPorSucursalSistemaModuloYFechaYConvierteALaMoneda()
        Maestros()
        Fila("SISTEMAS", "CODSISTEMAS,NUMSISTEMAS,DESSISTEMAS,CODEMPRESA", 9101, "91", "Sistema prueba", 1)
        Fila("MODULOS", "CODMODULO,DESMODULO,CODSISTEMAS,CODEMPRESA", 9101, "Modulo prueba", 9101, 1)
        ' Both entries share branch, system and module, but only the 5 March one falls inside the
        ' March range used below.
        Fila("MOVIASIENTO", "CODASIENTO,CODSUCURSAL,CODSISTEMAS,CODMODULO,CODEMPRESA,NUMMOVIMIENTO,FECHAASIENTO", 9101, 9101, 9101, 9101, 1, 77, New Date(2031, 3, 5))
        Fila("MOVIASIENTO", "CODASIENTO,CODSUCURSAL,CODSISTEMAS,CODMODULO,CODEMPRESA,NUMMOVIMIENTO,FECHAASIENTO", 9102, 9101, 9101, 9101, 1, 78, New Date(2031, 4, 5))
        ' Entry 9101 balances, with 14000 debit on 9.1.01 and 14000 credit on 9.1.02. Detail 9103
        ' with 500 belongs to the April entry and must drop out.
        Fila("MOVIASIENTODET", "CODDETASIENTO,CODASIENTO,CODPLANCUENTA,IMPORTEDEBE,IMPORTEHABER,COMENTARIO", 9101, 9101, 9101, 14000, 0, "Venta")
        Fila("MOVIASIENTODET", "CODDETASIENTO,CODASIENTO,CODPLANCUENTA,IMPORTEDEBE,IMPORTEHABER,COMENTARIO", 9102, 9101, 9102, 0, 14000, "Venta")
        Fila("MOVIASIENTODET", "CODDETASIENTO,CODASIENTO,CODPLANCUENTA,IMPORTEDEBE,IMPORTEHABER,COMENTARIO", 9103, 9102, 9101, 500, 0, "Otro mes")
        ' The fragment uses the report query's aliases S, SI and M, with dd/MM/yyyy dates cast to
        ' DATETIME exactly as the screen writes them.
        Dim condicion As String = "AND S.NUMSUCURSAL >= 'T91' AND S.NUMSUCURSAL <= 'T91' AND SI.NUMSISTEMAS >= '91' AND SI.NUMSISTEMAS <= '91' AND M.CODMODULO = 9101 " & _
            " AND M.FECHAASIENTO >= CAST('01/03/2031 00:00:00 ' AS DATETIME) AND M.FECHAASIENTO <= CAST('31/03/2031 23:59:59 ' AS DATETIME) "

        ' The call passes currency 9101 with rate 7000, then 2 and company 1. The 2 is what the
        ' assertions later read back in Numero5 of the detail and Numero1 of the header.
        Dim ds As DataSet = informe.infRangoPropuestaAsiento("Sucursal prueba", "Sucursal prueba", "Sistema prueba", "Sistema prueba", "Modulo prueba", "01/03/2031", "31/03/2031", 9101, "Dolar prueba", 7000D, 2, 1, condicion)

        Dim detalle As DataTable = ds.Tables("Detalle")
        ' Only the two March lines remain, ordered by account number. The April 500 is excluded,
        ' so debits and credits each total 14000.
        Assert.Equal(New String() {"9.1.01", "9.1.02"}, Columna(detalle, "Campo4"))
        Assert.Equal(14000D, Total(detalle, "Numero3"))
        Assert.Equal(14000D, Total(detalle, "Numero4"))
        Assert.Equal(2D, CDec(detalle.Rows(0)("Numero5")))
        ' The entry date comes back as dd/MM/yyyy text.
        Assert.Equal("05/03/2031", detalle.Rows(0)("Campo3"))
        Assert.Equal(2D, CDec(ds.Tables("Cabecera").Rows(0)("Numero1")))
    End Sub

    ' Banco B91 con una cuenta en dólares y dos créditos de distinta cotización.
    Private Shared Sub Creditos()
        Maestros()
        Fila("BANCO", "CODBANCO,NUMBANCO,DESBANCO", 9101, "B91", "Banco prueba")
        ' The account belongs to bank 9101 and is kept in currency 9101, the test dollar.
        Fila("CUENTABANCARIA", "CODBANCO,NUMCUENTA,CODMONEDA,DESCRIPCION", 9101, "C91", 9101, "Cuenta prueba")
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODEMPRESA,PRIORIDAD,CODPLANCUENTA", 9101, "91", "Deposito prueba", 1, 1, 9101)
        ' Credit 9101 has IMPORTE 100 plus EFECTIVO 50 at rate 7000. Credit 9102 has 200 and no
        ' cash at rate 7100.
        Fila("CREDITOS", "CODCREDITO,CODBANCO,NUMCUENTA,CODTIPOCREDITO,CODEMPRESA,IMPORTE,EFECTIVO,COTIZACION1,FECHA,NUMDEPOSITO", 9101, 9101, "C91", 9101, 1, 100, 50, 7000, New Date(2031, 3, 5), 1)
        Fila("CREDITOS", "CODCREDITO,CODBANCO,NUMCUENTA,CODTIPOCREDITO,CODEMPRESA,IMPORTE,EFECTIVO,COTIZACION1,FECHA,NUMDEPOSITO", 9102, 9101, "C91", 9101, 1, 200, 0, 7100, New Date(2031, 3, 6), 2)
    End Sub

    <Fact>
    Public Sub CargaDeCreditosResumeODetallaYPasaALaMonedaElegida()
        Creditos()
        ' Como arma la condición la pantalla: banco, cuentas y tipos con un espacio antes de la comilla.
        Dim condiciones As String = " AND B.NUMBANCO = 'B91 ' AND CB.NUMCUENTA >= 'C91 ' AND CB.NUMCUENTA <= 'C91 ' AND TC.NUMTIPOCREDITO >= '91 ' AND TC.NUMTIPOCREDITO <= '91 '" & _
            " AND C.FECHA >= CAST('01/03/2031' AS DATETIME) AND C.FECHA <= CAST('31/03/2031' AS DATETIME)"

        ' The summary asks for currency 1 at rate "1" with 0 decimals, and the detail asks for the
        ' account's own currency 9101. Both use the same filter.
        Dim resumen As DataTable = informe.infRangoControlCargaCreditos("Banco prueba", "C91", "", "C91", "", "91", "91", "01/03/2031", "31/03/2031", 1, "Guaranies", "1", 0, condiciones, 0).Tables("Detalle")
        Dim detalle As DataTable = informe.infRangoControlCargaCreditosDetalle("Banco prueba", "C91", "", "C91", "", "91", "91", "01/03/2031", "31/03/2031", 9101, "Dolar prueba", "7000", 2, condiciones, 0).Tables("Detalle")

        ' Both credits collapse into a single row. Numero1 adds IMPORTE and EFECTIVO (100 + 50 +
        ' 200 + 0 = 350), and Numero3 counts the credits.
        Assert.Equal(1, resumen.Rows.Count)
        Assert.Equal(350D, CDec(resumen.Rows(0)("Numero1")))
        Assert.Equal(2D, CDec(resumen.Rows(0)("Numero3")))
        ' En guaraníes cada crédito pasa por su propia cotización: 150 x 7000 + 200 x 7100.
        Assert.Equal(2470000D, CDec(resumen.Rows(0)("Numero2")))
        ' En la moneda de la cuenta el importe queda como está.
        Assert.Equal(New String() {"1", "2"}, Columna(detalle, "Campo6"))
        ' Campo6 carries each NUMDEPOSITO. The detail currency matches the account's, so the
        ' amounts still add to 350.
        Assert.Equal(350D, Total(detalle, "Numero2"))
    End Sub

    <Fact>
    Public Sub CargaDeDebitosFiltraPorEstadoYVencimiento()
        Creditos()
        Fila("TIPODEBITO", "CODTIPODEBITO,NUMTIPODEBITO,DESTIPODEBITO,CODEMPRESA", 9101, "91", "Cheque prueba", 1)
        ' Both debits were issued in February and fall due in March, so the date filter keeps
        ' both. Only the DEBITADO flag separates them.
        Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,CODEMPRESA,IMPORTE,COTIZACION1,FECHA,FECHAVENCIMIENTO,NUMBOLETA,NOMBREBENE,DEBITADO", 9101, 9101, "C91", 9101, 1, 80, 7000, New Date(2031, 2, 20), New Date(2031, 3, 10), "5001", "Proveedor prueba", 1)
        Fila("DEBITOS", "CODDEBITO,CODBANCO,NUMCUENTA,CODTIPODEBITO,CODEMPRESA,IMPORTE,COTIZACION1,FECHA,FECHAVENCIMIENTO,NUMBOLETA,NOMBREBENE,DEBITADO", 9102, 9101, "C91", 9101, 1, 30, 7000, New Date(2031, 2, 21), New Date(2031, 3, 11), "5002", "Proveedor prueba", 0)
        ' "DEBITADO" con fechas de vencimiento, como la pantalla con la casilla marcada.
        Dim condiciones As String = " AND DEBITADO = 1  AND B.NUMBANCO = 'B91 ' AND D.FECHAVENCIMIENTO >= CAST('01/03/2031' AS DATETIME) AND D.FECHAVENCIMIENTO <= CAST('31/03/2031' AS DATETIME)"

        ' The range dates passed here are only header text; the due-date filter lives in
        ' condiciones. The "DEBITADO" argument reappears in the header.
        Dim ds As DataSet = informe.infRangoControlCargaDebito("Banco prueba", "", "", "", "", "", "", "01/03/2031", "31/03/2031", 1, "Guaranies", "1", 0, condiciones, "DEBITADO", 0)

        Dim detalle As DataTable = ds.Tables("Detalle")
        Assert.Equal(New String() {"5001"}, Columna(detalle, "Campo6"))
        Assert.Equal(80D, CDec(detalle.Rows(0)("Numero1")))
        ' 80 at rate 7000 gives 560000 guaraníes.
        Assert.Equal(560000D, CDec(detalle.Rows(0)("Numero2")))
        Assert.Equal("DEBITADO", ds.Tables("Cabecera").Rows(0)("Campo10"))
    End Sub

    <Fact>
    Public Sub AsociacionesSinCuentaDejanFueraLasEliminadas()
        Maestros()
        Fila("ASOCIACION", "CODASOCIACION,NUMASOCIACION,DESCRIPCION,CODEMPRESA,ELIMINADO,CTACLIENTE", 9101, "91", "Beta asociacion", 1, 0, 9101)
        Fila("ASOCIACION", "CODASOCIACION,NUMASOCIACION,DESCRIPCION,CODEMPRESA,ELIMINADO,CTACLIENTE", 9102, "92", "Alfa asociacion", 1, 0, Nothing)
        Fila("ASOCIACION", "CODASOCIACION,NUMASOCIACION,DESCRIPCION,CODEMPRESA,ELIMINADO,CTACLIENTE", 9103, "93", "Borrada", 1, 1, Nothing)
        ' A row qualifies when any one of its accounts is missing. Beta has CTACLIENTE but lacks
        ' the others, so it still appears.
        Dim condicion As String = "AND A.NUMASOCIACION >= '91' AND A.NUMASOCIACION <= '93' AND (A.CTACLIENTE IS NULL OR A.CTAINTERESAVENCER IS NULL OR A.CTABONIFIPAGADA IS NULL OR A.CTAINTDOCADEVENGAR IS NULL OR A.CTAINTERESCOBRADO IS NULL OR A.CTADEUDORESVARIOS IS NULL)"

        ' The ", DESCRIPCION" suffix sets the order, so Alfa comes before Beta. Borrada is left
        ' out because its ELIMINADO is 1.
        Dim detalle As DataTable = informe.infRangoCtaContableAsociacion("Beta asociacion", "Borrada", "", "", "", "", "", "", "", "", 0, condicion, ", DESCRIPCION", 0).Tables("Detalle")

        Assert.Equal(New String() {"Alfa asociacion", "Beta asociacion"}, Columna(detalle, "Campo2"))
        ' Campo8 holds the client account number, and an empty string when there is none.
        Assert.Equal(New String() {"", "9.1.01"}, Columna(detalle, "Campo8"))
    End Sub

    <Fact>
    Public Sub ClientesDePrestamoConSuCuentaEnElOrdenElegido()
        Maestros()
        Fila("PRESTAMOCLIENTE", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODPLANCUENTA,CODEMPRESA,ELIMINADO,FECHAINGRESO", 9101, "T9101", "Zeta", "Ana", 9101, 1, 0, New Date(2031, 3, 5))
        Fila("PRESTAMOCLIENTE", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODPLANCUENTA,CODEMPRESA,ELIMINADO,FECHAINGRESO", 9102, "T9102", "Alfa", "Luis", Nothing, 1, 0, New Date(2031, 3, 6))

        ' The ", CLIENTE" suffix sorts by full name, so "Alfa Luis" comes before "Zeta Ana" even
        ' though Zeta has the lower key.
        Dim detalle As DataTable = informe.infRangoCtaContableCliente("Zeta Ana", "Alfa Luis", "", "", "", "", "", "", "", "", 0, "AND PC.NUMCLIENTE >= 'T9101' AND PC.NUMCLIENTE <= 'T9102' ", ", CLIENTE", 0, 0).Tables("Detalle")

        Assert.Equal(New String() {"Alfa Luis", "Zeta Ana"}, Columna(detalle, "Campo2"))
        Assert.Equal(New String() {"", "9.1.01"}, Columna(detalle, "Campo8"))
        ' Rows(1) is Zeta once sorted, and its entry date comes back as dd/MM/yyyy text.
        Assert.Equal("05/03/2031", detalle.Rows(1)("Campo4"))
    End Sub

    <Fact>
    Public Sub ConceptosDeCajaEnOrdenAlfabeticoONumerico()
        Maestros()
        Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,NUMCONCEPTO,DESCONCEPTO,CODPLANCUENTA,CODEMPRESA", 9101, "K9", "Concepto nueve", 9101, 1)
        Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,NUMCONCEPTO,DESCONCEPTO,CODPLANCUENTA,CODEMPRESA", 9102, "K10", "Concepto diez", Nothing, 1)
        ' As strings 'K10' sorts before 'K9', so this range holds both concepts, and text and
        ' numeric order differ.
        Dim condicion As String = "AND C.NUMCONCEPTO >= 'K10' AND C.NUMCONCEPTO <= 'K9' "

        Dim alfabetico As DataTable = informe.infCtaContableConceptoCaja("Concepto diez", "Concepto nueve", 0, condicion, Nothing, 0).Tables("Detalle")
        ' Only the last argument changes: 0 sorts the codes as text, 1 sorts them by number.
        Dim numerico As DataTable = informe.infCtaContableConceptoCaja("Concepto diez", "Concepto nueve", 0, condicion, Nothing, 1).Tables("Detalle")

        Assert.Equal(New String() {"K10", "K9"}, Columna(alfabetico, "Campo1"))
        Assert.Equal(New String() {"K9", "K10"}, Columna(numerico, "Campo1"))
        ' The account appears as its number, three spaces, then its description.
        Assert.Equal("9.1.01   Caja prueba", numerico.Rows(0)("Campo3"))
    End Sub

    <Fact>
    Public Sub TiposDeCreditoDeLaEmpresaDeLaSesion()
        Creditos()
        ' The 1 here is the company, matching the CODEMPRESA loaded by Creditos.
        Dim ds As DataSet = informe.infCtaContableTipoCredito("Deposito prueba", "Deposito prueba", 1, "AND T.NUMTIPOCREDITO >= '91' AND T.NUMTIPOCREDITO <= '91' ", Nothing, 0)

        Dim detalle As DataTable = ds.Tables("Detalle")
        Assert.Equal(New String() {"Deposito prueba"}, Columna(detalle, "Campo2"))
        Assert.Equal("9.1.01   Caja prueba", detalle.Rows(0)("Campo3"))
        Assert.Equal("Si", detalle.Rows(0)("Campo4"))
    End Sub

    ' Un concepto de caja y dos movimientos en T91 en marzo de 2031: uno en dólares y otro en guaraníes
    ' (moneda 1) a cotización 1; más uno eliminado.
    Private Shared Sub Caja()
        Maestros()
        Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,NUMCONCEPTO,DESCONCEPTO,CODPLANCUENTA,CODEMPRESA", 9103, "T91", "Gasto prueba", 9101, 1)
    End Sub

    <Fact>
    Public Sub EgresosVariosEnLaMonedaElegidaSinLosEliminados()
        Caja()
        ' Egreso 9101 is 10 in currency 9101 at rate 7000, and 9102 is 35000 in currency 1 at rate
        ' 1. Egreso 9103 is marked ELIMINADO.
        Fila("PRESTAMOCAJAEGRESO", "CODEGRESO,CODSUCURSAL,CODCONCEPTO,CODMONEDA,IMPORTE,COTIZACION1,FECHAEGRESO,ELIMINADO,CODEMPRESA", 9101, 9101, 9103, 9101, 10, 7000, New Date(2031, 3, 5), 0, 1)
        Fila("PRESTAMOCAJAEGRESO", "CODEGRESO,CODSUCURSAL,CODCONCEPTO,CODMONEDA,IMPORTE,COTIZACION1,FECHAEGRESO,ELIMINADO,CODEMPRESA", 9102, 9101, 9103, 1, 35000, 1, New Date(2031, 3, 6), 0, 1)
        Fila("PRESTAMOCAJAEGRESO", "CODEGRESO,CODSUCURSAL,CODCONCEPTO,CODMONEDA,IMPORTE,COTIZACION1,FECHAEGRESO,ELIMINADO,CODEMPRESA", 9103, 9101, 9103, 9101, 99, 7000, New Date(2031, 3, 6), 1, 1)
        Dim condicion As String = "AND SU.NUMSUCURSAL >= 'T91' AND SU.NUMSUCURSAL <= 'T91' AND E.FECHAEGRESO  >= CAST('01/03/2031 00:00:00 ' AS DATETIME) AND CAST(E.FECHAEGRESO AS DATETIME) <= CAST('31/03/2031 23:59:59 ' AS DATETIME) "

        Dim detalle As DataTable = informe.infRangoEgresosVarios("Sucursal prueba", "Sucursal prueba", "01/03/2031", "31/03/2031", 9101, "Dolar prueba", "7000", 2, 0, condicion, 0).Tables("Detalle")

        ' Numero1 holds CODEGRESO, and 9103 is missing because it is eliminated.
        Assert.Equal(New Decimal() {9101D, 9102D}, detalle.AsEnumerable.Select(Function(r) r.Field(Of Decimal)("Numero1")).ToArray)
        ' 10 dólares y 35000 guaraníes a 7000 = 5 dólares.
        Assert.Equal(15D, Total(detalle, "Numero3"))
    End Sub

    <Fact>
    Public Sub IngresosVariosUnRenglonPorConcepto()
        Caja()
        Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,NUMCONCEPTO,DESCONCEPTO,CODPLANCUENTA,CODEMPRESA", 9104, "T92", "Interes prueba", 9102, 1)
        ' A single 21000 guaraní header at rate 1 is split across two concepts, 14000 and 7000.
        Fila("PRESTAMOCAJAINGRESOCAB", "CODINGRESO,CODSUCURSAL,CODMONEDA,IMPORTE,COTIZACION1,FECHAINGRESO,ELIMINADO,CODEMPRESA", 9101, 9101, 1, 21000, 1, New Date(2031, 3, 5), 0, 1)
        Fila("PRESTAMOCAJAINGRESODET", "CODINGRESODET,CODINGRESO,CODCONCEPTO,IMPORTE", 9101, 9101, 9103, 14000)
        Fila("PRESTAMOCAJAINGRESODET", "CODINGRESODET,CODINGRESO,CODCONCEPTO,IMPORTE", 9102, 9101, 9104, 7000)
        Dim condicion As String = "AND SU.NUMSUCURSAL >= 'T91' AND SU.NUMSUCURSAL <= 'T91' "

        ' No dates are given, and the final 1 asks for one row per concept.
        Dim detalle As DataTable = informe.infRangoIngresosVarios("Sucursal prueba", "Sucursal prueba", "", "", 9101, "Dolar prueba", "7000", 2, 0, condicion, 1).Tables("Detalle")

        ' Sorted here because the row order is not what this fact checks.
        Assert.Equal(New String() {"Gasto prueba", "Interes prueba"}, Columna(detalle, "Campo5").OrderBy(Function(s) s).ToArray)
        Assert.Equal(21000D, Total(detalle, "Numero2"))
        ' 21000 guaraníes divided by 7000 gives 3 dollars across both rows.
        Assert.Equal(3D, Total(detalle, "Numero3"))
    End Sub

    <Fact>
    Public Sub ControlDeLiquidacionPorCierreYPorTipoDeMovimiento()
        Maestros()
        ' SUMARESTA 1 marks the salary type and 0 marks the contribution type, which the
        ' liquidation totals use below.
        Fila("TIPOMOVIMIENTOSUELDO", "CODTIPOMOV,NUMTIPOMOV,DESTIPOMOV,SUMARESTA,CODEMPRESA", 9101, "T91", "Sueldo prueba", 1, 1)
        Fila("TIPOMOVIMIENTOSUELDO", "CODTIPOMOV,NUMTIPOMOV,DESTIPOMOV,SUMARESTA,CODEMPRESA", 9102, "T92", "Aporte prueba", 0, 1)
        ' Closings repeat CODCIERRE once per movement, so they are cleared by branch and inserted
        ' directly instead of through Fila.
        Ejecutar("DELETE FROM PROCESOCIERRE WHERE CODSUCURSAL = @0", 9101)
        ' Every movement goes to branch 9101, company 1, TIPOCIERRE 3 and March 2031; only
        ' closing, type, sign and amount vary.
        Dim movimiento = Sub(cierre As Integer, tipoMov As Integer, sumaResta As Integer, importe As Decimal) Ejecutar( _
            "INSERT INTO PROCESOCIERRE (CODCIERRE,CODTIPOMOV,SUMARESTA,IMPORTEMOV,CODSUCURSAL,CODEMPRESA,TIPOCIERRE,FECHADESDE,FECHAHASTA) VALUES (@0,@1,@2,@3,@4,@5,@6,@7,@8)", _
            cierre, tipoMov, sumaResta, importe, 9101, 1, 3, New Date(2031, 3, 1), New Date(2031, 3, 31))
        ' Closing 9101 has 3000000 added and 270000 subtracted, while closing 9102 has only the
        ' salary.
        movimiento(9101, 9101, 1, 3000000D)
        movimiento(9101, 9102, 0, 270000D)
        movimiento(9102, 9101, 1, 3000000D)
        ' Only closing 9101 is linked to an accounting entry, which is what the integrada filter
        ' tests.
        Fila("MOVIASIENTOMOVI", "CODCIERRESUELDOLIQ,CODASIENTO", 9101, 9101)
        Dim condiciones As String = " AND S.NUMSUCURSAL >= 'T91' AND S.NUMSUCURSAL <= 'T91'  AND pc.FECHAdesde BETWEEN CAST('01/03/2031' AS DATETIME) AND CAST('31/03/2031' AS DATETIME) "
        Dim integrada As String = " AND ((SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) > 0 OR (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) > 0 )"
        ' The xsd schema is looked for beside the application path returned by AppPath(False).
        Dim formato As String = New Funcion.Sistema().AppPath(False) & "\DsBalance.xsd"

        Dim cierres As DataTable = informe.infControlLiquidacion1(formato, 1, "Empresa", "T91", "T91", "01/03/2031", "31/03/2031", "", "", condiciones).Tables("Detalle")
        Dim integrados As DataTable = informe.infControlLiquidacion1(formato, 1, "Empresa", "T91", "T91", "01/03/2031", "31/03/2031", "", "", condiciones & integrada).Tables("Detalle")
        Dim porTipo As DataTable = informe.infControlLiquidacion2(formato, 1, "Empresa", "T91", "T91", "01/03/2031", "31/03/2031", "", "", condiciones & integrada).Tables("Detalle")

        Assert.Equal(New String() {"Si", "No"}, Columna(cierres, "Campo12"))
        ' Closing 9101 nets 3000000 − 270000 = 2730000 and is marked integrated ("Si"). Closing
        ' 9102 stays at 3000000 with "No".
        Assert.Equal(New Decimal() {2730000D, 3000000D}, cierres.AsEnumerable.Select(Function(r) r.Field(Of Decimal)("Numero4")).ToArray)
        Assert.Equal(1, integrados.Rows.Count)
        ' With the integrated filter, only closing 9101 remains, and Numero3 carries its 270000
        ' subtraction.
        Assert.Equal(270000D, CDec(integrados.Rows(0)("Numero3")))
        ' The per-type report lists salary before contribution.
        Assert.Equal(New String() {"Sueldo prueba", "Aporte prueba"}, Columna(porTipo, "Campo7"))
    End Sub

    <Fact>
    Public Sub ElVisorMuestraLosDatosQueRecibeElInforme()
        Caja()
        ' Declared as Object, so SetDataSource is resolved by late binding at run time.
        Dim reporte As Object = New Reportes.infCtaContableConceptoCaja
        reporte.SetDataSource(informe.infCtaContableConceptoCaja("Gasto prueba", "Gasto prueba", 0, "AND C.NUMCONCEPTO >= 'T91' AND C.NUMCONCEPTO <= 'T91' ", Nothing, 0))
        Dim ventana As New Form
        Dim visor As New CrystalDecisions.Windows.Forms.CrystalReportViewer
        visor.Dock = DockStyle.Fill
        ventana.Controls.Add(visor)
        ' The form must be shown and messages pumped with DoEvents before the viewer builds the
        ' child controls inspected below.
        ventana.Show()
        Try
            visor.ReportSource = reporte
            Application.DoEvents()

            ' Single fails the test unless there is exactly one TabControl and exactly one grid on
            ' its Detalle page.
            Dim hojas As TabControl = visor.Controls.OfType(Of TabControl).Single
            Dim grilla As DataGridView = hojas.TabPages("Detalle").Controls.OfType(Of DataGridView).Single
            Assert.Equal(1, grilla.Rows.Count)
            Assert.Equal("Gasto prueba", grilla.Rows(0).Cells("Campo2").Value)
            ' Campo20 is present in the data set but hidden in the grid.
            Assert.False(grilla.Columns("Campo20").Visible)
        Finally
            ' Closing in Finally keeps the window from staying open when an assertion fails.
            ventana.Close()
        End Try
    End Sub

End Class
