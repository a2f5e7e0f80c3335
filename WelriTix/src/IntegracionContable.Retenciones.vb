Imports System.Data
Imports System.Data.SqlClient
Imports BASE_DE_DATOS.ADO
Imports Funcion.Sentencias
Imports SentFuncionesGenerales.FuncionesGenerales
Imports System.EventArgs
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Integracion de Retencion"
    ''' <summary>
    ''' Posts pending withholding payments from PAGORETENCION as accounting entries. It builds one
    ''' T-SQL batch for the chosen Tipo, runs it inside a single transaction, and turns the count
    ''' the batch returns into a message for the user. Every mode writes headers to MOVIASIENTO and
    ''' debit and credit lines to MOVIASIENTODET, and it links each retention code to its entry in
    ''' MOVIASIENTOMOVI; later runs use that link table to skip retentions already posted. Tipo 1
    ''' makes one entry per retention, Tipo 2 one per emission date and branch, and Tipo 3 one per
    ''' month and branch. The exchange rates are read first because every batch embeds them as
    ''' literals. condicionesRetencion is pasted verbatim right after the company filter in each
    ''' PAGORETENCION query, so it must be empty or start with a connector such as AND.
    ''' </summary>
    Public Function Retenciones(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal condicionesRetencion As String, ByVal Tipo As Byte, ByVal fechaHasta As String) As String
        '@Tipo = 1 ..Normal
        '@Tipo = 2 ..Mensual
        '@Tipo = 3 ..Anual

        Dim cantidad As Long
        dt = New DataTable
        'Moneda y Cotizacion
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Moneda_Cotizacion must return at least one row, because Rows(0) throws otherwise and
        ' that happens before any connection is opened. The sale rate is handled as text here so
        ' that the next lines can reshape it into a form SQL can parse.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Thousands separators are removed first, and then the decimal comma becomes a point, so
        ' "1.234,56" turns into "1234,56" and then "1234.56", which is a valid T-SQL numeric
        ' literal. Reversing the two steps would turn the comma into a point and then delete it
        ' along with the separators.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second sale rate gets the same separator cleanup, because it is embedded into
        ' @COTIZACION2P in exactly the same way.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' The batch starts empty, so a Tipo other than 1, 2 or 3 leaves CommandText blank.
        ' ExecuteReader then throws, and the Catch below turns that into the generic error
        ' message.
        sql = ""
        ' Normal mode. The cursor unions debit rows per retention and comprobante account (COLUMNA
        ' 1) with credit rows against the TIPORETENCION account of PRIORIDAD 1 (COLUMNA 2), each
        ' amount being the sum of IMPORTE times COTIZACION1. Retentions with ESTADO other than 0,
        ' or that already have a MOVIASIENTOMOVI link, are left out. Ordering by date, then
        ' retention, then COLUMNA keeps each retention's rows together with debits before credits,
        ' and the loop depends on that to see where one entry ends.
        If Tipo = 1 Then 'NORMAL
            ' @CODASIENTO and @NUMMOVIMIENTO start at the current maximum and are incremented
            ' before each header. @CODIGO is primed with the first retention so the first row
            ' triggers no balancing. A new retention code balances the previous entry and resets
            ' @PRIMERO, which opens a header, restarts line numbering at 1 and writes the link.
            ' Lines are rounded to whole units. For example, debits of 100 and 200 against a
            ' credit of 301 add 1 to the last debit line. The last entry is balanced after the
            ' loop, and @CONTADOR counts cursor rows, not entries.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & _
            " DECLARE @CODUSUARIO NUMERIC(9) " & _
            " DECLARE @CODSUCURSAL NUMERIC(9) " & _
            " DECLARE @CODASIENTO NUMERIC(25) " & _
            " DECLARE @CODMODULO NUMERIC(9) " & _
            " DECLARE @CODSISTEMAS NUMERIC(9) " & _
            " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & _
            " DECLARE @COTIZACION1P NUMERIC(18,5) " & _
            " DECLARE @COTIZACION2P NUMERIC(18,5) " & _
            " DECLARE @FECHAASIENTO DATETIME " & _
            " DECLARE @CONTADOR NUMERIC(25) " & _
            " DECLARE @CODCENTROCOSTO NUMERIC(9) " & _
            " DECLARE @CANDECIMALESIMPORTE INT " & _
            " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
            " DECLARE @COLUMNA NUMERIC(1), @CODRETENCION NUMERIC(18), @CODRET NUMERIC(18,5), @NUMRETENCION VARCHAR(100) " & _
            " DECLARE @FECHARETEN VARCHAR(10), @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
            " DECLARE @CODSUCURSALRETEN NUMERIC(9), @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(18,5) " & _
            " DECLARE @PRIMERO NUMERIC(1) " & _
            " DECLARE @CODIGO NUMERIC(18), @ORDENFECHA DATETIME " & _
            " DECLARE @CODDETASIENTO NUMERIC(18) " & _
            " DECLARE @COMENTARIOD VARCHAR(80) " & _
            " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
            " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & _
            " SET @CONTADOR = 0 " & _
            " SET @CODEMPRESA =   " & codEmpresa & "   " & _
            " SET @CODUSUARIO =   " & codUsuario & "   " & _
            " SET @CODCENTROCOSTO =  (SELECT CODCENTRO FROM CENTROCOSTO WHERE PRIORIDAD = 1) " & _
            " SET @CODMONEDAPRINCIPAL =  " & codMonedaPrincipal & "   " & _
            " SET  @COTIZACION1P = " & cotizacion1 & " " & _
            " SET @COTIZACION2P =  " & cotizacion2 & " " & _
            " DECLARE CURSORRETENCION CURSOR STATIC FOR " & _
            " /* DEBE...*/ " & _
            " SELECT 1 AS COLUMNA, MAX(PR.CODRETEN) AS CODRETENCION, " & _
            " RTRIM(MAX(PR.NUMRETEN)) AS NUMRETENCION, CONVERT(VARCHAR(10),MAX(PR.FECHAEMISION),103) AS FECHARETEN,  " & _
            "   MAX(PR.CODMONEDA) AS CODMONEDA, MAX(PR.COTIZACION1)AS COTIZACION1, MAX(PR.COTIZACION2)AS COTIZACION2,  " & _
            "   MAX(S.CODSUCURSAL) AS CODSUCURSALRETEN,  " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " TC.CODPLANCUENTA AS CODPLANCUENTA, " & _
            " CAST(MAX(PR.FECHAEMISION) AS DATETIME) AS ORDENFECHA " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON " & _
            " PR.CODCOMPROBANTE = TC.CODCOMPROBANTE  " & _
            " WHERE PR.CODEMPRESA = @CODEMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL   " & _
            " AND PR.ESTADO = 0  " & _
            " GROUP BY PR.CODRETEN, TC.CODPLANCUENTA   " & _
            " HAVING (SELECT COUNT(M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = PR.CODRETEN) = 0   " & _
            " UNION ALL " & _
            " /* HABER....*/ " & _
            " SELECT 2 AS COLUMNA, MAX(PR.CODRETEN) AS CODRETENCION, " & _
            " RTRIM(MAX(PR.NUMRETEN)) AS NUMRETENCION, CONVERT(VARCHAR(10),MAX(PR.FECHAEMISION),103) AS FECHARETEN,  " & _
            "   MAX(PR.CODMONEDA) AS CODMONEDA, MAX(PR.COTIZACION1)AS COTIZACION1, MAX(PR.COTIZACION2)AS COTIZACION2,  " & _
            "   MAX(S.CODSUCURSAL) AS CODSUCURSALRETEN,  " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " (SELECT CODPLANCUENTA FROM TIPORETENCION WHERE PRIORIDAD = 1) AS CODPLANCUENTA, " & _
            " CAST(MAX(PR.FECHAEMISION) AS DATETIME) AS ORDENFECHA " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON " & _
            " PR.CODCOMPROBANTE = TC.CODCOMPROBANTE  " & _
            " WHERE PR.CODEMPRESA = @CODEMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL   " & _
            " AND PR.ESTADO = 0  " & _
            " GROUP BY PR.CODRETEN, CODPLANCUENTA   " & _
            " HAVING (SELECT COUNT(M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = PR.CODRETEN) = 0   " & _
            " ORDER BY ORDENFECHA, CODRETENCION, NUMRETENCION, COLUMNA, CODPLANCUENTA " & _
            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & _
            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & _
            " SET @CODMODULO =  " & CodModulo & " " & _
            " OPEN CURSORRETENCION " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @COLUMNA, @CODRETENCION, @NUMRETENCION, @FECHARETEN, @CODMONEDA, " & _
            " @COTIZACION1, @COTIZACION2, @CODSUCURSALRETEN, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & _
            " SET @PRIMERO = 0 " & _
            " SET @CODIGO = @CODRETENCION " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " IF @CODIGO <> @CODRETENCION " & _
            " BEGIN " & _
            " SET @PRIMERO = 0 " & _
            " IF @SUMADEBE > @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
            " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
            " END " & _
            " IF @SUMADEBE < @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
            " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
            " END " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " END " & _
            " IF @PRIMERO = 0 " & _
            " BEGIN " & _
            " SET @CODASIENTO = @CODASIENTO + 1 " & _
            " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
            " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
            " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & _
            " VALUES(@CODASIENTO, @CODSUCURSALRETEN, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
            " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHARETEN, @COTIZACION1P, @COTIZACION2P, NULL) " & _
            " SET @CODDETASIENTO = 1 " & _
            " SET @COMENTARIOD = 'Retención Nº ' + CONVERT(VARCHAR(30),@NUMRETENCION) /*+ ' Fecha Emisión ' +  @FECHARETEN*/ " & _
            " /*MOVIASIENTOMOVI*/ " & _
            " INSERT INTO MOVIASIENTOMOVI(CODRETENCION, CODASIENTO) " & _
            " VALUES(@CODRETENCION, @CODASIENTO) " & _
            " SET @CODIGO = @CODRETENCION " & _
            " END " & _
            " IF @COLUMNA = 1 " & _
            " BEGIN " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
            " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
            " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " END " & _
            " ELSE " & _
            " BEGIN " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & _
            " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
            " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " END " & _
            " SET @PRIMERO = @PRIMERO + 1 " & _
            " SET @CONTADOR = @CONTADOR + 1 " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @COLUMNA, @CODRETENCION, @NUMRETENCION, @FECHARETEN, @CODMONEDA, " & _
            " @COTIZACION1, @COTIZACION2, @CODSUCURSALRETEN, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & _
            " END " & _
            " CLOSE CURSORRETENCION " & _
            " DEALLOCATE CURSORRETENCION " & _
            " SET @PRIMERO = 0 " & _
            " IF @SUMADEBE > @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
            " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
            " END " & _
            " IF @SUMADEBE < @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
            " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
            " END " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 2 Then 'MENSUAL
            ' Groups by the exact emission date and branch, so each distinct date per branch
            ' becomes one entry dated that day. The outer cursor is STATIC, so links inserted
            ' during the loop do not change its rows. The inner cursor gathers the still-unlinked
            ' retention codes for that date and branch into @TABLA and links them to the entry. A
            ' table variable is not re-created when the loop passes its DECLARE again, so the
            ' DELETE is what empties it for each entry. Only positive sums become lines, the
            ' header is kept even if none qualify, and @CONTADOR counts entries.
            sql = " DECLARE @CODRETENCION NUMERIC(18),@NUMRETENCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
            " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
            " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHARETEN DATETIME " & _
            " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
            " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
            " DECLARE @CENTROCOSTO NUMERIC(18) " & _
            " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
            " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
            " DECLARE @CODASIENTO NUMERIC(18), @CODASIENTOPRIMERO NUMERIC(18) " & _
            " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
            " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
            " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
            " DECLARE @CODSISTEMAS NUMERIC(18) " & _
            " DECLARE @CODMODULO NUMERIC(18) " & _
            " DECLARE @CODDETASIENTO NUMERIC(18) " & _
            " DECLARE @CUENTA NUMERIC(18) " & _
            " DECLARE @IMPORTE NUMERIC(18,5) " & _
            " DECLARE @CONTADOR NUMERIC(18) " & _
            " DECLARE @ORDEN INT, @MES INT, @ULTIMODIA INT, @FECHAASIENTO VARCHAR(10), @NUMSUCURSAL VARCHAR(80), @DESSUCURSAL VARCHAR(80) " & _
            " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
            " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT, @ANO INT  " & _
            " SET @CONTADOR = 0 " & _
            " SET @EMPRESA =   " & codEmpresa & "   " & _
            " SET @USUARIO =   " & codUsuario & "   " & _
            " SET @CENTROCOSTO =  (SELECT CODCENTRO FROM CENTROCOSTO WHERE PRIORIDAD = 1)   " & _
            " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "   " & _
            " SET @COTIZACION1P =  " & cotizacion1 & "   " & _
            " SET @COTIZACION2P =  " & cotizacion2 & "  " & _
            " SET @ANO = YEAR(CAST(@FECHAHASTA AS DATETIME)) " & _
            " DECLARE CURSORRETENCION CURSOR STATIC FOR " & _
            " SELECT S.CODSUCURSAL AS CODSUCURSAL, " & _
            " CAST(MAX(PR.FECHAEMISION) AS DATETIME) AS FECHARETEN, " & _
            " MONTH(PR.FECHAEMISION) AS MES, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE  PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND ISNULL((SELECT (M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = (PR.CODRETEN)),0) = 0 " & _
            " AND TC.CODPLANCUENTA IS NOT NULL AND PR.ESTADO = 0 " & _
            " GROUP BY PR.FECHAEMISION, S.CODSUCURSAL " & _
            " ORDER BY FECHARETEN, NUMSUCURSAL   " & _
            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
            " SET @CODASIENTOPRIMERO = @CODASIENTO " & _
            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & _
            " SET @CODMODULO =  " & CodModulo & "  " & _
            " OPEN CURSORRETENCION " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @CODSUCURSAL, @FECHARETEN, @MES, @NUMSUCURSAL, @DESSUCURSAL " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " SET @CONTADOR = @CONTADOR + 1 " & _
            " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHARETEN),YEAR(@FECHARETEN)) " & _
            " SET @FECHAASIENTO = CONVERT(VARCHAR(10),@FECHARETEN,103) " & _
            " /*MOVIASIENTO*/ " & _
            " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
            " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
            " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
            " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAASIENTO,@COTIZACION1P,@COTIZACION2P) " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " SET @CODDETASIENTO = 0 " & _
            " SET @COMENTARIOD = 'Retenciones del ' + CONVERT(VARCHAR(10),@FECHARETEN,103) + ' - ' + @DESSUCURSAL " & _
            " SET @COMENTARIOH = 'Retenciones del ' + CONVERT(VARCHAR(10),@FECHARETEN,103) + ' - ' + @DESSUCURSAL  " & _
            " DECLARE @TABLA TABLE (CODRETENCION NUMERIC(18)) " & _
            " DELETE FROM @TABLA " & _
            " /*MOVIASIENTOMOVI*/  " & _
            " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
            " SELECT DISTINCT PR.CODRETEN AS CODRETENCION " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE  PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND ISNULL((SELECT (M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = (PR.CODRETEN)),0) = 0 " & _
            " AND TC.CODPLANCUENTA IS NOT NULL AND PR.ESTADO = 0 " & _
            " AND PR.FECHAEMISION = @FECHARETEN " & _
            " AND S.CODSUCURSAL= @CODSUCURSAL  " & _
            " OPEN CURSORMOVIASIENTOMOVI " & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODRETENCION " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " /*TABLA*/ " & _
            " INSERT INTO @TABLA(CODRETENCION) " & _
            " VALUES(@CODRETENCION) " & _
            " /*MOVIASIENTOMOVI*/ " & _
            " INSERT INTO MOVIASIENTOMOVI(CODRETENCION, CODASIENTO) " & _
            " VALUES(@CODRETENCION, @CODASIENTO) " & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODRETENCION " & _
            " END " & _
            " CLOSE CURSORMOVIASIENTOMOVI " & _
            " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
            " /*Debe*/ " & _
            " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
            " SELECT 1 AS ORDEN, TC.CODPLANCUENTA AS CUENTA, " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND PR.CODRETEN IN(SELECT CODRETENCION FROM @TABLA) " & _
            " AND PR.ESTADO = 0 " & _
            " GROUP BY PR.FECHAEMISION, S.CODSUCURSAL, TC.CODPLANCUENTA " & _
            " UNION ALL  " & _
            " SELECT 2 AS ORDEN, (SELECT CODPLANCUENTA FROM TIPORETENCION WHERE PRIORIDAD = 1) AS CUENTA, " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND PR.CODRETEN IN(SELECT CODRETENCION FROM @TABLA) " & _
            " AND PR.ESTADO = 0 " & _
            " GROUP BY PR.FECHAEMISION, S.CODSUCURSAL, CODPLANCUENTA " & _
            " ORDER BY ORDEN " & _
            " OPEN CURSORDETALLE " & _
            " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSAL " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " IF @ORDEN = 1 " & _
            " BEGIN " & _
            " IF @IMPORTE > 0 " & _
            " BEGIN " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " /*MoviAsientoDet Debe */ " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
            " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
            " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
            " END " & _
            " /*IF @IMPORTE <=0 */ " & _
            " /*BEGIN */ " & _
            " /*ELIMINA LOS MOVIMIENTOS INSERTADOS  */  " & _
            " /*DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO */ " & _
            " /*DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO */ " & _
            " /*End */ " & _
            " END " & _
            " ELSE " & _
            " BEGIN " & _
            " IF @IMPORTE > 0 " & _
            " BEGIN " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " /*MoviAsientoDet Haber */ " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH + @NUMSUCURSAL,0, ROUND(@IMPORTE,0)) " & _
            " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
            " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
            " END " & _
            " /*IF @IMPORTE <=0 */ " & _
            " /*BEGIN */ " & _
            " /*ELIMINA LOS MOVIMIENTOS INSERTADOS  */  " & _
            " /*DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO */ " & _
            " /*DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO */ " & _
            " /* End */ " & _
            " END " & _
            " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSAL " & _
            " END " & _
            " CLOSE CURSORDETALLE " & _
            " DEALLOCATE CURSORDETALLE " & _
            " IF @SUMADEBE > @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
            " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
            " END " & _
            " IF @SUMADEBE < @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
            " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
            " END " & _
            " /*DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO AND CODASIENTO NOT IN (SELECT CODASIENTO FROM MOVIASIENTODET) */ " & _
            " /*DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO AND CODASIENTO NOT IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI) */ " & _
            " /*DELETE FROM MOVIASIENTO WHERE CODASIENTO = @CODASIENTO AND CODASIENTO NOT IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI) " & _
            " AND CODASIENTO NOT IN (SELECT CODASIENTO FROM MOVIASIENTODET) */ " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " SET @CODASIENTO = @CODASIENTO + 1 " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @CODSUCURSAL, @FECHARETEN, @MES, @NUMSUCURSAL, @DESSUCURSAL  " & _
            " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
            " END " & _
            " CLOSE CURSORRETENCION " & _
            " DEALLOCATE CURSORRETENCION " & _
            " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 3 Then 'ANUAL
            ' Groups by year, month and branch, giving one entry per branch per month;
            ' MAX(FECHAEMISION) only supplies that month and year. The entry date is built as
            ' day/month/year text, with no zero padding, from the day number DBO.FNULTIMODIAMES
            ' returns. The inner cursor matches on month, year and branch, and the detail sums
            ' group only by branch and account, relying on @TABLA to hold just that month's codes.
            ' The comments use DATENAME(MONTH), whose text follows the session language. Balancing
            ' and counting work as in the Tipo 2 batch.
            sql = " DECLARE @CODRETENCION NUMERIC(18),@NUMRETENCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
            " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
            " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHARETEN DATETIME " & _
            " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
            " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
            " DECLARE @CENTROCOSTO NUMERIC(18) " & _
            " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
            " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
            " DECLARE @CODASIENTO NUMERIC(18) " & _
            " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
            " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
            " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
            " DECLARE @CODSISTEMAS NUMERIC(18) " & _
            " DECLARE @CODMODULO NUMERIC(18) " & _
            " DECLARE @CODDETASIENTO NUMERIC(18) " & _
            " DECLARE @CUENTA NUMERIC(18) " & _
            " DECLARE @IMPORTE NUMERIC(18,5) " & _
            " DECLARE @CONTADOR NUMERIC(18) " & _
            " DECLARE @ORDEN INT, @MES INT, @ULTIMODIA INT, @FECHAASIENTO VARCHAR(10), @NUMSUCURSAL VARCHAR(80), @DESSUCURSAL VARCHAR(80) " & _
            " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
            " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT, @ANO INT " & _
            " SET @CONTADOR = 0 " & _
            " SET @EMPRESA =   " & codEmpresa & "   " & _
            " SET @USUARIO =   " & codUsuario & "   " & _
            " SET @CENTROCOSTO = (SELECT CODCENTRO FROM CENTROCOSTO WHERE PRIORIDAD = 1)    " & _
            " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "   " & _
            " SET @COTIZACION1P =  " & cotizacion1 & "   " & _
            " SET @COTIZACION2P =  " & cotizacion2 & "  " & _
            " SET @ANO = YEAR(CAST(@FECHAHASTA AS DATETIME)) " & _
            " DECLARE CURSORRETENCION CURSOR STATIC FOR " & _
            " SELECT S.CODSUCURSAL AS CODSUCURSAL, " & _
            " CAST(MAX(PR.FECHAEMISION) AS DATETIME) AS FECHARETEN, " & _
            " MONTH(PR.FECHAEMISION) AS MES, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL " & _
            " FROM PAGORETENCION PR   " & _
            " INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE  PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND ISNULL((SELECT (M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = (PR.CODRETEN)),0) = 0 " & _
            " AND TC.CODPLANCUENTA IS NOT NULL AND PR.ESTADO = 0 " & _
            " GROUP BY YEAR(PR.FECHAEMISION), MONTH(PR.FECHAEMISION), S.CODSUCURSAL " & _
            " ORDER BY FECHARETEN, NUMSUCURSAL   " & _
            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & _
            " SET @CODMODULO =  " & CodModulo & "   " & _
            " OPEN CURSORRETENCION " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @CODSUCURSAL, @FECHARETEN, @MES, @NUMSUCURSAL, @DESSUCURSAL " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " SET @CONTADOR = @CONTADOR + 1 " & _
            " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHARETEN),YEAR(@FECHARETEN)) " & _
            " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHARETEN)) + '/' + CONVERT(VARCHAR, YEAR(@FECHARETEN)) " & _
            " /*MOVIASIENTO*/ " & _
            " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
            " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
            " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
            " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAASIENTO,@COTIZACION1P,@COTIZACION2P) " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " SET @CODDETASIENTO = 0 " & _
            " SET @COMENTARIOD = 'Retenciones de ' + DATENAME(MONTH, @FECHARETEN) + ' - ' + @DESSUCURSAL " & _
            " SET @COMENTARIOH = 'Retenciones de ' + DATENAME(MONTH, @FECHARETEN) + ' - ' + @DESSUCURSAL  " & _
            " DECLARE @TABLA TABLE (CODRETENCION NUMERIC(18)) " & _
            " DELETE FROM @TABLA " & _
            " /*MOVIASIENTOMOVI*/  " & _
            " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
            " SELECT DISTINCT PR.CODRETEN AS CODRETENCION " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE  PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND ISNULL((SELECT (M.CODRETENCION) FROM MOVIASIENTOMOVI M WHERE M.CODRETENCION = (PR.CODRETEN)),0) = 0 " & _
            " AND TC.CODPLANCUENTA IS NOT NULL AND PR.ESTADO = 0 " & _
            " AND MONTH(PR.FECHAEMISION) = @MES " & _
            " AND YEAR(PR.FECHAEMISION) = YEAR(@FECHARETEN) AND S.CODSUCURSAL = @CODSUCURSAL  " & _
            " OPEN CURSORMOVIASIENTOMOVI " & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODRETENCION " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " /*TABLA*/ " & _
            " INSERT INTO @TABLA(CODRETENCION) " & _
            " VALUES(@CODRETENCION) " & _
            " /*MOVIASIENTOMOVI*/ " & _
            " INSERT INTO MOVIASIENTOMOVI(CODRETENCION, CODASIENTO) " & _
            " VALUES(@CODRETENCION, @CODASIENTO) " & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODRETENCION " & _
            " END " & _
            " CLOSE CURSORMOVIASIENTOMOVI " & _
            " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
            " /*Debe*/ " & _
            " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
            " /* DEBE...  */" & _
            " SELECT 1 AS ORDEN, TC.CODPLANCUENTA AS CUENTA, " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND PR.CODRETEN IN(SELECT CODRETENCION FROM @TABLA) " & _
            " AND PR.ESTADO = 0 " & _
            " GROUP BY S.CODSUCURSAL, TC.CODPLANCUENTA " & _
            " UNION ALL " & _
            " /*HABER ...*/ " & _
            " SELECT 2 AS ORDEN, (SELECT CODPLANCUENTA FROM TIPORETENCION WHERE PRIORIDAD = 1) AS CUENTA, " & _
            " SUM(PR.IMPORTE * PR.COTIZACION1) AS IMPORTE, " & _
            " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL " & _
            " FROM PAGORETENCION PR  " & _
            " INNER JOIN SUCURSAL S ON " & _
            " PR.CODSUCURSAL = S.CODSUCURSAL " & _
            " INNER JOIN TIPOCOMPROBANTE TC ON PR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            " WHERE PR.CODEMPRESA = @EMPRESA " & _
            " " & condicionesRetencion & " " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND PR.CODRETEN IN(SELECT CODRETENCION FROM @TABLA) " & _
            " AND PR.ESTADO = 0 " & _
            " GROUP BY S.CODSUCURSAL, CODPLANCUENTA " & _
            " ORDER BY ORDEN " & _
            " OPEN CURSORDETALLE " & _
            " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSAL " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " IF @ORDEN = 1 " & _
            " BEGIN " & _
            " IF @IMPORTE > 0 " & _
            " BEGIN " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " /*MoviAsientoDet Debe */ " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
            " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
            " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
            " END " & _
            " END " & _
            " ELSE " & _
            " BEGIN " & _
            " IF @IMPORTE > 0 " & _
            " BEGIN " & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
            " /*MoviAsientoDet Haber */ " & _
            " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
            " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH + @NUMSUCURSAL,0, ROUND(@IMPORTE,0)) " & _
            " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
            " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
            " END " & _
            " END " & _
            " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSAL " & _
            " END " & _
            " CLOSE CURSORDETALLE " & _
            " DEALLOCATE CURSORDETALLE " & _
            " IF @SUMADEBE > @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
            " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
            " END " & _
            " IF @SUMADEBE < @SUMAHABER " & _
            " BEGIN " & _
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
            " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
            " END " & _
            " SET @SUMADEBE = 0 " & _
            " SET @SUMAHABER = 0 " & _
            " SET @DIFERENCIA = 0 " & _
            " SET @CODASIENTO = @CODASIENTO + 1 " & _
            " FETCH NEXT FROM CURSORRETENCION INTO @CODSUCURSAL, @FECHARETEN, @MES, @NUMSUCURSAL, @DESSUCURSAL  " & _
            " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
            " END " & _
            " CLOSE CURSORRETENCION " & _
            " DEALLOCATE CURSORRETENCION " & _
            " SELECT @CONTADOR AS CONTADOR "
        End If
        ' Any failure from opening the connection through the commit lands in the Catch below.
        ' That Catch rolls back and returns a message string instead of rethrowing, so errors
        ' inside this block reach the caller as text.
        Try
            ' ser, cnn, myTrans, cmd and dr are class-level members shared by every call on this
            ' instance, so two calls to this method on the same object must not overlap.
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            ' The whole batch (headers, links, detail lines and balancing updates) runs inside
            ' this one transaction, so a failure part-way leaves none of the new entries behind
            ' after the rollback. The name is reused for the rollback.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionRetencion")
            cmd.Connection = cnn
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command carries that transaction, so this assignment is required before
            ' execution.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The command object is shared, so parameters left over from earlier use are cleared
            ' first; adding @FECHAHASTA a second time would otherwise send a duplicate parameter
            ' name.
            cmd.Parameters.Clear()
            ' @FECHAHASTA is the only bound parameter. The Tipo 2 and Tipo 3 batches cast it to
            ' DATETIME for @ANO, and the Tipo 1 batch does not reference it. A Nothing value is
            ' sent as an empty string, because a parameter whose value is left null counts as not
            ' supplied and the command would fail. An empty string casts to the SQL Server base
            ' date rather than raising an error.
            cmd.Parameters.AddWithValue("@FECHAHASTA", If(fechaHasta, ""))
            ' CommandTimeout is measured in seconds, so this value lets a long run over many
            ' retentions finish without the client cancelling it.
            cmd.CommandTimeout = 300000
            ' Inserts, updates and cursor statements produce only row counts, so the first result
            ' set the reader sees is the closing SELECT @CONTADOR. That SELECT is reached only
            ' after all the posting work in the batch has run.
            dr = cmd.ExecuteReader
            Dim MsgContador As String = ""
            Try
                ' The Read result is not tested. If no row came back, the next line throws, and
                ' the exception is rethrown to the outer Catch, which rolls back.
                dr.Read()
                ' CONTADOR arrives as a SQL NUMERIC and is converted to Long on assignment. It is
                ' the number of cursor rows in Tipo 1 and the number of entries in Tipo 2 and Tipo
                ' 3.
                cantidad = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed in every case, because SqlClient will not run anything else
                ' on the connection, including the commit or rollback, while a reader is still
                ' open on it.
                dr.Close()
            End Try
            ' Zero means no retention passed the filters. The transaction is still committed
            ' below, which writes nothing, since no cursor row led to an insert.
            If cantidad = 0 Then
                MsgContador = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion decides whether the message shows the count. With Tipo 1 that
                ' number is detail rows, not retentions.
                If Me.detalleDevolucion Then
                    MsgContador = "Se han Integrado " & cantidad & " Comprobantes..."
                Else
                    MsgContador = "Registros Generados..."
                End If
            End If
            ' The commit happens only after the count has been read and the reader closed, so any
            ' failure before this point still leaves the transaction open for the rollback in the
            ' Catch.
            myTrans.Commit()
            Return MsgContador

        Catch ex As Exception
            ' The full exception text is shown in a blocking message box before the rollback is
            ' tried, so the user sees the SQL or connection error itself rather than only the
            ' generic text returned below.
            MsgBox(ex.ToString)
            Try
                ' The rollback uses the transaction name given at BeginTransaction. It throws if
                ' myTrans was never created or has already finished, and the inner Catch absorbs
                ' that so the method can still return a message.
                myTrans.Rollback("IntegracionRetencion")
            Catch ex2 As Exception
                ' This branch and the fall-through after the inner Try return the same text, so
                ' the outcome of the rollback does not change what the caller receives.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' This is reached after a successful rollback or a failed one, and the caller gets the
            ' same message either way; details appear only in the message box shown above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The shared command is left without parameters for whatever uses it next. This runs
            ' after either Return has already set the function's value.
            If cmd IsNot Nothing Then cmd.Parameters.Clear()
            ' The connection is handed to Cerrar on success and on failure alike, after the
            ' transaction has been committed or rolled back.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
End Namespace
