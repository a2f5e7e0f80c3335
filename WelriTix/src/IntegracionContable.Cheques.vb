Imports BD
Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable


#Region "Integracion Caja"



#Region "Integracion Cheques"
    ''' <summary>
    ''' Turns a company's non-annulled check debits that have no MOVIASIENTOMOVI link yet into
    ''' accounting entries. It builds one T-SQL batch, runs it in a snapshot transaction and returns
    ''' a message for the user. The day's quote for the main currency is read first, and its rates
    ''' are written into the batch as literals; condicionesCheques is pasted after the fixed WHERE
    ''' clauses of every debit query, so it must be empty or start with AND. Tipo 1 writes one entry
    ''' per debit and Tipo 2 one entry per due date. The batch's final count of created entries
    ''' picks the message.
    ''' </summary>
    Public Function Cheques(ByVal codEmpresa As Long, ByVal codUsuario As Long,
                            ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCheques As String,
                            ByVal Tipo As Byte) As String

        ' Filled from the CONTADOR column of the batch's only result set; 0 means no debit passed
        ' the filters, including debits skipped because they were already linked by an earlier
        ' run.
        Dim CantidadComprobantesIntegrados As Long

        'Moneda
        dt = New DataTable
        ' Rows(0) needs at least one quote row for today. This runs before the Try, so a missing
        ' quote or a failing lookup reaches the caller as an exception instead of becoming the
        ' error message returned below.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The rate comes back as text with a dot for thousands and a comma for decimals, but it is
        ' spliced into the SQL as a numeric literal.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Dots must go first: "1.234,50" becomes "1234,50". Doing the comma swap first would turn
        ' it into "1.234.50", and then the decimal point would be removed as well.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' "1234,50" becomes "1234.50", which SQL Server reads as a number in SET @COTIZACION1P.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate goes through the same two replacements, in the same order and for the
        ' same reason.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Only Tipo 1 and 2 fill sql. Any other value leaves it empty, so ExecuteReader fails
        ' inside the Try and the function returns the error text instead of a count.
        sql = ""
        'Tipo: 1-Agrupaciones por Bco/Tipo Deb, 2-Agrupado por Fec Cheque.
        'Movimiento por Banco/Tipo debito
        If Tipo = 1 Then
            ' New CODASIENTO and NUMMOVIMIENTO values continue from the table's MAX and go up by
            ' one per entry. The centre passed in is replaced by the highest centre of branch
            ' '001'. Grouping by CODDEBITO yields one row per debit, so every row opens its own
            ' header with TIPO 0 and a link row, then a debit line to the debit-type account and a
            ' credit line to the bank account. Both lines get ROUND(IMPORTE*COTIZACION1,0). The
            ' fetch also puts the debit's COTIZACION2 into @COTIZACION2P, so headers carry that
            ' rate, not the one passed in. NUMBOLETA is sorted as text, so '100' precedes '99'.
            sql = " DECLARE @CODDEBITO NUMERIC(18), @CUENTADEBE NUMERIC(25), @CUENTAHABER NUMERIC(25), @FECHA DATETIME, " & vbNewLine &
                  " @IMPORTE NUMERIC(18,5), @NUMBOLETA NUMERIC(18), @BENEFICIARIO VARCHAR(60) " & vbNewLine &
                  " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & vbNewLine &
                  " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbNewLine &
                  " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbNewLine &
                  " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbNewLine &
                  " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @TIPOASIENTO INT " & vbNewLine &
                  " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine &
                  " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine &
                  " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine &
                  " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbNewLine &
                  " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine &
                  " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine &
                  " SET @CONTADOR = 0 " & vbNewLine &
                  " SET @CODANTERIOR = 0 " & vbNewLine &
                  " /*MOVIASIENTO*/ " & vbNewLine &
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine &
                  " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine &
                  " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbNewLine &
                  " SET @CODMODULO = " & CodModulo & " " & vbNewLine &
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbNewLine &
                  " /*DEBITOS*/ " & vbNewLine &
                  " SELECT MAX(D.CODDEBITO) AS CODDEBITO, " & vbNewLine &
                  " SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " & vbNewLine &
                  " MAX(D.COTIZACION2) AS COTIZACION2, " & vbNewLine &
                  " MAX(CB.CODPLANCUENTA) AS CUENTAHABER, " & vbNewLine &
                  " MAX(TD.CODPLANCUENTA) AS CUENTADEBE, " & vbNewLine &
                  " CONVERT(VARCHAR(20),MAX(D.NUMBOLETA)) AS NUMBOLETA, " & vbNewLine &
                  " CAST(MAX(D.FECHAVENCIMIENTO) AS DATETIME) AS ORDENFECHA,  " & vbNewLine &
                  " 0 AS TIPOASIENTO, RTRIM(MAX(D.NOMBREBENE)) AS BENEFICIARIO " & vbNewLine &
                  " FROM DEBITOS D " & vbNewLine &
                  " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbNewLine &
                  " INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & vbNewLine &
                  " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbNewLine &
                  " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
                  " AND D.ANULADO = 0 " & vbNewLine &
                  " AND D.CODEMPRESA = " & codEmpresa & " " & vbNewLine &
                  " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbNewLine &
                  " " & condicionesCheques & " " & vbNewLine &
                  " GROUP BY D.CODDEBITO " & vbNewLine &
                  " ORDER BY  ORDENFECHA, NUMBOLETA " & vbNewLine &
                  " OPEN CURSORMOVIASIENTO " & vbNewLine &
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODDEBITO, @IMPORTE, @COTIZACION2P, @CUENTAHABER, @CUENTADEBE,  @NUMBOLETA, @FECHA, @TIPOASIENTO, @BENEFICIARIO " & vbNewLine &
                  " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
                  " BEGIN " & vbNewLine &
                  " IF  @CODANTERIOR <> @CODDEBITO " & vbNewLine &
                  " BEGIN " & vbNewLine &
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine &
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine &
                  " SET @CODDETASIENTO = 0 " & vbNewLine &
                  " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine &
                  " SET @COMENTARIO = RTRIM(SUBSTRING('Cheque Nº: ' + RTRIM(@NUMBOLETA) + ' ' + @BENEFICIARIO, 1,80)) " & vbNewLine &
                  " SET @CODANTERIOR = @CODDEBITO " & vbNewLine &
                  " SET @SUMADEBE = 0 " & vbNewLine &
                  " SET @SUMAHABER = 0 " & vbNewLine &
                  " SET @DIFERENCIA = 0 " & vbNewLine &
                  " /*MOVIASIENTO*/ " & vbNewLine &
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine &
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbNewLine &
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbNewLine &
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P, @TIPOASIENTO) " & vbNewLine &
                  " /*MOVIASIENTOMOVI*/ " & vbNewLine &
                  " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & vbNewLine &
                  " VALUES (@CODDEBITO, @CODASIENTO) " & vbNewLine &
                  " END " & vbNewLine &
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
                  " /*MOVIASIENTODET - Debe*/ " & vbNewLine &
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbNewLine &
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine &
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
                  " /*MOVIASIENTODET - Haber*/ " & vbNewLine &
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbNewLine &
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine &
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODDEBITO, @IMPORTE,@COTIZACION2P, @CUENTAHABER, @CUENTADEBE,  @NUMBOLETA, @FECHA, @TIPOASIENTO, @BENEFICIARIO " & vbNewLine &
                  " IF  @CODANTERIOR <> @CODDEBITO " & vbNewLine &
                  " BEGIN " & vbNewLine &
                  " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbNewLine &
                  " IF @SUMADEBE > @SUMAHABER " & vbNewLine &
                  " BEGIN " & vbNewLine &
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine &
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
                  " END " & vbNewLine &
                  " IF @SUMAHABER > @SUMADEBE " & vbNewLine &
                  " BEGIN " & vbNewLine &
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine &
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
                  " END " & vbNewLine &
                  " END " & vbNewLine &
                  " END " & vbNewLine &
                  " CLOSE CURSORMOVIASIENTO " & vbNewLine &
                  " DEALLOCATE CURSORMOVIASIENTO " & vbNewLine &
                  " SELECT @CONTADOR AS CONTADOR "
            'Movimiento por fecha de cheque.
        ElseIf Tipo = 2 Then
            ' Each distinct FECHAVENCIMIENTO becomes one entry dated with that value. Its header
            ' uses the passed rates and omits TIPO. CURSORDETALLE writes one debit line per
            ' debit-type account and then one credit line per bank account, ordered by TIPO. Each
            ' line is rounded separately, so totals can drift. For example, debits of 100.4 and
            ' 200.4 round to 300, while one bank line of 300.8 rounds to 301. The difference of 1
            ' is then added to the debit column of the last line written. Links are inserted only
            ' after the details, because the detail queries exclude debits that already have a
            ' link row.
            sql = " DECLARE @CODDEBITO NUMERIC(18), @CUENTA NUMERIC(25), @FECHA DATETIME, " & vbNewLine &
             " @IMPORTE NUMERIC(18,5), @NUMBOLETA NUMERIC(18), @TIPO NUMERIC " & vbNewLine &
             " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & vbNewLine &
             " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbNewLine &
             " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbNewLine &
             " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbNewLine &
             " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @FECHACHEQUE DATETIME " & vbNewLine &
             " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine &
             " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine &
             " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbNewLine &
             " SET @CODMONEDAP =  " & codMonedaPrincipal & " " & vbNewLine &
             " SET @COTIZACION1P =  " & cotizacion1 & " " & vbNewLine &
             " SET @COTIZACION2P =  " & cotizacion2 & " " & vbNewLine &
             " SET @CONTADOR = 0 " & vbNewLine &
             " SET @CODANTERIOR = 0 " & vbNewLine &
             " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbNewLine &
             " SELECT  CAST(D.FECHAVENCIMIENTO AS DATETIME) AS ORDENFECHA, " & vbNewLine &
             " CAST(CONVERT(VARCHAR(10),MAX(D.FECHAVENCIMIENTO), 103) AS DATETIME) AS FECHA " & vbNewLine &
             " FROM DEBITOS D " & vbNewLine &
             " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbNewLine &
             " INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND D.CODEMPRESA = @CODEMPRESA " & vbNewLine &
             " AND D.ANULADO = 0 " & vbNewLine &
             " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbNewLine &
             " " & condicionesCheques & " " & vbNewLine &
             " GROUP BY D.FECHAVENCIMIENTO " & vbNewLine &
             " ORDER BY ORDENFECHA " & vbNewLine &
             " OPEN CURSORMOVIASIENTO " & vbNewLine &
             " /*MOVIASIENTO*/ " & vbNewLine &
             " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
             " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
             " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine &
             " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine &
             " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbNewLine &
             " SET @CODMODULO =  " & CodModulo & " " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHACHEQUE, @FECHA " & vbNewLine &
             " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine &
             " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine &
             " SET @CODDETASIENTO = 0 " & vbNewLine &
             " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine &
             " SET @COMENTARIO = 'Cheques del ' + CONVERT(VARCHAR(10),@FECHACHEQUE,103) " & vbNewLine &
             " SET @SUMADEBE = 0 " & vbNewLine &
             " SET @SUMAHABER = 0 " & vbNewLine &
             " SET @DIFERENCIA = 0 " & vbNewLine &
             " /*MOVIASIENTO*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine &
             " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine &
             " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbNewLine &
             " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACHEQUE, @COTIZACION1P, @COTIZACION2P) " & vbNewLine &
             " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine &
             " /*DEBE*/ " & vbNewLine &
             " SELECT 0 AS TIPO, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " & vbNewLine &
             " TD.CODPLANCUENTA AS CUENTADEBE " & vbNewLine &
             " FROM DEBITOS D " & vbNewLine &
             " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbNewLine &
             " INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND D.ANULADO = 0 " & vbNewLine &
             " AND D.CODEMPRESA = @CODEMPRESA " & vbNewLine &
             " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbNewLine &
             " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbNewLine &
             " " & condicionesCheques & " " & vbNewLine &
             " GROUP BY TD.CODPLANCUENTA " & vbNewLine &
             " UNION ALL /*Haber*/ " & vbNewLine &
             " SELECT 1 AS TIPO, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " & vbNewLine &
             " CB.CODPLANCUENTA AS CUENTAHABER " & vbNewLine &
             " FROM DEBITOS D " & vbNewLine &
             " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbNewLine &
             " INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND D.ANULADO = 0 " & vbNewLine &
             " AND D.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbNewLine &
             " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbNewLine &
             " " & condicionesCheques & " " & vbNewLine &
             " GROUP BY CB.CODPLANCUENTA " & vbNewLine &
             " ORDER BY TIPO " & vbNewLine &
             " OPEN CURSORDETALLE " & vbNewLine &
             " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & vbNewLine &
             " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " IF @TIPO = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             " /*MOVIASIENTODET - Debe*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbNewLine &
             " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine &
             " END " & vbNewLine &
             " ELSE " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             " /*MOVIASIENTODET - Haber*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbNewLine &
             " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine &
             " END " & vbNewLine &
             " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & vbNewLine &
             " END " & vbNewLine &
             " CLOSE CURSORDETALLE " & vbNewLine &
             " DEALLOCATE CURSORDETALLE " & vbNewLine &
             " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbNewLine &
             " IF @SUMADEBE > @SUMAHABER " & vbNewLine &
             " BEGIN " & vbNewLine &
             " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine &
             " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
             " END " & vbNewLine &
             " IF @SUMAHABER > @SUMADEBE " & vbNewLine &
             " BEGIN " & vbNewLine &
             " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine &
             " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
             " END " & vbNewLine &
             " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbNewLine &
             " SELECT DISTINCT D.CODDEBITO AS CODDEBITO " & vbNewLine &
             " FROM DEBITOS D " & vbNewLine &
             " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbNewLine &
             " INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND D.ANULADO = 0 " & vbNewLine &
             " AND D.CODEMPRESA = @CODEMPRESA " & vbNewLine &
             " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbNewLine &
             " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbNewLine &
             " " & condicionesCheques & " " & vbNewLine &
             " OPEN CURSORMOVIASIENTOMOVI " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO " & vbNewLine &
             " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & vbNewLine &
             " VALUES(@CODDEBITO, @CODASIENTO) " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO " & vbNewLine &
             " END " & vbNewLine &
             " CLOSE CURSORMOVIASIENTOMOVI " & vbNewLine &
             " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHACHEQUE, @FECHA " & vbNewLine &
             " END " & vbNewLine &
             " CLOSE CURSORMOVIASIENTO " & vbNewLine &
             " DEALLOCATE CURSORMOVIASIENTO " & vbNewLine &
             " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from opening the connection to the commit runs here, so any failure is turned
        ' into the error message and a rollback attempt rather than an exception for the caller.
        Try
            ' Holds the text returned on success. It is only set after the commit has succeeded.
            Dim Resultado As String
            ' ser is a class member; the Finally block below uses it to close the connection on
            ' every path out of this Try.
            ser = New ABD
            ' This empty connection is immediately replaced by the one that ser.Abrir returns.
            cnn = New SqlConnection

            ' BeginTransaction on the next line needs an open connection, so Abrir must return one
            ' already opened.
            cnn = ser.Abrir

            ' Snapshot isolation only works if the database allows it; otherwise the batch fails
            ' and ends in the rollback path. The name "Cheques" is the one passed to Rollback
            ' below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "Cheques")
            ' cmd is a shared class member, so its connection, transaction, text and timeout are
            ' all reset here on each call.
            cmd.Connection = cnn
            ' ADO.NET rejects a command on a connection with a pending local transaction unless
            ' the command is enlisted in that transaction.
            cmd.Transaction = myTrans
            ' This is the whole generated batch, which declares its own variables and cursors. One
            ' execution therefore does all the inserts and the final count.
            cmd.CommandText = sql
            ' The timeout is in seconds, so 300000 allows roughly 83 hours (300000 / 3600) for the
            ' cursor loops to finish.
            cmd.CommandTimeout = 300000
            ' The inserts produce only row counts, so the first result set the reader sees is the
            ' single row from SELECT @CONTADOR at the end of the batch.
            dr = cmd.ExecuteReader

            ' Stays empty only until one of the three branches below assigns it.
            Dim Mensaje As String = ""
            ' This inner Try exists so the reader is always closed, even when reading the count
            ' fails.
            Try
                ' The result of Read is not checked; the batch always ends with exactly one
                ' CONTADOR row.
                dr.Read()
                ' The NUMERIC(18) value converts implicitly to Long. The value is 0 when the
                ' cursor found no rows.
                CantidadComprobantesIntegrados = dr("CONTADOR")
            Catch ex As Exception
                ' Shows the error to the user before rethrowing it, so the outer Catch shows it a
                ' second time and then attempts the rollback.
                MsgBox(ex.ToString)
                ' Rethrowing sends control to the outer Catch, so the transaction is not
                ' committed.
                Throw
            Finally
                ' The reader has to be closed before Commit, because the connection cannot be used
                ' for anything else while a reader is open on it.
                dr.Close()
            End Try

            ' A count of 0 still reaches the commit, but the batch inserted nothing in that case.
            If CantidadComprobantesIntegrados = 0 Then
                ' This message goes back to the caller as a normal result, not as an error.
                Mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a class flag that only controls whether the message
                ' includes the number of entries.
                If Me.detalleDevolucion Then
                    ' For example, a count of 3 produces "Se han Integrado 3 Comprobantes...".
                    Mensaje = "Se han Integrado " & CantidadComprobantesIntegrados & " Comprobantes..."
                Else
                    ' Without the detail flag, the caller gets a fixed text and no number.
                    Mensaje = "Registros Generados..."
                End If
            End If

            ' All headers, lines and link rows become permanent at once here. If anything fails
            ' before this point, none of them are kept.
            myTrans.Commit()

            ' Reached only after a successful commit, so a returned count always matches rows that
            ' were actually saved.
            Resultado = Mensaje
            ' The Finally block still runs after this Return and closes the connection.
            Return Resultado

        Catch ex As Exception
            ' The error is shown here too, so an error that was already shown during the read
            ' appears twice.
            MsgBox(ex.ToString)
            ' The rollback has its own Try because it can fail too, for example when myTrans was
            ' never assigned because Abrir failed, or when the connection is already gone.
            Try
                ' Uses the same name that was given when the transaction began.
                myTrans.Rollback("Cheques")
            Catch ex1 As Exception
                ' Returns early only when a transaction object with a live connection exists;
                ' every other case falls through to the identical message below.
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    ' The text is the same as the general failure message, so callers cannot tell
                    ' a failed rollback from any other error.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' This is the result for every failure path that gets here, whether or not the
            ' rollback succeeded.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after the success return and after either error return, so the connection from
            ' Abrir is released in every case.
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region


#End Region

End Class
End Namespace
