Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts payroll provisions to the ledger by building one T-SQL batch. For each month with
    ''' unposted PROCESOCIERRE rows of the company, it inserts a MOVIASIENTO header, debit and
    ''' credit lines in MOVIASIENTODET summed per department account, and MOVIASIENTOMOVI rows
    ''' marking each source row as posted. It runs in one transaction and returns the number of
    ''' months processed, which picks the message. condicionesProvision is appended where tables are
    ''' aliased PC, E and D, and condicionesProvisionSueldo where subqueries use PCR, ER and DR, so
    ''' each must be empty or start with AND using those aliases.
    ''' </summary>
    Public Function ProvisionSueldo(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesProvision As String, ByVal condicionesProvisionSueldo As String, ByVal Tipo As Byte) As String

        ' Today's rates for the main currency, passed as a short date string; only the first row
        ' of the table named Table is read. This runs outside the Try below, so a failed lookup or
        ' an empty result reaches the caller as an exception rather than as the error message.
        dt = New DataTable
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' Rates become SQL numeric literals the same way as amounts elsewhere in the class. Dots
        ' are dropped and the decimal comma becomes a dot, so 1234,5 is written into the batch as
        ' 1234.5. This holds only when the current culture uses a comma as the decimal separator.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate gets the same conversion before going into @COTIZACION2P.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch declares its variables and sets company, user, centre, main currency and rates
        ' by concatenating the VB values. CURSORLIQUIDACION groups the company's unposted
        ' PROCESOCIERRE rows by year and month of FECHAHASTA, oldest first, taking the month's
        ' maximum dates, currency code and rates. A row is unposted when no MOVIASIENTOMOVI row
        ' matches its CODCIERRE, CODTIPOMOV and CODEMPLEADO. Only departments with all nine ledger
        ' accounts qualify. The STATIC cursor snapshots its rows at OPEN, so link rows written for
        ' one month do not drop later months from it.
        sql = ""
        ' @CODASIENTO and @NUMMOVIMIENTO start at the MOVIASIENTO maximum plus one, or 1 on an
        ' empty table, and rise by one per month; @CONTADOR counts months. Each header uses the
        ' month's latest FECHAHASTA, the branch with NUMSUCURSAL '1101' and the CODSISTEMAS with
        ' NUMSISTEMAS '11'. CURSORDETALLE then yields rows of order, account and amount, and each
        ' row becomes the next numbered MOVIASIENTODET line. ORDEN 1 fills IMPORTEDEBE and any
        ' other order fills IMPORTEHABER. Both line comments are 'Provisión de Sueldo de' plus the
        ' month name from DATENAME, which follows the session language, cut to 80 characters.
        sql = " DECLARE @CODCIERRE NUMERIC(18), @CODTIPOMOV NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " & _
              " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
              " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
              " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " & _
              " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " & _
              " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " & _
              " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT " & _
              " SET @CONTADOR = 0 " & _
              " SET @EMPRESA = " & codEmpresa & _
              "  SET @USUARIO =  " & codUsuario & _
              "  SET @CENTROCOSTO = " & CodCentroCosto & _
              "  SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & _
              "  SET @COTIZACION1P =  " & cotizacion1 & _
              "  SET @COTIZACION2P = " & cotizacion2 & _
              "  /*LIQUIDACION DE SUELDO*/ " & _
              " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & _
              " SELECT CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & _
              " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & _
              " MAX(PC.CODMONEDA) AS CODMONEDA, " & _
              " MAX(PC.COTIZACION1) AS COTIZACION1, MAX(PC.COTIZACION2) AS COTIZACION2, " & _
              " MONTH(PC.FECHAHASTA) AS MES " & _
              " FROM PROCESOCIERRE PC " & _
              " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & _
              " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              " WHERE PC.CODEMPRESA = @EMPRESA " & _
              " " & condicionesProvision & _
              " AND D.CUENTASUELDO IS NOT NULL " & _
              " AND D.CUENTABONIFICACION IS NOT NULL " & _
              " AND D.CUENTAAGUINALDO IS NOT NULL " & _
              " AND D.CUENTAVACACION IS NOT NULL " & _
              " AND D.CUENTAPREAVISO IS NOT NULL " & _
              " AND D.CUENTAINDEMNIZACION IS NOT NULL " & _
              " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & _
              " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & _
              " AND D.CUENTAIPSAPAGAR IS NOT NULL " & _
              " AND (SELECT COUNT(MA.CODCIERRE) " & _
              "FROM MOVIASIENTOMOVI MA " & _
              "WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV  = PC.CODTIPOMOV " & _
              "AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & _
              " GROUP BY YEAR(FECHAHASTA), MONTH(FECHAHASTA) " & _
              " ORDER BY FECHAHASTA " & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & _
              " SET @CODMODULO = " & CodModulo & _
              "  SET @SUCURSAL = (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @EMPRESA)" & _
              "  OPEN CURSORLIQUIDACION" & _
              "  FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES" & _
              "  WHILE @@FETCH_STATUS = 0" & _
              "  BEGIN" & _
              "  SET @CONTADOR = @CONTADOR + 1" & _
              "  /*MOVIASIENTO*/" & _
              "  INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA," & _
              "  CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2)" & _
              "  VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA," & _
              "  @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2)" & _
              "  SET @CODDETASIENTO = 0" & _
              "  SET @COMENTARIOD = SUBSTRING('Provisión de Sueldo de ' + DATENAME(MONTH,@FECHAHASTA),1,80)" & _
              "  SET @COMENTARIOH = SUBSTRING('Provisión de Sueldo de ' + DATENAME(MONTH,@FECHAHASTA),1,80)" & _
              "  DECLARE CURSORDETALLE CURSOR STATIC FOR" & _
              "  /*Debe*/ /*Sueldo*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTASUELDO AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1)  " & _
              " -" & _
              "  ISNULL((SELECT SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) " & _
              " FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  INNER JOIN TIPOMOVIMIENTOSUELDO MSR ON PCR.CODTIPOMOV = MSR.CODTIPOMOV" & _
              "  WHERE " & _
              " MSR.SUMARESTA = 0 AND MONTH(PCR.FECHAHASTA) = @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND (PCR.CODTIPOMOV = (SELECT MOVI1 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*AUSENCIAS*/" & _
              "  OR PCR.CODTIPOMOV = (SELECT MOVI18 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*REPOSO*/" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTASUELDO = D.CUENTASUELDO),0)" & _
              "  - ISNULL((SELECT ROUND(SUM(PCR.NETO * 9 /100 * PCR.COTIZACION1),0) " & _
              " FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  WHERE PCR.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PCR.FECHAHASTA) =  @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTASUELDO = D.CUENTASUELDO),0)" & _
              "  + ISNULL((SELECT ROUND(SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) * 9 / 100,0) " & _
              " FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  WHERE (PCR.CODTIPOMOV = (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & _
              " OR PCR.CODTIPOMOV IN(25,39))" & _
              "  AND  MONTH(PCR.FECHAHASTA) =  @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PCR.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTASUELDO = D.CUENTASUELDO),0) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  INNER JOIN TIPOMOVIMIENTOSUELDO MS ON PC.CODTIPOMOV = MS.CODTIPOMOV" & _
              "  WHERE " & _
              " PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Bonificacion Familiar*/" & _
              "  AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Aguinaldo*/" & _
              "  AND PC.CODTIPOMOV <> (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Vacaciones*/" & _
              "  AND PC.CODTIPOMOV <> (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Pre-Aviso*/" & _
              "  AND PC.CODTIPOMOV <> (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Indemnizacion*/" & _
              "  AND MS.NUMTIPOMOV NOT IN('24','25', '39') /*Aguin. Proporcional, Vacaciones Proporcionales, Causadas*/" & _
              "  AND MS.SUMARESTA = 1 AND MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PC.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTASUELDO " & _
              " UNION ALL /*Bonificación*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTABONIFICACION AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTABONIFICACION" & _
              "  UNION ALL /*Aguinaldo*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTAAGUINALDO AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE (PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & _
              " OR PC.CODTIPOMOV = 24) " & _
              " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PC.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAAGUINALDO" & _
              "  UNION ALL /*Vacación*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTAVACACION AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1) " & _
              " - ISNULL((SELECT ROUND(SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) * 9 / 100,0)" & _
              "  FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  WHERE (PCR.CODTIPOMOV = (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & _
              " OR PCR.CODTIPOMOV IN(25,39))" & _
              "  AND  MONTH(PCR.FECHAHASTA) =  @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PCR.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTAVACACION = D.CUENTAVACACION),0) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC " & _
              " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE (PC.CODTIPOMOV = (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  OR PC.CODTIPOMOV IN (25, 39))" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PC.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAVACACION" & _
              "  UNION ALL /*PreAviso*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTAPREAVISO AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1)" & _
              "  - ISNULL((SELECT ROUND(SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) * 9 / 100,0)" & _
              "  FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  WHERE PCR.CODTIPOMOV = (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PCR.FECHAHASTA) =  @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTAPREAVISO = D.CUENTAPREAVISO ),0) " & _
              " AS IMPORTE " & _
              " FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAPREAVISO" & _
              "  UNION ALL /*Indemnizacion*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTAINDEMNIZACION AS CUENTA, " & _
              " SUM(PC.IMPORTEMOV * PC.COTIZACION1) " & _
              " - ISNULL((SELECT ROUND(SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) * 9 / 100,0)" & _
              " FROM PROCESOCIERRE PCR" & _
              "  INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO" & _
              "  WHERE PCR.CODTIPOMOV = (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PCR.FECHAHASTA) =  @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvisionSueldo & _
              "  AND DR.CUENTASUELDO IS NOT NULL" & _
              "  AND DR.CUENTABONIFICACION IS NOT NULL" & _
              "  AND DR.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND DR.CUENTAVACACION IS NOT NULL" & _
              "  AND DR.CUENTAPREAVISO IS NOT NULL" & _
              "  AND DR.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND DR.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND DR.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND DR.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0" & _
              "  AND DR.CUENTAINDEMNIZACION = D.CUENTAINDEMNIZACION),0) " & _
              " AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAINDEMNIZACION" & _
              "  UNION ALL /*APORTE PATRONAL*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTAAPORTEPATRONAL AS CUENTA, " & _
              " ROUND(SUM(PC.NETO * 16.5 /100 * PC.COTIZACION1),0) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAAPORTEPATRONAL" & _
              "  UNION ALL /*IPS 9% En cuenta de Sueldo*/" & _
              "  SELECT 1 AS ORDEN, D.CUENTASUELDO AS CUENTA, " & _
              " ROUND(SUM(PC.NETO * 9 /100 * PC.COTIZACION1),0) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTASUELDO" & _
              "  UNION ALL " & _
              " /*Haber*/ /* Sueldo a Pagar */" & _
              "  SELECT 2 AS ORDEN, D.CUENTASUELDOAPAGAR AS CUENTA, " & _
              " SUM(PC.NETO * PC.COTIZACION1) AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  INNER JOIN TIPOMOVIMIENTOSUELDO MS ON PC.CODTIPOMOV = MS.CODTIPOMOV" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTASUELDOAPAGAR" & _
              "  UNION ALL /*IPS A PAGAR*/" & _
              "  SELECT 2 AS ORDEN, D.CUENTAIPSAPAGAR AS CUENTA, " & _
              " ROUND(SUM(PC.NETO * 25.5 /100 * PC.COTIZACION1),0) " & _
              " AS IMPORTE" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)" & _
              "  AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  GROUP BY D.CUENTAIPSAPAGAR, D.CUENTAAPORTEPATRONAL" & _
              "  ORDER BY ORDEN" & _
              "  OPEN CURSORDETALLE" & _
              "  FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE" & _
              "  WHILE @@FETCH_STATUS = 0" & _
              "  BEGIN" & _
              "  IF @ORDEN = 1" & _
              "  BEGIN" & _
              "  SET @CODDETASIENTO = @CODDETASIENTO + 1" & _
              "  /*MoviAsientoDet Debe */" & _
              "  INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
              "  VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0)" & _
              "  END" & _
              "  ELSE" & _
              "  BEGIN" & _
              "  SET @CODDETASIENTO = @CODDETASIENTO + 1" & _
              "  /*MoviAsientoDet Haber */" & _
              "  INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
              "  VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE)" & _
              "  END" & _
              "  FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE" & _
              "  END" & _
              "  CLOSE CURSORDETALLE" & _
              "  DEALLOCATE CURSORDETALLE" & _
              "  DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
              " FOR " & _
              " SELECT PC.CODCIERRE AS CODCIERRE, PC.CODTIPOMOV AS CODTIPOMOV, " & _
              " PC.CODEMPLEADO AS CODEMPLEADO" & _
              "  FROM PROCESOCIERRE PC" & _
              "  INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO" & _
              "  INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO" & _
              "  WHERE MONTH(PC.FECHAHASTA) = @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA)" & _
              "  AND PC.CODEMPRESA = @EMPRESA" & _
              "  " & condicionesProvision & _
              "  AND D.CUENTASUELDO IS NOT NULL" & _
              "  AND D.CUENTABONIFICACION IS NOT NULL" & _
              "  AND D.CUENTAAGUINALDO IS NOT NULL" & _
              "  AND D.CUENTAVACACION IS NOT NULL" & _
              "  AND D.CUENTAPREAVISO IS NOT NULL" & _
              "  AND D.CUENTAINDEMNIZACION IS NOT NULL" & _
              "  AND D.CUENTAAPORTEPATRONAL IS NOT NULL" & _
              "  AND D.CUENTASUELDOAPAGAR IS NOT NULL" & _
              "  AND D.CUENTAIPSAPAGAR IS NOT NULL" & _
              "  AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0" & _
              "  OPEN CURSORMOVIASIENTOMOVI" & _
              "  FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCIERRE, @CODTIPOMOV, @CODEMPLEADO" & _
              "  WHILE @@FETCH_STATUS = 0" & _
              "  BEGIN" & _
              "  INSERT INTO MOVIASIENTOMOVI(CODCIERRE, CODTIPOMOV, CODEMPLEADO, CODASIENTO)" & _
              "  VALUES(@CODCIERRE, @CODTIPOMOV, @CODEMPLEADO, @CODASIENTO)" & _
              "  FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCIERRE, @CODTIPOMOV, @CODEMPLEADO" & _
              "  END" & _
              "  CLOSE CURSORMOVIASIENTOMOVI" & _
              "  DEALLOCATE CURSORMOVIASIENTOMOVI" & _
              "  SET @CODASIENTO = @CODASIENTO + 1" & _
              "  FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES" & _
              "  SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1" & _
              "  END" & _
              "  CLOSE CURSORLIQUIDACION" & _
              "  DEALLOCATE CURSORLIQUIDACION" & _
              "  SELECT @CONTADOR AS CONTADOR "

        ' Salary debits convert each movement to local currency with its own COTIZACION1 and group
        ' by CUENTASUELDO. The sum covers SUMARESTA 1 movements other than the types commented as
        ' bonus, year-end bonus, vacation, notice and severance, and NUMTIPOMOV 24, 25 and 39. It
        ' then subtracts SUMARESTA 0 movements of the MOVI1 or MOVI18 types, subtracts 9% of NETO
        ' on MOVI8 rows rounded to units, and adds 9% of vacation amounts. Each ISNULL keeps an
        ' empty subquery from turning the whole amount NULL.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()

            ' Only after a month's lines exist does the batch link every qualifying PROCESOCIERRE
            ' row of that month to @CODASIENTO, whatever its movement type. Linking first would
            ' zero the month's amounts, because every detail query excludes linked rows. This
            ' single transaction covers all months, so a failure anywhere leaves no partial
            ' posting.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ProvisionDeSueldo")
            cmd.Connection = cnn
            ' The shared cmd must be enlisted, since SqlClient refuses to run a command on a
            ' connection with a pending local transaction unless its Transaction is set.
            cmd.Transaction = myTrans
            ' Other debits: CUENTABONIFICACION sums MOVI4 movements, and CUENTAAGUINALDO sums
            ' MOVI6 movements and type 24. CUENTAVACACION sums MOVI5 movements and types 25 and
            ' 39, less 9% of that amount rounded to units. CUENTAPREAVISO (MOVI17) and
            ' CUENTAINDEMNIZACION (MOVI16) likewise subtract 9% of their own totals.
            ' CUENTAAPORTEPATRONAL gets 16.5% of NETO on MOVI8 rows, and a further CUENTASUELDO
            ' line adds back the 9% of NETO that the salary line subtracted.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 gives the batch about 83 hours before the
            ' client stops waiting.
            cmd.CommandTimeout = 300000
            ' Credits (ORDEN 2): CUENTASUELDOAPAGAR gets NETO of MOVI7 rows, and CUENTAIPSAPAGAR
            ' gets 25.5% of NETO on MOVI8 rows. With NETO 2,000,000 at rate 1, the salary account
            ' shows minus and plus 180,000, the contribution 330,000, and the payable credit
            ' 510,000, the sum of the 9% and 16.5% shares. ORDER BY ORDEN gives debits the lower
            ' line numbers.
            dr = cmd.ExecuteReader

            Dim Cong As Long
            Dim resultado As String = ""
            Try
                ' The only result set is the final SELECT @CONTADOR, since the inserts and the
                ' FETCH INTO statements return none. If no row can be read, the exception is
                ' rethrown unchanged to the outer Catch, which rolls everything back.
                dr.Read()
                Cong = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader must be closed before Commit, because SqlClient will not commit while
                ' a reader is still open on the connection.
                dr.Close()
            End Try
            ' Zero months means nothing qualified; the transaction is still committed, with
            ' nothing written.
            If Cong = 0 Then
                resultado = "No existen comprobantes para la integración!"
            Else
                ' The class field detalleDevolucion only chooses between the count message and a
                ' generic one; with Cong 3 the first reads 'Se han Integrado 3 Comprobantes...'.
                If detalleDevolucion Then

                    resultado = "Se han Integrado " & Cong & " Comprobantes..."
                Else
                    resultado = "Registros Generados..."
                End If
            End If

            ' All months become durable together here, and the Return still runs the Finally that
            ' closes the connection.
            myTrans.Commit()
            Return resultado
        Catch x As Exception
            ' Errors from the batch, from reading the count or from Commit are shown to the user
            ' before the named transaction is rolled back as a whole.
            MsgBox(x.ToString)
            Try
                myTrans.Rollback("ProvisionDeSueldo")
            Catch ex As Exception
                ' Whether or not the rollback itself fails, the caller receives the same error
                ' message.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including the early Returns, so the connection opened in the Try
            ' is closed.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
