Imports System.Data
Imports System.Data.SqlClient
Imports GarnoVio.CompVenta.Funciones
Imports SentLibroCompra.CompCompra.Funciones
Imports SentParametros.Parametros.Partidas

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts monthly payroll provisions to the accounting ledger by running one T-SQL batch inside
    ''' a single snapshot transaction. The batch walks, month by month, the PROCESOCIERRE rows that
    ''' have no MOVIASIENTOMOVI link yet and whose department has its ledger accounts filled in. For
    ''' each month it inserts one MOVIASIENTO header, debit and credit MOVIASIENTODET lines summed
    ''' per account, and link rows that mark those source rows as integrated. The two filter
    ''' fragments passed in are spliced into the SQL text as they are. It returns a user message
    ''' built from the number of headers created, or an error message after rolling back.
    ''' </summary>
    Public Function ProvisionSueldo(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
                ByVal CodModulo As Long, ByVal candecimalesimporte As Int32, _
                ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, _
                ByVal CodCentroCosto As Long, ByVal condicionesProvision As String, _
                ByVal condicionesProvisionSueldo As String, _
                ByVal Tipo As Byte) As String

        ' Receives the @CONTADOR value from the batch, which is the number of months (and so of
        ' headers) that were posted.
        Dim mContador As Long

        dt = New System.Data.DataTable

        ' Reads the quote for the principal currency on today's date; the date is passed as a
        ' culture-dependent short date string, and the first row of the "Table" table is taken.
        ' These lines run before the Try, so a missing row or column raises to the caller instead
        ' of returning the error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")

        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Turns a quote formatted with dot thousands and comma decimals into a SQL numeric
        ' literal, e.g. "6.850,50" becomes "6850,50" and then "6850.50". Removing the dots first
        ' is required; swapping the comma first would make the decimal point disappear in the next
        ' step.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        sql = ""
        ' The whole posting is assembled as one T-SQL text and sent in one round trip, with the
        ' numeric arguments concatenated in as literals, so every statement below shares these
        ' variables.
        sql = " DECLARE @CODCIERRE NUMERIC(18), @CODTIPOMOV NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf
        sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf
        sql = sql & " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT " & vbCrLf

        ' @CONTADOR goes up once per month processed and is the value returned at the end of the
        ' batch.
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @EMPRESA = " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO =  " & codUsuario & " " & vbCrLf
        sql = sql & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf
        sql = sql & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf
        sql = sql & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf
        sql = sql & " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf

        sql = sql & " /*LIQUIDACION DE SUELDO*/ " & vbCrLf
        ' STATIC makes the month list a snapshot taken at OPEN, so the link rows inserted later in
        ' the loop do not add or remove months while the loop runs.
        sql = sql & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf

        ' The MAX aggregates collapse each month group to one date range, currency and pair of
        ' quotes, which then feed the header of that month.
        sql = sql & " SELECT CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf
        sql = sql & " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf
        sql = sql & " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbCrLf
        sql = sql & " MAX(PC.COTIZACION1) AS COTIZACION1, MAX(PC.COTIZACION2) AS COTIZACION2, " & vbCrLf
        sql = sql & " MONTH(PC.FECHAHASTA) AS MES " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODEMPRESA = @EMPRESA " & vbCrLf
        ' The caller's fragment is inserted right after a WHERE condition, so it must be empty or
        ' start with a connector such as AND, and may only use the aliases PC, E and D.
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        ' Rows from departments lacking any of these nine account columns are left out; the same
        ' block recurs in the detail and link queries, so those rows stay unposted and unlinked
        ' and are picked up again once the accounts are set.
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        ' This correlated count keeps only source rows that have no link row yet, which is what
        ' stops a rerun from posting the same payroll twice. For example, if every March row is
        ' already linked, March yields no group and no header.
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV  = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf

        ' One row per calendar month. ORDER BY resolves to the FECHAHASTA alias, the MAX date, so
        ' months are processed chronologically and receive increasing header numbers.
        sql = sql & " GROUP BY YEAR(FECHAHASTA), MONTH(FECHAHASTA) " & vbCrLf
        sql = sql & " ORDER BY FECHAHASTA " & vbCrLf

        ' Both numbers are read once as MAX + 1 and then advanced in variables. For example, if
        ' the highest CODASIENTO is 120, the first month gets 121, the next 122, and so on. An
        ' empty MOVIASIENTO starts at 1.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        ' MAX keeps the subquery to one value if several rows match; if none match, @CODSISTEMAS
        ' is NULL and the header is inserted with NULL.
        sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbCrLf
        ' No MAX here: if more than one branch row matches, the subquery raises an error and the
        ' whole batch fails.
        sql = sql & " SET @SUCURSAL = (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbCrLf

        sql = sql & " OPEN CURSORLIQUIDACION " & vbCrLf
        ' The INTO list must follow the SELECT column order of the cursor; this first fetch primes
        ' the WHILE loop, which stops when @@FETCH_STATUS is no longer 0.
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf

        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        sql = sql & " /*MOVIASIENTO*/ " & vbCrLf
        ' The header takes its currency, quotes and date from the month's grouped PROCESOCIERRE
        ' values, not from the quotes read in the VB code.
        sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf
        sql = sql & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf
        sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf

        ' Detail numbering restarts at 0 for each header, so CODDETASIENTO is unique only within
        ' one CODASIENTO.
        sql = sql & " SET @CODDETASIENTO = 0 " & vbCrLf
        ' DATENAME returns the month name in the language of the SQL session, and the text is cut
        ' to 80 characters.
        sql = sql & " SET @COMENTARIOD = SUBSTRING('Provisión de Sueldo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING('Provisión de Sueldo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf
        ' Also STATIC, so its result set is fixed when the cursor opens; the debit lines use ORDEN
        ' 1 and the credit lines ORDEN 2.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf

        sql = sql & " /*Debe*/ /*Sueldo*/ " & vbCrLf
        ' The salary debit is the sum of the adding movements (SUMARESTA = 1) minus the sum of the
        ' subtracting ones (SUMARESTA = 0) for the same salary account and month. For example,
        ' 3,000,000 in additions and 270,000 in deductions at quote 1 give a debit of 2,730,000.
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTASUELDO AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1)  - " & vbCrLf
        ' Correlated on DR.CUENTASUELDO = D.CUENTASUELDO, so each account subtracts only its own
        ' deductions; ISNULL turns "no deductions" into 0 instead of making the whole amount NULL.
        sql = sql & " ISNULL((SELECT SUM(PCR.IMPORTEMOV * PCR.COTIZACION1) " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PCR " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO ER ON PCR.CODEMPLEADO = ER.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA DR ON ER.CODDEPARTAMENTO = DR.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MSR ON PCR.CODTIPOMOV = MSR.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE  MSR.SUMARESTA = 0 AND MONTH(PCR.FECHAHASTA) = @MES AND YEAR(PCR.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " AND PCR.CODEMPRESA = @EMPRESA " & vbCrLf
        ' The second fragment applies only to this deduction subquery, so it must use the aliases
        ' PCR, ER and DR.
        sql = sql & " " & condicionesProvisionSueldo & " " & vbCrLf
        sql = sql & " AND DR.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND DR.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PCR.CODCIERRE AND MA.CODTIPOMOV = PCR.CODTIPOMOV AND MA.CODEMPLEADO = PCR.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " AND DR.CUENTASUELDO = D.CUENTASUELDO),0) " & vbCrLf
        sql = sql & " AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON PC.CODTIPOMOV = MS.CODTIPOMOV " & vbCrLf
        ' Excludes the movement types configured in the company's SUELDOCONFIG row, since these
        ' have their own branches below. If a configured value is NULL the comparison is unknown
        ' and this branch returns no rows; if the company has several config rows, the subquery
        ' raises an error.
        sql = sql & " WHERE  PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Bonificacion Familiar*/ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Aguinaldo*/ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Vacaciones*/ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Pre-Aviso*/ " & vbCrLf
        sql = sql & " AND PC.CODTIPOMOV <> (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)/*Indemnizacion*/ " & vbCrLf
        ' This exclusion compares the text code NUMTIPOMOV, while the aguinaldo and vacation
        ' branches below compare CODTIPOMOV with the numbers 24 and 25.
        sql = sql & " AND MS.NUMTIPOMOV NOT IN('24','25') /*Aguin. Proporcional, Vacaciones Proporcionales*/ " & vbCrLf
        ' SUMARESTA = 1 picks the movements that add to salary; the subtraction subquery above
        ' takes the SUMARESTA = 0 ones for the same month and year.
        sql = sql & " AND MS.SUMARESTA = 1 AND MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " AND PC.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTASUELDO " & vbCrLf

        ' UNION ALL keeps every row, so when two branches yield the same account, each becomes a
        ' separate detail line rather than being merged.
        sql = sql & " UNION ALL /*Bonificación*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTABONIFICACION AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTABONIFICACION " & vbCrLf

        sql = sql & " UNION ALL /*Aguinaldo*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTAAGUINALDO AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        ' Aguinaldo includes both the configured MOVI6 type and rows whose CODTIPOMOV equals 24.
        sql = sql & " WHERE (PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR PC.CODTIPOMOV = 24) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " AND PC.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAAGUINALDO " & vbCrLf

        sql = sql & " UNION ALL /*Vacación*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTAVACACION AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        ' Vacation includes both the configured MOVI5 type and rows whose CODTIPOMOV equals 25.
        sql = sql & " WHERE (PC.CODTIPOMOV = (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OR PC.CODTIPOMOV = 25) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " AND PC.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAVACACION " & vbCrLf

        sql = sql & " UNION ALL /*PreAviso*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTAPREAVISO AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAPREAVISO " & vbCrLf
        sql = sql & " UNION ALL /*Indemnizacion*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTAINDEMNIZACION AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.IMPORTEMOV * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAINDEMNIZACION " & vbCrLf

        sql = sql & " UNION ALL /*APORTE PATRONAL*/ " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, D.CUENTAAPORTEPATRONAL AS CUENTA, " & vbCrLf
        ' Charges 25.5 percent of NETO from the MOVI8 rows, converted with each row's quote and
        ' rounded to whole units. For example, a NETO of 2,000,000 at quote 1 gives 510,000.
        sql = sql & " ROUND(SUM(PC.NETO * 25.5 /100 * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAAPORTEPATRONAL " & vbCrLf

        sql = sql & " UNION ALL " & vbCrLf
        sql = sql & " /*Haber*/ /* Sueldo a Pagar */ " & vbCrLf
        ' Credit lines start here with ORDEN 2; the payable salary is the NETO of the MOVI7 rows
        ' converted with each row's quote.
        sql = sql & " SELECT 2 AS ORDEN, D.CUENTASUELDOAPAGAR AS CUENTA, " & vbCrLf
        sql = sql & " SUM(PC.NETO * PC.COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON PC.CODTIPOMOV = MS.CODTIPOMOV " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTASUELDOAPAGAR " & vbCrLf

        sql = sql & " UNION ALL /*IPS A PAGAR*/ " & vbCrLf
        sql = sql & " SELECT 2 AS ORDEN, D.CUENTAIPSAPAGAR AS CUENTA, " & vbCrLf
        ' Uses the same formula and MOVI8 rows as the debit branch above, so this credit mirrors
        ' that debit. Grouping also by CUENTAAPORTEPATRONAL means that two departments sharing one
        ' payable account but using different contribution accounts give two credit lines.
        sql = sql & " ROUND(SUM(PC.NETO * 25.5 /100 * PC.COTIZACION1),0)  AS IMPORTE " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " AND  MONTH(PC.FECHAHASTA) =  @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf
        sql = sql & " GROUP BY D.CUENTAIPSAPAGAR, D.CUENTAAPORTEPATRONAL " & vbCrLf

        ' This ORDER BY sorts the whole union, so all debit lines are numbered before any credit
        ' line; the order within one ORDEN value is not fixed.
        sql = sql & " ORDER BY ORDEN " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf

        sql = sql & " BEGIN " & vbCrLf
        ' ORDEN 1 goes to IMPORTEDEBE and any other value to IMPORTEHABER, each taking the next
        ' detail number.
        sql = sql & " IF @ORDEN = 1 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf

        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " /*MoviAsientoDet Debe */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf

        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " /*MoviAsientoDet Haber */ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Closing and deallocating before the next month is required, because the next pass
        ' re-declares a cursor with the same name and a still-existing cursor of that name would
        ' make the DECLARE fail.
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf

        ' Selects every unlinked source row of the month that passes the same filters, with no
        ' movement-type condition, and links each one to the current header. This runs after the
        ' detail cursor, so the detail queries still see these rows as unlinked when they sum
        ' them.
        sql = sql & " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf
        sql = sql & " SELECT PC.CODCIERRE AS CODCIERRE, PC.CODTIPOMOV AS CODTIPOMOV, " & vbCrLf
        sql = sql & " PC.CODEMPLEADO AS CODEMPLEADO " & vbCrLf
        sql = sql & " FROM PROCESOCIERRE PC " & vbCrLf
        sql = sql & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf
        sql = sql & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf
        sql = sql & " WHERE MONTH(PC.FECHAHASTA) = @MES AND YEAR(PC.FECHAHASTA) = YEAR(@FECHAHASTA) " & vbCrLf
        sql = sql & " AND PC.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " " & condicionesProvision & " " & vbCrLf
        sql = sql & " AND D.CUENTASUELDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTABONIFICACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAGUINALDO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAVACACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAPREAVISO IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAINDEMNIZACION IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAAPORTEPATRONAL IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND D.CUENTAIPSAPAGAR IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(MA.CODCIERRE) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRE = PC.CODCIERRE AND MA.CODTIPOMOV = PC.CODTIPOMOV AND MA.CODEMPLEADO = PC.CODEMPLEADO) = 0 " & vbCrLf

        sql = sql & " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCIERRE, @CODTIPOMOV, @CODEMPLEADO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' These link rows are what the COUNT(...) = 0 filters check, so once committed, these rows
        ' are skipped by later runs.
        sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODCIERRE, CODTIPOMOV, CODEMPLEADO, CODASIENTO) " & vbCrLf
        sql = sql & " VALUES(@CODCIERRE, @CODTIPOMOV, @CODEMPLEADO, @CODASIENTO) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCIERRE, @CODTIPOMOV, @CODEMPLEADO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf
        sql = sql & " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf

        ' Advances the header number for the next month; it is used only if the following fetch
        ' returns a row.
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " & vbCrLf
        ' Increments after the fetch but still exactly once per pass, so each header gets its own
        ' movement number.
        sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Releases the outer cursor so that a later batch on the same connection can declare it
        ' again.
        sql = sql & " CLOSE CURSORLIQUIDACION " & vbCrLf
        sql = sql & " DEALLOCATE CURSORLIQUIDACION " & vbCrLf

        ' The only SELECT in the batch that returns rows, so it is the first result set the reader
        ' sees.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "
        Try
            ' Reset so the Catch can tell whether a transaction was started before the failure.
            myTrans = Nothing
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            ' Every header, line and link row for every month is committed or rolled back
            ' together. Snapshot isolation only works if it is enabled on the database; otherwise
            ' the batch fails.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "ProvisionDeSueldo")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The value is in seconds, 300000 being roughly 83 hours, which leaves a long batch
            ' effectively without a time limit.
            cmd.CommandTimeout = 300000
            ' Runs the whole batch; the statements before the final SELECT produce only row
            ' counts, not result sets.
            dr = cmd.ExecuteReader

            Dim mens As String = ""
            Try
                ' If no row comes back, reading the column raises an error, which is rethrown to
                ' the outer Catch and leads to a rollback.
                dr.Read()
                mContador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader must be closed before Commit, because the connection cannot complete
                ' the transaction while a reader is open on it.
                dr.Close()
            End Try

            ' A count of 0 means no month had unlinked, fully configured rows; detalleDevolucion
            ' only chooses between reporting the count and a generic text.
            If mContador = 0 Then
                mens = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                mens = "Se han Integrado " & mContador & " Comprobantes..."
            Else
                mens = "Registros Generados..."
            End If

            ' Committed only after the count has been read and the reader closed, so a failure
            ' while reading rolls everything back.
            myTrans.Commit()
            Return mens

        Catch ex As Exception
            ' Shows the full exception text in a modal box before rolling back, so the rollback
            ' waits until the user dismisses it.
            MsgBox(ex.ToString)
            Try
                If Not myTrans Is Nothing Then
                    ' The name matches the one given in BeginTransaction, so this rolls back the
                    ' whole transaction.
                    myTrans.Rollback("ProvisionDeSueldo")
                End If
            Catch ex2 As SqlException
                ' Both branches end by returning the same error message; the check only decides
                ' whether to return early.
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including after the Return statements above, so the connection
            ' opened by ser.Abrir is always handed back to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function


End Class
End Namespace
