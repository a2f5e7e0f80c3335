Imports System.Data.SqlClient


Namespace WelriTix
Partial Public Class IntegracionContable

  ''' <summary>
  ''' Posts payroll provisions to accounting by building one T-SQL batch that creates a balanced
  ''' journal entry for each payroll closure of the company that has not yet been linked to an
  ''' entry, then runs that batch in a single snapshot-isolation transaction and returns a user
  ''' message. Today's sale quotes for the main currency are read first and normalised into SQL
  ''' numeric literals. Inside the batch, an outer cursor walks the closures and an inner cursor
  ''' yields (ORDEN, CUENTA, IMPORTE) rows, where ORDEN 1 becomes a debit line and every other ORDEN
  ''' becomes a credit line. The method works through class-level state it shares with its class
  ''' (sql, cmd, cnn, myTrans, dr, dt, cotizacion1, cotizacion2, detalleDevolucion), so overlapping
  ''' calls on one instance would overwrite each other's command text and connection. The batch's
  ''' single result row, CONTADOR, decides which message is returned after the commit.
  ''' </summary>
  Public Function ProvisionSueldoAntellUltimo(ByVal codEmpresa As Long, _
                                           ByVal codUsuario As Long, _
                                           ByVal CodModulo As Long, _
                                           ByVal candecimalesimporte As Integer, _
                                           ByVal codMonedaPrincipal As Long, _
                                           ByVal CodSucursal As Long, _
                                           ByVal CodCentroCosto As Long, _
                                           ByVal condicionesLiquidacion As String, _
                                           ByVal Tipo As Byte) As String

    ' Receives the number of closures the batch fetched, read from its final SELECT; it drives the
    ' message choice after the reader is closed.
    Dim contador As Long
    dt = New DataTable
    ' Quotes are looked up for today's date, passed as a short date string; if the lookup returns
    ' no rows, Rows(0) throws here, before the Try, so the exception reaches the caller instead of
    ' the rollback path.
    dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Date.Now.ToShortDateString).Tables("Table")
    cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
    cotizacion1 = cotizacion1.Replace(".", "")
    cotizacion1 = cotizacion1.Replace(",", ".")
    cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
    cotizacion2 = cotizacion2.Replace(".", "")
    cotizacion2 = cotizacion2.Replace(",", ".")

    ' The whole batch is one string of T-SQL variables, cursors and statements, and values are
    ' inlined as literal text, so every concatenated value must already be valid T-SQL.
    sql = ""
    sql = " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbNewLine
    sql = sql & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbNewLine
    sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine
    sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine
    sql = sql & " DECLARE @CODASIENTO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbNewLine
    sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CODMODULO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @CUENTA NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbNewLine
    sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbNewLine
    sql = sql & " DECLARE @ORDEN INT " & vbNewLine
    sql = sql & " DECLARE @SUCURSAL NUMERIC(9) " & vbNewLine
    sql = sql & " DECLARE @ULTIMALINEADEBE NUMERIC(9), @ULTIMALINEAHABER NUMERIC(9), @DIFERENCIA NUMERIC(18,5) " & vbNewLine
    sql = sql & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5), @TIPOCIERRE INT, @CD INT, @CH INT " & vbNewLine
    sql = sql & " SET @CONTADOR = 0 " & vbNewLine
    sql = sql & " SET @EMPRESA = " & codEmpresa & " " & vbNewLine
    sql = sql & " SET @USUARIO = " & codUsuario & " " & vbNewLine
    sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbNewLine
    sql = sql & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbNewLine
    sql = sql & " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine
    sql = sql & " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine
    ' The branch is always the one numbered '001' for the company, and the cost centre is the
    ' highest CODCENTRO of that branch; if no branch matches, both variables stay NULL and are
    ' written as NULL into the entry header.
    sql = sql & " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " SET @CENTROCOSTO =  (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @SUCURSAL) " & vbNewLine

    sql = sql & " /*LIQUIDACION DE SUELDO*/ " & vbNewLine
    ' STATIC makes SQL Server copy the result into tempdb when the cursor opens, so the
    ' MOVIASIENTOMOVI links inserted while looping cannot change which closures are fetched.
    sql = sql & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbNewLine
    sql = sql & " SELECT PC.CODCIERRE AS CODCIERRE, MAX(PC.TIPOCIERRE) AS TIPOCIERRE, " & vbNewLine
    sql = sql & " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbNewLine
    sql = sql & " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbNewLine
    sql = sql & " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbNewLine
    sql = sql & " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbNewLine
    sql = sql & " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON TM.CODTIPOMOV = PC.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODEMPRESA = @EMPRESA " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 " & vbNewLine
    ' The caller's text is appended after the fixed AND clauses and before the GROUP BY, so it has
    ' to begin with AND (or be empty) and can only use the aliases PC, E and TM.
    sql = sql & " " & condicionesLiquidacion & " " & vbNewLine
    sql = sql & " AND PC.TIPOCIERRE <> 1 " & vbNewLine
    ' Grouping by both CODCIERRE and TIPOCIERRE gives one cursor row per pair, and the ORDER BY
    ' posts closures oldest end date first, with the lower closing type first on a tie.
    sql = sql & " GROUP BY PC.CODCIERRE, PC.TIPOCIERRE " & vbNewLine
    sql = sql & " ORDER BY FECHAHASTA, PC.TIPOCIERRE " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
    sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
    ' The system code is the highest CODSISTEMAS whose NUMSISTEMAS is '11' for the company; with
    ' no match the header gets NULL.
    sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbNewLine
    sql = sql & " OPEN CURSORLIQUIDACION " & vbNewLine
    sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine
    sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine
    ' Totals, last-line markers and line counters persist across loop iterations, so they must be
    ' reset here; otherwise the balancing step could adjust a line number left over from the
    ' previous closure.
    sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
    sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
    sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine
    sql = sql & " SET @ULTIMALINEADEBE = NULL " & vbNewLine
    sql = sql & " SET @ULTIMALINEAHABER = NULL " & vbNewLine
    sql = sql & " SET @CD = 0 " & vbNewLine
    sql = sql & " SET @CH = 0 " & vbNewLine
    ' A SELECT assignment that matches no row leaves the variable unchanged, so a missing currency
    ' keeps the previous closure's DECIMALES (NULL on the first closure, which then takes the ELSE
    ' branch).
    sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbNewLine
    sql = sql & " IF @DECIMALES = 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @CANDECIMALES = 0 " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " ELSE " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " /*MOVIASIENTO*/ " & vbNewLine
    sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine
    sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine
    sql = sql & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine
    sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbNewLine

    ' Detail lines are numbered 1, 2, 3 … within each entry; the counter is increased only when a
    ' line is actually inserted.
    sql = sql & " SET @CODDETASIENTO = 0 " & vbNewLine
    ' Date style 103 renders as dd/mm/yyyy. Closing types outside 2 to 7 set no text here, so they
    ' keep the comments left by the previous closure, or NULL on the first.
    sql = sql & " IF @TIPOCIERRE = 2 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @TIPOCIERRE = 3 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @TIPOCIERRE = 4 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @TIPOCIERRE = 5 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @TIPOCIERRE = 6 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @TIPOCIERRE = 7 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    ' Closing type 7 builds the text from the employee's name and exit date; under the default
    ' CONCAT_NULL_YIELDS_NULL setting, a NULL name or exit date makes the whole comment NULL.
    sql = sql & " SET @COMENTARIOD = SUBSTRING('Liq. de ' + (SELECT MAX(NOMBRE) + ' ' + MAX(APELLIDO) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) + ' ' + (SELECT MAX(CONVERT(VARCHAR(10),FECHASALIDA,103)) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE)   ,1,80) " & vbNewLine
    sql = sql & " SET @COMENTARIOH = SUBSTRING('Liq. de ' + (SELECT MAX(NOMBRE) + ' ' + MAX(APELLIDO) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) + ' ' + (SELECT MAX(CONVERT(VARCHAR(10),FECHASALIDA,103)) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) ,1,80) " & vbNewLine
    sql = sql & " END " & vbNewLine

    sql = sql & " /*MOVIASIENTOMOVI*/ " & vbNewLine
    sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDO, CODASIENTO) " & vbNewLine
    sql = sql & " VALUES(@CODCIERRE, @CODASIENTO) " & vbNewLine
    sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " /* D E B E */ " & vbNewLine
    ' Debit for the salary account: the sum of MOVI7 rows (IMPORTEMOV × COTIZACION1, rounded to
    ' whole units), minus same-account deductions, plus same-account additions outside the
    ' excluded types. Example: salary 3,000,000, deduction 200,000, addition 150,000 gives
    ' 3,000,000 − 200,000 + 150,000 = 2,950,000.
    sql = sql & " SELECT 1 AS ORDEN, MAX(TM.CODPLANCUENTAS) AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine
    sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND C.SUMARESTA = 0  AND C.CODTIPOSALARIO = 1 " & vbNewLine
    ' The subquery is correlated on TM.CODPLANCUENTAS, which is allowed because the outer query
    ' groups by that column; ISNULL turns "no matching rows" into 0.
    sql = sql & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS),0) /*-AUSENCIAS - REPOSO*/ " & vbNewLine
    sql = sql & " +  ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND C.SUMARESTA = 1  AND C.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    ' If the MOVI26 account lookup yields NULL, the comparison with <> is unknown for every row,
    ' so this subquery sums nothing and contributes 0.
    sql = sql & " AND MS.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbNewLine
    sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " ),0) /* OTROS MOVIMIENTOS QUE SUMAN Y QUE TENGAS LA CUENTA DE SUELDO*/ " & vbNewLine
    sql = sql & " AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Sueldos */ " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*OTROS MOVIMIENTOS QUE SUMAN Y QUE TIENEN DIFERENTES CUENTAS*/ " & vbNewLine
    ' Additions are only taken here when their account differs from the salary account, so they
    ' are not counted twice with the same-account additions already folded into the first branch.
    sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*ADELANTO QUINCENAL*/ " & vbNewLine
    sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.TIPOCIERRE = 2 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & vbNewLine

    sql = sql & " UNION ALL /*APORTE PATRONAL*/ " & vbNewLine
    sql = sql & "  " & vbNewLine
    sql = sql & "  " & vbNewLine
    ' The debit is NETO × 0.165 × quote, summed and rounded. Example: NETO 1,000,000 at quote 1
    ' gives 165,000. Closing type 3 is excluded here and handled by the next branch.
    sql = sql & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(PC.NETO * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 AND PC.TIPOCIERRE <> 3" & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & " " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & " UNION ALL  " & vbNewLine
    sql = sql & " /*APORTE PATRONAL  OTRO*/  " & vbNewLine
    sql = sql & "  " & vbNewLine
    sql = sql & " select " & vbNewLine
    sql = sql & " 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    ' For closing type 3 the base comes from IMPORTEMOV / 0.09 rather than NETO: IMPORTEMOV 90,000
    ' gives a base of 1,000,000 and a debit of 165,000. With no ISNULL here, rows with a NULL
    ' IMPORTEMOV are simply ignored by SUM.
    sql = sql & " ROUND(SUM((IMPORTEMOV/0.09) * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " from PROCESOCIERRE  pc " & vbNewLine
    sql = sql & " inner join TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) AND PC.TIPOCIERRE = 3 " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & "  " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & " /* H A B E R */ " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL  /*Descuento por Adelanto de sueldo en Cierre de Sueldo */ " & vbNewLine
    sql = sql & " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.TIPOCIERRE <> 2 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*Otros Movimientos que restan*/ " & vbNewLine
    ' Other deductions are credited per account, leaving out advances, MOVI8 rows, MOVI29 rows and
    ' anything booked to the salary account, because those are covered by the other branches or
    ' folded into the salary debit.
    sql = sql & " SELECT 3 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine
    sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL  /*Aporte IPS por Pagar CUANDO TIPO DE CIERRE ES DISTINTO A 3 */ " & vbNewLine
    sql = sql & "  " & vbNewLine

    sql = sql & "SELECT 4 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM((PC.NETO * 0.255) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 AND PC.TIPOCIERRE <> 3 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbNewLine
    sql = sql & " " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & " UNION ALL " & vbNewLine
    sql = sql & " /*Aporte IPS por Pagar CUANDO TIPO DE CIERRE ES IGUAL A 3 */ " & vbNewLine
    sql = sql & " select " & vbNewLine
    sql = sql & " 4 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine
    ' Type-3 counterpart of the previous branch: IMPORTEMOV 90,000 gives 90,000 / 0.09 × 0.255 =
    ' 255,000.
    sql = sql & " ROUND((SUM((IMPORTEMOV/0.09) * 0.255 * PC.COTIZACION1)),0) AS IMPORTE  " & vbNewLine
    sql = sql & " from PROCESOCIERRE  pc " & vbNewLine
    sql = sql & " inner join TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) AND PC.TIPOCIERRE = 3 " & vbNewLine
    sql = sql & " GROUP BY  TM.CUENTAPROVISION " & vbNewLine

    sql = sql & "  " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*Bonificacion Familiar por Pagar*/ " & vbNewLine
    sql = sql & " SELECT 5 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*Aguinaldo por Pagar*/ " & vbNewLine
    ' Aguinaldo payable is the MOVI6 additions minus the MOVI29 deductions and minus the
    ' movement-42 deductions. Example: 500,000 − 20,000 − 100,000 = 380,000. The inner queries
    ' reuse the alias PC, so they are not tied to the outer row and sum over the whole closure.
    sql = sql & " SELECT 6 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine
    sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine
    sql = sql & " GROUP BY PC.CODCIERRE),0) " & vbNewLine
    sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = 42 /* adelanto aguinaldo */ " & vbNewLine
    sql = sql & " GROUP BY PC.CODCIERRE),0) " & vbNewLine
    sql = sql & " AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " GROUP BY TM.CUENTAPROVISION " & vbNewLine
    sql = sql & vbNewLine
    sql = sql & " UNION ALL /*Sueldos por Pagar*/ " & vbNewLine
    ' Builds a single row per closure, because it groups by CODCIERRE: the MOVI7 provision account
    ' is credited with all remaining additions minus all deductions except MOVI29, for employees
    ' without type-2 commission, honorarium or service rows. Example: 4,000,000 − 600,000 =
    ' 3,400,000.
    sql = sql & " SELECT 7 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbNewLine
    sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine
    sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PCC " & vbNewLine
    sql = sql & " WHERE PCC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND PCC.SUMARESTA = 0  AND PCC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine
    ' Deductions of any employee who also has CODTIPOSALARIO 2 rows of types MOVI26, MOVI27 or
    ' MOVI28 in the same closure are not subtracted here.
    sql = sql & " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine
    sql = sql & " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " OR CC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine
    sql = sql & " OR CC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbNewLine
    sql = sql & " GROUP BY PCC.CODCIERRE),0)  AS IMPORTE " & vbNewLine
    sql = sql & " FROM PROCESOCIERRE PC " & vbNewLine
    sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine
    sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine
    sql = sql & " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbNewLine
    sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbNewLine
    sql = sql & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Aguinaldo no declarado */ " & vbNewLine
    sql = sql & " GROUP BY PC.CODCIERRE " & vbNewLine
    ' In a UNION, ORDER BY sorts the combined result, so every debit row (ORDEN 1) is fetched
    ' before the credits, and the line numbers put debits ahead of credits in ascending ORDEN.
    sql = sql & " ORDER BY ORDEN " & vbNewLine

    sql = sql & vbNewLine
    sql = sql & " OPEN CURSORDETALLE " & vbNewLine
    sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
    sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    ' Only positive amounts create lines; zero, negative and NULL amounts are skipped, and NULL
    ' fails the comparison. The last debit line number is kept for balancing.
    sql = sql & " IF @ORDEN = 1 AND @IMPORTE > 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
    sql = sql & " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbNewLine
    sql = sql & " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbNewLine
    sql = sql & " /*MoviAsientoDet Debe */ " & vbNewLine
    sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
    sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbNewLine
    sql = sql & " SET @CD = @CD + 1 " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @ORDEN <> 1 AND @IMPORTE > 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
    sql = sql & " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbNewLine
    sql = sql & " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbNewLine
    sql = sql & " /*MoviAsientoDet Haber */ " & vbNewLine
    sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
    sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbNewLine
    sql = sql & " SET @CH = @CH + 1 " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " CLOSE CURSORDETALLE " & vbNewLine
    sql = sql & " DEALLOCATE CURSORDETALLE " & vbNewLine
    ' Rounding per branch can leave the two sides unequal, so the gap is added to the last credit
    ' line. Example: debits 3,165,000 and credits 3,164,998 add 2 to that line. If no credit line
    ' exists, @ULTIMALINEAHABER is NULL and the update changes nothing.
    sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbNewLine
    sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEAHABER " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @SUMAHABER > @SUMADEBE " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbNewLine
    sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEADEBE " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " IF @CD = 0 AND @CH = 0 " & vbNewLine
    sql = sql & " BEGIN " & vbNewLine
    sql = sql & " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO " & vbNewLine
    sql = sql & " DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO " & vbNewLine
    sql = sql & " DELETE FROM MOVIASIENTO WHERE CODASIENTO = @CODASIENTO " & vbNewLine
    sql = sql & " END " & vbNewLine

    sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine
    sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine
    sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine
    sql = sql & " END " & vbNewLine
    sql = sql & " CLOSE CURSORLIQUIDACION " & vbNewLine
    sql = sql & " DEALLOCATE CURSORLIQUIDACION " & vbNewLine
    ' This is the batch's only result set, since assignments, FETCH INTO and DML return none, so
    ' the reader's first row holds the count.
    sql = sql & " SELECT @CONTADOR AS CONTADOR " & vbNewLine

    Try
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "ProvisionMensual")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        cmd.CommandText = sql
        ' SqlCommand.CommandTimeout is measured in seconds.
        cmd.CommandTimeout = 300000
        ' The whole batch runs inside the transaction, so a rollback undoes every entry, link and
        ' detail line inserted for all closures.
        dr = cmd.ExecuteReader
        Dim Mensaje As String = ""
        Try
            Try
                ' The reader must be read and closed before Commit, because a SqlConnection with
                ' an open reader cannot complete the transaction.
                dr.Read()
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                ' Rethrowing keeps the original stack and sends control to the outer Catch, which
                ' rolls the transaction back, after the Finally below has closed the reader.
                Throw
            End Try
        Finally
            ' Runs whether or not the read succeeded, so the connection is free for Commit or
            ' Rollback.
            dr.Close()
        End Try

        ' Zero means no closure was fetched at all; otherwise the shared flag detalleDevolucion
        ' decides between a message with the count and a generic one.
        If contador = 0 Then
            Mensaje = "No existen comprobantes para la integración!"
        ElseIf detalleDevolucion = True Then
            Mensaje = "Se han Integrado " & contador & " Comprobantes..."
        Else
            Mensaje = "Registros Generados..."
        End If
        ' Commit happens only after the count has been read, so no entry is kept unless the batch
        ' finished and returned its row.
        myTrans.Commit()
        Return Mensaje
    Catch ex As Exception
        ' Shows the full exception text in a modal box, which blocks until dismissed, before the
        ' rollback runs.
        MsgBox(ex.ToString)
        Try
            ' If the rollback itself throws, for example because the transaction already ended,
            ' the inner Catch handles it, and both paths return the same error message.
            myTrans.Rollback("ProvisionMensual")
        Catch ex1 As Exception
            If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            End If
        Finally
        End Try
        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
    Finally
        ' Runs on every exit, including after the Return statements, so the connection opened by
        ' ser.Abrir is handed back to ser.Cerrar.
        ser.Cerrar(cnn)
    End Try

  End Function

End Class
End Namespace
