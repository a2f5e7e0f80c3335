Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Builds one T-SQL batch that turns each pending monthly payroll closing into an accounting
    ''' entry (header, link row and debit/credit lines), runs it inside a single transaction, and
    ''' returns a message for the user. Company, user, module, cost centre, decimal count and main
    ''' currency are written into the batch as literals. condicionesLiquidacion is appended raw to
    ''' the closing filter, so it must be empty or begin with AND. On any failure inside the Try,
    ''' nothing is committed and a fixed error text is returned.
    ''' </summary>
    Public Function COPIAconBonificacionLiquidacionMensual(ByVal codEmpresa As Long, _
                                                 ByVal codUsuario As Long, _
                                                 ByVal CodModulo As Long, _
                                                 ByVal candecimalesimporte As Integer, _
                                                 ByVal codMonedaPrincipal As Long, _
                                                 ByVal CodSucursal As Long, _
                                                 ByVal CodCentroCosto As Long, _
                                                 ByVal condicionesLiquidacion As String, _
                                                 ByVal Tipo As Byte) As String
        ' Must match the name passed to BeginTransaction below, because the rollback in the Catch
        ' block refers to the transaction by this name.
        Dim transacSql As String = "LiquidacionMensual"

        ' Receives the number of closings the batch processed, read from the single CONTADOR row
        ' the batch returns at its end.
        Dim contador As Long

        'Obtenemos las cotizaciones de la moneda principal para realizar el cambio, esto lo realizamos
        'para obtener los montos de los comprobantes en la moneda principal para controlar y recuperar 
        'la diferencia de cambio, por este asiento se genera debido a que la sentencia aplicada integra
        'comprobantes con cotizacion 1 y cotizacion 2.
        dt = New DataTable
        ' Reads today's selling rates for the main currency. Row 0 must exist; this call is
        ' outside the Try, so a missing rate row or table raises straight to the caller before any
        ' SQL runs.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = CStr(dt.Rows(0)("Cotizacion1venta"))
        ' Turns a locale-formatted rate into a SQL numeric literal by dropping thousands dots and
        ' making the decimal comma a dot, e.g. "1.234,56" -> "1234,56" -> "1234.56". Without this,
        ' the value would break the numeric SET below or change its meaning.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = CStr(dt.Rows(0)("Cotizacion2venta"))
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        sql = ""

        ' The batch is a single string. Variables are declared once at the top because T-SQL
        ' scopes them to the whole batch, including both cursor loops below.
        sql = " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf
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
        sql = sql & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5) " & vbCrLf
        ' @CONTADOR starts at zero and rises once per closing handled by the outer cursor. A zero
        ' result tells the caller there was nothing to integrate.
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @EMPRESA =   " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO =    " & codUsuario & "  " & vbCrLf
        sql = sql & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf
        sql = sql & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf
        sql = sql & " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf
        ' The branch is looked up by a fixed branch number within the company. If no row matches,
        ' @SUCURSAL stays NULL and every header row gets a NULL branch.
        sql = sql & " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " /*LIQUIDACION DE SUELDO*/ " & vbCrLf
        ' The outer cursor returns one row per closing (CODCIERRE), collapsing its employee rows
        ' with MAX. It only covers closings whose employees have all ten account columns filled,
        ' and it is ordered by period end date and then code, so entries are numbered in date
        ' order. STATIC makes it read from a snapshot, so the rows this batch inserts do not
        ' change what it iterates.
        sql = sql & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT PC.CODCIERRE AS CODCIERRE, " & vbCrLf
        sql = sql & " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf
        sql = sql & " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf
        sql = sql & " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbCrLf
        sql = sql & " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbCrLf
        sql = sql & " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        ' The caller's extra conditions go here, directly after the company filter and before the
        ' account checks.
        sql = sql & " WHERE PC.CODEMPRESA = @EMPRESA  " & condicionesLiquidacion & " " & vbCrLf
        sql = sql & " AND E.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAEXTRAS IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAAPORTE IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTACOMISION IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTAADELANTO IS NOT NULL " & vbCrLf
        sql = sql & " AND E.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        ' Skips closings that already have a link row in MOVIASIENTOMOVI. Together with the insert
        ' further down, this makes a rerun integrate only closings not yet posted.
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 " & vbCrLf
        'Se integran las liquidaciones de tipo mensual
        sql = sql & " AND PC.CODLIQUIDACION IN(1) " & vbCrLf
        sql = sql & " GROUP BY PC.CODCIERRE " & vbCrLf
        sql = sql & " ORDER BY FECHAHASTA, CODCIERRE " & vbCrLf
        ' Entry code and movement number are computed once as MAX+1 (1 on an empty table) and then
        ' increased by the loop for each closing. Because they are taken before any insert,
        ' running this batch twice at the same time could pick the same starting numbers.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        ' The system code is looked up by a fixed system number for the company; MAX keeps the
        ' result to a single value even if several rows match.
        sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @CODMODULO = " & CodModulo & "  " & vbCrLf
        sql = sql & " OPEN CURSORLIQUIDACION " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Per-closing state is reset here. The last-line markers start as NULL, so if a closing
        ' produces no debit or no credit line, the balancing UPDATE at the end matches no row.
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        sql = sql & " SET @SUMADEBE = 0 " & vbCrLf
        sql = sql & " SET @SUMAHABER = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf
        sql = sql & " SET @ULTIMALINEADEBE = NULL " & vbCrLf
        sql = sql & " SET @ULTIMALINEAHABER = NULL " & vbCrLf
        ' Reads the decimal count of the closing's currency. If MONEDA has no matching row, a
        ' T-SQL SELECT assignment leaves @DECIMALES with its value from the previous iteration (or
        ' NULL on the first).
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        ' A currency with zero decimals forces @CANDECIMALES to 0; any other value takes the
        ' decimal count passed in by the caller.
        sql = sql & " IF @DECIMALES = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*MOVIASIENTO*/ " & vbCrLf
        ' One header per closing. It is dated at the period's end date and carries the closing's
        ' own exchange rates, not the rates read from Moneda_Cotizacion.
        sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf
        sql = sql & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf
        sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = 0 " & vbCrLf
        ' Style 103 formats dates as dd/mm/yyyy, giving text like "Liquidación del 01/03/2024 al
        ' 31/03/2024". SUBSTRING caps it at 80 characters, within the 100-character variables.
        ' Debit and credit lines receive the same text.
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Liquidación del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Liquidación del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf
        sql = sql & " /*MOVIASIENTOMOVI*/ " & vbCrLf
        ' This link row marks the closing as integrated and is exactly what the NOT EXISTS-style
        ' count in the outer cursor's filter tests. Removing it would make every run post the same
        ' closing again.
        sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDO, CODASIENTO) " & vbCrLf
        sql = sql & " VALUES(@CODCIERRE, @CODASIENTO) " & vbCrLf
        ' The detail cursor is a UNION ALL. Rows with ORDEN 1 become debit lines and rows with
        ' ORDEN 2 become credit lines. Most amounts are IMPORTEMOV times the closing's
        ' COTIZACION1, rounded to 0 decimals. It is declared inside the loop, so it must be closed
        ' and deallocated before the next iteration redeclares the same name.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " /* DEBE - SUELDO */ " & vbCrLf
        ' Salary debit, one row per salary account: salary movements, minus that account's
        ' SUMARESTA=0 movements of the types selected in the subquery, plus its SUMARESTA=1
        ' movements outside the listed configured types. Example at rate 1: 3,000,000 salary −
        ' 200,000 + 100,000 = 2,900,000.
        sql = sql & " SELECT 1 AS ORDEN,max(E.CUENTASUELDO) AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " - ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C  " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO  " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & "  AND C.SUMARESTA = 0  " & vbCrLf
        sql = sql & " And EE.CUENTASUELDO = E.CUENTASUELDO  " & vbCrLf
        ' Subtracted types are those tied to concept header 2 with SUMARESTA = 0, except type
        ' codes 4, 2, 52 and 51. The credit line for salary advances uses the complement of this
        ' concept set.
        sql = sql & " AND C.CODTIPOMOV IN (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO  " & vbCrLf
        sql = sql & " WHERE CODTIPOMOV  IN  (SELECT CODTIPOMOV FROM CONCEPTOTIPOMOVIMIENTOS WHERE CODTIPOMOVCABECERA = 2) " & vbCrLf
        sql = sql & " AND SUMARESTA = 0 AND CODTIPOMOV <>4 AND CODTIPOMOV <>2 AND CODTIPOMOV <> 52 AND CODTIPOMOV <> 51)),0) " & vbCrLf
        sql = sql & " /*- ISNULL((SELECT SUM(C.IMPORTEMOV) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 0 " & vbCrLf
        sql = sql & " And EE.CUENTASUELDO = E.CUENTASUELDO " & vbCrLf
        sql = sql & " AND (C.CODTIPOMOV = (SELECT MOVI1 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /* AUSENCIAS */" & vbCrLf
        sql = sql & " OR C.CODTIPOMOV = (SELECT MOVI18 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR C.CODTIPOMOV = (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '47') /*AUSENCIA POR CUMPLEAÑOS*/ " & vbCrLf
        sql = sql & " OR C.CODTIPOMOV IN (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV IN ('38','46'))/*PERMISO SIN GOCE DE SUELDO LOS DOS*/ " & vbCrLf
        sql = sql & " )),0) */"
        sql = sql & "/* REPOSO */ " & vbCrLf
        sql = sql & "/* - ISNULL((SELECT SUM(C.IMPORTEMOV) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 0 " & vbCrLf
        sql = sql & " And EE.CUENTASUELDO = E.CUENTASUELDO " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)),0) */ /* IPS */ " & vbCrLf
        ' Adds back this salary account's SUMARESTA=1 movements, except the configured types that
        ' get their own debit lines below and MOVI8. This keeps those amounts from being posted
        ' twice.
        sql = sql & " +  ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 1 " & vbCrLf
        sql = sql & " And EE.CUENTASUELDO = E.CUENTASUELDO " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV NOT IN ((SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), " & vbCrLf
        sql = sql & " (SELECT MOVI2 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), /*HORAS EXTRAS*/ " & vbCrLf
        sql = sql & " (SELECT MOVI3 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), /*HORAS EXTRAS*/ " & vbCrLf
        sql = sql & " (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), /*PRE AVISO */ " & vbCrLf
        sql = sql & " (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), /*SUELDO*/ " & vbCrLf
        sql = sql & " (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) , /*AGUINALDO*/ " & vbCrLf
        sql = sql & " (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '24'), /*AGUI. PROPOR*/ " & vbCrLf
        sql = sql & " (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA), /*VACA*/ " & vbCrLf
        sql = sql & " (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '25'), " & vbCrLf
        sql = sql & " (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '39'), " & vbCrLf
        sql = sql & "  /*VACA PROP. - VACA CAUSADAS*/ " & vbCrLf
        sql = sql & " (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/* IMNDEM */," & vbCrLf
        sql = sql & "   /*BONIFICACION FAMILIAR*/ " & vbCrLf
        sql = sql & "   (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))),0)  " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        ' Restricts the outer rows to the salary movement type. If a closing has no salary
        ' movements, no salary debit row is produced, and the add/subtract subqueries above are
        ' not applied at all.
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Sueldos */ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTASUELDO " & vbCrLf
        sql = sql & " UNION ALL /*Horas Extras*/ " & vbCrLf
        ' Overtime debit: movements of either overtime type (MOVI2 or MOVI3), one row per employee
        ' overtime account.
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAEXTRAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV IN " & vbCrLf
        sql = sql & " (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI2 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR CODTIPOMOV = (SELECT MOVI3 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Horas Extras */ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAEXTRAS " & vbCrLf
        sql = sql & " UNION ALL /*Pre - Aviso*/ " & vbCrLf
        ' Each remaining debit block follows the same pattern: filter by configured movement
        ' type(s), then group by the employee's matching account column. One line is posted per
        ' distinct account value.
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAPREAVISO AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Pre - Aviso*/ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAPREAVISO " & vbCrLf
        sql = sql & " UNION ALL /*Imndenizacion*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAINDEMNIZACION AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Imndenizacion*/ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAINDEMNIZACION " & vbCrLf
        sql = sql & " UNION ALL   " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " /*BONIFICACION FAMILAR */  " & vbCrLf
        ' Family allowance debit, using MOVI4. This type is also in the exclusion list of the
        ' salary calculation, so it is not counted twice.
        sql = sql & " SELECT 1 AS ORDEN, " & vbCrLf
        sql = sql & " E.CUENTABONIFICACION AS CUENTA,  " & vbCrLf
        sql = sql & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE  " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC  " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO  " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE  " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " /*BONIFICACION FAMILIAR*/  " & vbCrLf
        sql = sql & " GROUP BY E.CUENTABONIFICACION   " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " UNION ALL  /*Aguinaldo */ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAAGUINALDO AS CUENTA, " & vbCrLf
        ' Unlike the blocks above, this one and the vacation block do not wrap IMPORTEMOV in
        ' ISNULL. SUM skips NULL products, and if every product is NULL the row's IMPORTE is NULL.
        sql = sql & " ROUND(SUM(PC.IMPORTEMOV * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND (PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR PC.CODTIPOMOV = (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '24') ) /*Aguinaldo - Aguinaldo Proporcional*/ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAAGUINALDO " & vbCrLf
        sql = sql & " UNION ALL  /*Vacaciones */ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAVACACION AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(PC.IMPORTEMOV * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        ' Vacation debit combines MOVI5 with the two movement types found by their fixed type
        ' numbers.
        sql = sql & " AND (PC.CODTIPOMOV = (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR PC.CODTIPOMOV = (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '25') " & vbCrLf
        sql = sql & " OR PC.CODTIPOMOV = (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND NUMTIPOMOV = '39')) /*Vacaciones - Vacaciones Proporcionales - VACA CAUSADAS*/ " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAVACACION " & vbCrLf
        sql = sql & " UNION ALL  /*Aporte IPS*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, E.CUENTAAPORTE AS CUENTA, " & vbCrLf
        ' Contribution debit is computed from NETO, not IMPORTEMOV: NETO × 0.165 × rate, rounded.
        ' For example, NETO 2,000,000 at rate 1 gives 330,000.
        sql = sql & " ROUND(SUM((PC.NETO * 0.165) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAAPORTE " & vbCrLf
        sql = sql & " /*Haber*/ " & vbCrLf
        sql = sql & " UNION ALL  /*Aporte IPS*/ " & vbCrLf
        ' Matching credit on the movement type's own plan account at NETO × 0.255. For the same
        ' NETO 2,000,000 that is 510,000. The entry therefore carries a 180,000 gap that the other
        ' lines and the final balancing must absorb.
        sql = sql & " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM((PC.NETO * 0.255) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf
        ' The UNION ALL on this line joins the active SELECT after the commented-out block, not
        ' the block itself.
        sql = sql & " UNION ALL  /*Adelanto de sueldo en Cierre de Sueldo */ " & vbCrLf
        sql = sql & " /*SELECT 2 AS ORDEN, E.CUENTAADELANTO AS CUENTA, " & vbCrLf
        sql = sql & " ROUND(SUM(PC.IMPORTEMOV * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " + ISNULL((SELECT SUM(C.IMPORTEMOV) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 0 " & vbCrLf
        sql = sql & " And EE.CUENTAADELANTO = E.CUENTAADELANTO " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI1 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*AUSENCIAS*/ " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*ADELANTO */ " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV <> (SELECT MOVI18 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*REPOSO*/ " & vbCrLf
        sql = sql & " ),0) /* IPS */ " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAADELANTO */" & vbCrLf
        sql = sql & " " & vbCrLf
        ' Salary-advance credit per advance account: advance movements (MOVI15) plus that
        ' account's SUMARESTA=0 movements whose types are outside the concept-header-2 set and the
        ' four excluded codes. This mirrors the salary debit subtraction.
        sql = sql & "       SELECT 2 AS ORDEN, E.CUENTAADELANTO AS CUENTA,  " & vbCrLf
        sql = sql & " ROUND(SUM(PC.IMPORTEMOV * PC.COTIZACION1),0) " & vbCrLf
        sql = sql & " + ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO EE ON EE.CODEMPLEADO = C.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE C.CODCIERRE = @CODCIERRE  " & vbCrLf
        sql = sql & " AND C.SUMARESTA = 0 " & vbCrLf
        sql = sql & " And EE.CUENTAADELANTO = E.CUENTAADELANTO " & vbCrLf
        sql = sql & " AND C.CODTIPOMOV  IN (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO " & vbCrLf
        sql = sql & " WHERE CODTIPOMOV NOT IN  (SELECT CODTIPOMOV FROM CONCEPTOTIPOMOVIMIENTOS WHERE CODTIPOMOVCABECERA = 2) " & vbCrLf
        sql = sql & " AND SUMARESTA = 0 AND CODTIPOMOV <>4 AND CODTIPOMOV <>2 AND CODTIPOMOV <> 52 AND CODTIPOMOV <> 51) " & vbCrLf
        sql = sql & " ),0) /* IPS */ " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " GROUP BY E.CUENTAADELANTO " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " UNION ALL /*Forma de Pago Efectivo*/ " & vbCrLf
        sql = sql & " /*SELECT 2 AS ORDEN, TE.CODPLANCUENTA AS CUENTA, " & vbCrLf
        sql = sql & " SUM(IMPORTE) AS IMPORTE FROM LIQUIDACIONFORMAPAGO LQ " & vbCrLf
        sql = sql & " INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = LQ.CODTIPOEGRESO " & vbCrLf
        sql = sql & " WHERE LQ.FECHADESDE = @FECHADESDE " & vbCrLf
        sql = sql & " AND LQ.FECHAHASTA = @FECHAHASTA " & vbCrLf
        sql = sql & " GROUP BY TE.CODPLANCUENTA */" & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        ' Cash payment credit goes to a fixed plan account. Its amount is all SUMARESTA=1
        ' movements minus all SUMARESTA=0 movements of the closing, minus bank payments for the
        ' period. These sums use raw IMPORTEMOV with no rate applied. Example: 10,000,000 −
        ' 1,500,000 − 7,000,000 = 1,500,000.
        sql = sql & " SELECT 2 AS ORDEN, 285 AS CUENTA,  " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(IMPORTEMOV) FROM PROCESOCIERRE WHERE CODCIERRE = @CODCIERRE AND SUMARESTA = 1),0) " & vbCrLf
        sql = sql & " -  ISNULL((SELECT SUM(IMPORTEMOV) FROM PROCESOCIERRE WHERE CODCIERRE = @CODCIERRE AND SUMARESTA =0),0) " & vbCrLf
        ' The bank total subtracted here uses the same filters as the bank credit rows below: the
        ' FECHADESDE range, TIPO = 1, the company, and employees with an account number. If these
        ' filters change in one place, they must change in the other, or cash plus bank will no
        ' longer equal the net amount.
        sql = sql & " -  ISNULL ((SELECT SUM(IMPORTE) AS IMPORTE FROM LIQUIDACIONBANCO LQ   " & vbCrLf
        sql = sql & " INNER JOIN CUENTABANCARIA CB ON CB.NUMCUENTA = LQ.NUMCUENTA AND CB.CODBANCO = LQ.CODBANCO  " & vbCrLf
        sql = sql & " inner join empleado e on lq.CODEMPLEADO = e.CODEMPLEADO  " & vbCrLf
        sql = sql & " WHERE LQ.FECHADESDE BETWEEN  @FECHADESDE  " & vbCrLf
        sql = sql & " AND  @FECHAHASTA AND TIPO = 1  " & vbCrLf
        sql = sql & " AND LQ.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " and e.NROCUENTA is not null),0)  " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " UNION ALL /*Forma de Pago Banco*/ " & vbCrLf
        sql = sql & " /*SELECT 2 AS ORDEN, TP.CODPLANCUENTA AS CUENTA, " & vbCrLf
        sql = sql & " SUM(IMPORTE) AS IMPORTE FROM LIQUIDACIONFORMAPAGO LQ " & vbCrLf
        sql = sql & " INNER JOIN CUENTABANCARIA CB ON CB.NUMCUENTA = LQ.NUMCUENTA AND CB.CODBANCO = LQ.CODBANCO " & vbCrLf
        sql = sql & " INNER JOIN TIPOPAGO TP ON LQ.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & " WHERE LQ.FECHADESDE = @FECHADESDE " & vbCrLf
        sql = sql & " AND LQ.FECHAHASTA = @FECHAHASTA " & vbCrLf
        sql = sql & " GROUP BY TP.CODPLANCUENTA " & vbCrLf
        sql = sql & " ORDER BY ORDEN*/ " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        ' Bank payment credit, one line per plan account of the receiving bank accounts. It is
        ' filtered by period start date within the closing's range, not by CODCIERRE.
        sql = sql & " SELECT 2 AS ORDEN, cb.CODPLANCUENTA AS CUENTA, " & vbCrLf
        sql = sql & " SUM(IMPORTE) AS IMPORTE FROM LIQUIDACIONBANCO LQ  " & vbCrLf
        sql = sql & "  INNER JOIN CUENTABANCARIA CB ON CB.NUMCUENTA = LQ.NUMCUENTA AND CB.CODBANCO = LQ.CODBANCO " & vbCrLf
        sql = sql & " inner join empleado e on lq.CODEMPLEADO = e.CODEMPLEADO " & vbCrLf
        sql = sql & " WHERE LQ.FECHADESDE BETWEEN  @FECHADESDE " & vbCrLf
        sql = sql & " AND @FECHAHASTA AND TIPO = 1 " & vbCrLf
        sql = sql & " AND LQ.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " and e.NROCUENTA is not null" & vbCrLf
        sql = sql & " GROUP BY cb.CODPLANCUENTA " & vbCrLf
        ' This ORDER BY sorts the whole union, so every debit row is fetched before any credit
        ' row. The order within the same ORDEN is not fixed.
        sql = sql & " ORDER BY ORDEN " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Line numbers run 1, 2, 3… within each header, across both sides. The last debit and last
        ' credit line numbers are remembered for the balancing step, and each side's total is
        ' kept.
        sql = sql & " IF @ORDEN = 1 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbCrLf
        sql = sql & " /*MoviAsientoDet Debe */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbCrLf
        sql = sql & " /*MoviAsientoDet Haber */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        ' Forces debits to equal credits by adding the gap to the last line on the lighter side.
        ' Example: debits 5,000,010 and credits 5,000,000 put +10 on the last credit line. If that
        ' side has no line, its marker is NULL and nothing is updated.
        sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf
        sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO " & _
        " AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @SUMAHABER > @SUMADEBE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf
        sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO " & _
        " AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Moves to the next entry code and movement number for the next closing, continuing from
        ' the values taken before the loop.
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORLIQUIDACION " & vbCrLf
        sql = sql & " DEALLOCATE CURSORLIQUIDACION " & vbCrLf
        ' The batch's only result set is this one row. The VB code reads it to learn how many
        ' closings were integrated.
        sql = sql & " SELECT @CONTADOR AS CONTADOR " & vbCrLf

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' All headers, links and lines for every closing run in this one transaction, so a
            ' failure for any closing undoes the whole run.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "LiquidacionMensual")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' SqlCommand.CommandTimeout is in seconds, so this allows the batch to run for a very
            ' long time before timing out.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Try
                ' Reads the CONTADOR row. The reader is closed in Finally because the transaction
                ' cannot be committed while a data reader is still open on the connection.
                dr.Read()
                contador = CLng(dr.Item("CONTADOR"))
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion chooses between a message with the count and a generic one.
                ' Both mean at least one closing was posted.
                If detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & CStr(contador) & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If
            ' The commit happens only after the count has been read and the reader closed. Until
            ' this point, nothing the batch wrote is visible to other read-committed sessions.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' The exception text is shown to the user in a message box before the rollback, so the
            ' dialog appears while the transaction is still open.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given at BeginTransaction. If this call itself fails, for
                ' example because the transaction or connection was never created, the inner Catch
                ' swallows the error and the same error message is still returned.
                myTrans.Rollback(transacSql)
            Catch ex2 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The connection is closed through the helper in every outcome, after either the
            ' Commit or the rollback attempt.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
