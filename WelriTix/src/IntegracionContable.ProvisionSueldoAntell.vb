Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros


Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Provision de Sueldos Integracion a la Contabilidad"
    ''' <summary>
    ''' Turns each payroll closing (PROCESOCIERRE rows sharing a CODCIERRE) that has no
    ''' MOVIASIENTOMOVI link yet into an accounting entry: a MOVIASIENTO header, a MOVIASIENTOMOVI
    ''' link and MOVIASIENTODET debit and credit lines. The whole job is one T-SQL batch, assembled
    ''' as text, that loops over the closings with a cursor and ends by returning how many closings
    ''' it walked. The main currency's exchange rates are read first and spliced into that text,
    ''' together with the numeric arguments and the caller's filter condicionesLiquidacion. The
    ''' batch runs inside one snapshot-isolation transaction, and the count it returns picks the
    ''' message sent back. If an exception occurs once the batch is running, the transaction is
    ''' rolled back, the exception is shown in a message box and a fixed error string is returned.
    ''' </summary>
    Public Function ProvisionSueldoAntell(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' Only the first row of the result is read, so an empty table throws here, before the Try
        ' block below can catch it.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Turns a comma-decimal rate with dot thousand separators into a SQL numeric literal, for
        ' example "7.350,50" becomes "7350,50" and then "7350.50"; swapping these two Replace
        ' calls would delete the decimal point as well.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same conversion as above, for the second selling rate.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch declares every variable up front, then walks the closings with
        ' CURSORLIQUIDACION and, for each one, walks its posting lines with CURSORDETALLE.
        sql = ""
        sql = sql & " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf
        sql = sql & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf
        sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf
        sql = sql & " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CUENTA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @ORDEN INT " & vbCrLf
        sql = sql & " DECLARE @SUCURSAL NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @ULTIMALINEADEBE NUMERIC(9), @ULTIMALINEAHABER NUMERIC(9), @DIFERENCIA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5), @TIPOCIERRE INT, @CD INT, @CH INT " & vbCrLf
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @EMPRESA = " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO = " & codUsuario & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf
        ' The rates are written in as plain literals, so they have to be in the dot-decimal form
        ' produced above or the batch will not parse.
        sql = sql & " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf
        sql = sql & " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf
        ' The header's branch is the company branch numbered '001'. If there is no such branch
        ' this is NULL, and the cost-centre lookup on the next line is NULL too.
        sql = sql & " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        ' MAX picks the highest centre code of that branch.
        sql = sql & " SET @CENTROCOSTO =  (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @SUCURSAL) " & vbCrLf

        sql = sql & " /*LIQUIDACION DE SUELDO*/ " & vbCrLf
        ' A STATIC cursor fixes the list of closings when it opens, so the MOVIASIENTOMOVI rows
        ' inserted inside the loop do not change which closings are walked.
        sql = sql & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf
        ' MAX over the remaining columns yields one date, currency and rate set per group.
        sql = sql & " SELECT PC.CODCIERRE AS CODCIERRE, MAX(PC.TIPOCIERRE) AS TIPOCIERRE, " & vbCrLf
        sql = sql & " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf
        sql = sql & " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf
        sql = sql & " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbCrLf
        sql = sql & " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbCrLf
        sql = sql & " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON TM.CODTIPOMOV = PC.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        ' Excludes closings that already have a link row, so closings posted in an earlier run are
        ' not posted again.
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 " & vbCrLf
        ' Inserted verbatim between two AND predicates, so it must be empty or a complete
        ' predicate that starts with AND.
        sql = sql & " " & condicionesLiquidacion & " " & vbCrLf
        ' TIPOCIERRE 1 is never posted. Types 2 to 6 each get a comment text below. For any other
        ' type, @COMENTARIOD and @COMENTARIOH keep the previous closing's text, or stay NULL for
        ' the first closing.
        sql = sql & " AND PC.TIPOCIERRE <> 1 " & vbCrLf
        ' Grouping on both columns gives one cursor row per closing and closing type.
        sql = sql & " GROUP BY PC.CODCIERRE, PC.TIPOCIERRE " & vbCrLf
        ' Entry codes are handed out in this order, so earlier period end dates get lower codes.
        sql = sql & " ORDER BY FECHAHASTA, PC.TIPOCIERRE " & vbCrLf
        ' Computed once before the loop and then incremented per closing. For example, if
        ' MAX(CODASIENTO) is 40, the first closing gets 41 and the second 42. An empty table
        ' starts at 1.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbCrLf
        sql = sql & " OPEN CURSORLIQUIDACION " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Counts every closing fetched, including closings whose entry is deleted further down for
        ' having no lines, so the returned count can be higher than the number of entries kept.
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        ' These accumulators are reset per closing. The last-line markers start as NULL, so if one
        ' side gets no lines, the balancing UPDATE for that side matches no row.
        sql = sql & " SET @SUMADEBE = 0 " & vbCrLf
        sql = sql & " SET @SUMAHABER = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf
        sql = sql & " SET @CD = 0 " & vbCrLf
        sql = sql & " SET @CH = 0 " & vbCrLf
        sql = sql & " SET @ULTIMALINEADEBE = NULL " & vbCrLf
        sql = sql & " SET @ULTIMALINEAHABER = NULL " & vbCrLf
        ' When no MONEDA row matches, a SELECT assignment leaves @DECIMALES at its previous value.
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " IF @DECIMALES = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*MOVIASIENTO*/ " & vbCrLf
        ' The header is inserted before its lines. Its date is the closing's period end and its
        ' rates are the closing's own rates, not the ones read in VB.
        sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf
        sql = sql & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf
        sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf
        ' Line numbers restart at 1 for each entry and grow by one per line actually written.
        sql = sql & " SET @CODDETASIENTO = 0 " & vbCrLf
        sql = sql & " IF @TIPOCIERRE = 2 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' CONVERT style 103 gives dd/mm/yyyy, and SUBSTRING cuts the text at 80 characters, which
        ' fits the VARCHAR(100) variables.
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @TIPOCIERRE = 3 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @TIPOCIERRE = 4 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @TIPOCIERRE = 5 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @TIPOCIERRE = 6 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*MOVIASIENTOMOVI*/ " & vbCrLf
        ' The link is written straight away; it is removed again below if the closing produces no
        ' lines.
        sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDO, CODASIENTO) " & vbCrLf
        sql = sql & " VALUES(@CODCIERRE, @CODASIENTO) " & vbCrLf
        ' Each row is (ORDEN, account, amount). ORDEN 1 becomes a debit line and every other ORDEN
        ' becomes a credit line. Every amount is the sum of IMPORTEMOV (or NETO) times the row's
        ' COTIZACION1, rounded to 0 decimals, and ISNULL turns a subquery with no rows into 0.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " /* Debe */ " & vbCrLf
        ' Debit on the MOVI7 account: the MOVI7 total, minus SUMARESTA 0 rows on the same account,
        ' plus SUMARESTA 1 rows on that account that are not MOVI7, 26, 27 or 28. For example,
        ' 5,000,000 − 200,000 + 300,000 = 5,100,000.
        sql = sql & " SELECT 1 AS ORDEN, MAX(TM.CODPLANCUENTAS) AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 0  AND C.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS),0) /*-AUSENCIAS - REPOSO*/ " & vbCrLf
        sql = sql & " +  ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 1  AND C.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS " & vbCrLf
        ' If a SUELDOCONFIG column used in a <> comparison is NULL, the comparison is unknown and
        ' the row is dropped, so that term adds nothing.
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND MS.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " ),0) /* OTROS MOVIMIENTOS QUE SUMAN Y QUE TENGAS LA CUENTA DE SUELDO*/ " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Sueldos */ " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf
        sql = sql & " UNION ALL /*OTROS MOVIMIENTOS QUE SUMAN Y QUE TIENEN DIFERENTES CUENTAS*/ " & vbCrLf
        ' Additive movements on all other accounts, one debit per account. The MOVI7 and MOVI26
        ' accounts are excluded so that amounts already folded into the first row are not counted
        ' twice.
        sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf
        sql = sql & " UNION ALL /*ADELANTO QUINCENAL*/ " & vbCrLf
        ' MOVI15 deductions are debited only for TIPOCIERRE 2. The branch at ORDEN 2 below takes
        ' the same movement as a credit for every other type, so each row lands on exactly one
        ' side.
        sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.TIPOCIERRE = 2 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf
        sql = sql & " UNION ALL /*APORTE PATRONAL*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        ' Uses NETO times the fixed factor 0.165 instead of IMPORTEMOV. For example, NETO
        ' 1,000,000 at rate 1 gives 165,000.
        sql = sql & " ROUND(SUM(PC.NETO * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf

        sql = sql & " /* Haber */ " & vbCrLf
        ' From here on every row is a credit line. ORDEN only sets the order in which the lines
        ' are written.
        sql = sql & " UNION ALL  /*Descuento por Adelanto de sueldo en Cierre de Sueldo */ " & vbCrLf
        sql = sql & " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.TIPOCIERRE <> 2 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf
        sql = sql & " UNION ALL /*Otros Movimientos que restan*/ " & vbCrLf
        ' Deductions grouped by account, leaving out MOVI15, MOVI8, MOVI29 and the MOVI7 account,
        ' because those are posted by their own branches.
        sql = sql & " SELECT 3 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf

        sql = sql & " UNION ALL  /*Aporte IPS por Pagar*/ " & vbCrLf
        ' Posts to CUENTAPROVISION, not CODPLANCUENTAS, using NETO times 0.255. For example, NETO
        ' 1,000,000 gives 255,000, against 165,000 on the debit side of the same movement.
        sql = sql & " SELECT 4 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM((PC.NETO * 0.255) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbCrLf
        sql = sql & " UNION ALL /*Bonificacion Familiar por Pagar*/ " & vbCrLf
        ' MOVI4 additive rows are credited to their provision account.
        sql = sql & " SELECT 5 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbCrLf
        sql = sql & " UNION ALL /*Aguinaldo por Pagar*/ " & vbCrLf
        ' MOVI6 total minus the closing's MOVI29 deductions. The inner query reuses the aliases PC
        ' and TM, but it is tied to the outer query only through @CODCIERRE.
        sql = sql & " SELECT 6 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf
        sql = sql & " GROUP BY PC.CODCIERRE),0) " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbCrLf
        sql = sql & " UNION ALL /*Sueldos por Pagar*/ " & vbCrLf
        ' The account is MOVI7's CUENTAPROVISION. The amount is the remaining additive rows minus
        ' every deduction except MOVI29, leaving out employees who have CODTIPOSALARIO 2 rows of
        ' MOVI26, 27 or 28 in this closing; for example, 5,400,000 − 900,000 = 4,500,000.
        sql = sql & " SELECT 7 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PCC " & vbCrLf
        sql = sql & " WHERE PCC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PCC.SUMARESTA = 0  AND PCC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf
        sql = sql & " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbCrLf
        sql = sql & " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR CC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR CC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbCrLf
        sql = sql & " GROUP BY PCC.CODCIERRE),0)  AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbCrLf
        sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Aguinaldo no declarado */ " & vbCrLf
        ' Grouping by closing collapses this branch to at most one row.
        sql = sql & " GROUP BY PC.CODCIERRE " & vbCrLf

        ' This ORDER BY sorts the whole UNION ALL, so all debit rows get lower line numbers than
        ' the credit rows.
        sql = sql & " ORDER BY ORDEN " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' A NULL, zero or negative amount fails > 0 and writes no line on either side.
        sql = sql & " IF @ORDEN = 1 AND @IMPORTE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        ' Remembers the last debit line; it is the one adjusted when credits exceed debits.
        sql = sql & " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbCrLf
        sql = sql & " /*MoviAsientoDet Debe */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf
        sql = sql & " SET @CD = @CD + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @ORDEN <> 1 AND @IMPORTE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        ' Remembers the last credit line; it is the one adjusted when debits exceed credits.
        sql = sql & " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbCrLf
        sql = sql & " /*MoviAsientoDet Haber */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf
        sql = sql & " SET @CH = @CH + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' DEALLOCATE frees the cursor name, so that DECLARE CURSORDETALLE can run again for the
        ' next closing.
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        ' Forces the entry to balance by adding the gap to the last credit line. For example,
        ' debits of 5,265,000 against credits of 5,200,000 add 65,000 to that line.
        sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf
        sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The mirror case adds the gap to the last debit line. If that side has no line, the
        ' marker is NULL, no row is updated and the entry stays uneven.
        sql = sql & " IF @SUMAHABER > @SUMADEBE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf
        sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' When no line was written on either side, the header, link and lines are all deleted, so
        ' this closing stays unlinked and is selected again on the next run.
        sql = sql & " IF @CD = 0 AND @CH = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO " & vbCrLf
        sql = sql & " DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO " & vbCrLf
        sql = sql & " DELETE FROM MOVIASIENTO WHERE CODASIENTO = @CODASIENTO " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The entry code and movement number advance even after a deletion, so a deleted entry
        ' leaves a gap in the numbering within the run.
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORLIQUIDACION " & vbCrLf
        sql = sql & " DEALLOCATE CURSORLIQUIDACION " & vbCrLf
        ' The batch's only result set is this single row, which is read below.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' Snapshot isolation works only if the database allows it; otherwise the batch fails
            ' and ends up in the rollback path. The name passed here is used again in Rollback.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "ProvisionMensual")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds.
            cmd.CommandTimeout = 300000
            ' ExecuteReader runs the whole batch; the INSERT, UPDATE and DELETE statements return
            ' row counts, not rows, so the reader's one row is the CONTADOR select.
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Dim contador As Long
            Try
                ' An error from reading the row is passed on to the outer handler, and Finally
                ' closes the reader first so the connection is free again before Commit.
                dr.Read()
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try
            ' Zero means no closing passed the filters, so nothing was posted.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion chooses between a message that includes the count and a
                ' generic one.
                If Me.detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' A message box is shown here, so this code assumes it runs where a UI is available.
            MsgBox(ex.ToString)
            Try
                ' If the transaction was never created, this call throws and lands in the inner
                ' Catch; every path still returns the same error string.
                myTrans.Rollback("ProvisionMensual")
            Catch ex2 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closes the connection on every path, including after a successful Return.
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region

End Class
End Namespace
