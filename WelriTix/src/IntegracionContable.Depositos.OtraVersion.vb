#Region "Imports"

Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports SentAuditoria.Auditoria
Imports GarnoVio.LibroVentas
Imports SentParametros.Parametros
Imports SentLibroCompra.LibroCompras

#End Region

Namespace WelriTix
    Partial Public Class IntegracionContable

#Region "Atributos"

#End Region

#Region "Metodos Privados"

#End Region

#Region "Metodos Publicos"

        ''' <summary>
        ''' Builds one T-SQL batch that creates entries for pending bank credits entirely on the
        ''' server and reports how many entries it created. Tipo 1 makes one entry per credit and
        ''' Tipo 2 makes one entry per credit date. The batch runs in a single ReadCommitted
        ''' transaction, so either all entries with their detail lines and MOVIASIENTOMOVI links are
        ''' written or none are.
        ''' </summary>
        Public Function Depositos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, _
                            ByVal condicionesDepositos As String, ByVal Tipo As Byte) As String
            'OBTENER COTIZACION Y PONERLE PUNTO
            dt = New DataTable
            ' Fetches today's rates and converts them from 1.234,56 style to 1234.56 so they can
            ' be embedded as numeric literals. They become @COTIZACION1P and @COTIZACION2P in
            ' every header the batch writes.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' sql stays empty when Tipo is neither 1 nor 2. ExecuteReader then fails with no
            ' command text, and the Catch returns the error message.
            sql = ""

            ' Both batches round each detail line to whole units with ROUND(x,0), then put the gap
            ' between an entry's rounded debit and credit totals onto its last detail line. For
            ' example, in the per-date batch, debit lines of 100.4 and 200.4 round to 100 and 200,
            ' and a credit line of 300.8 rounds to 301. @SUMAHABER then exceeds @SUMADEBE by 1, so
            ' the last line (a credit line, since debits are ordered first) gets IMPORTEDEBE + 1,
            ' and both totals become 301.
            If Tipo = 1 Then
                ' Per-credit batch. The ids start at the current maximums (0 on an empty table)
                ' and are raised before each header, so with a maximum of 800 the first entry is
                ' 801. @CODANTERIOR starts at 0 so the first fetched credit always opens an entry,
                ' and @CONTADOR counts the entries for the final SELECT. The cursor is STATIC, so
                ' it reads a copy made at OPEN, and the link rows inserted inside the loop do not
                ' change which credits it returns.
                sql = " DECLARE @CODCREDITO NUMERIC(18), @CUENTADEBE NUMERIC(25), @CUENTAHABER NUMERIC(25), @FECHA DATETIME, " & vbCrLf & _
                " @IMPORTE NUMERIC(18,5), @NUMDEPOSITO NUMERIC(18) " & vbCrLf & _
            " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & vbCrLf & _
            " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbCrLf & _
            " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbCrLf & _
            " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbCrLf & _
            " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
            " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
            " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
            " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
            " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
            " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
            " SET @CONTADOR = 0 " & vbCrLf & _
            " SET @CODANTERIOR = 0 " & vbCrLf & _
            " /*MOVIASIENTO*/ " & vbCrLf & _
            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
            " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
            " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
            " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
            " /*CREDITOS*/ " & vbCrLf
                ' One row per credit. The amount is (IMPORTE + EFECTIVO) times the credit's
                ' COTIZACION1; for example, 1000 and 200 at rate 7 give 8400. The credit account
                ' is the cash box account when CODEGRESO is set, otherwise the credit type
                ' account, and the subquery drops credits whose chosen account is null.
                ' condicionesDepositos must be empty or start with AND. When a new CODCREDITO
                ' arrives, the loop writes the header and its link row, then a debit line on the
                ' bank account and a credit line on the other account.
                sql = sql & " SELECT MAX(C.CODCREDITO) AS CODCREDITO, " & vbCrLf & _
                " SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & vbCrLf & _
                " MAX(CB.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
                " CASE ISNULL(MAX(C.CODEGRESO),0) WHEN 0 THEN MAX(TC.CODPLANCUENTA) ELSE MAX(CA.CODPLANCUENTA) END AS CUENTAHABER, " & vbCrLf & _
                " MAX(C.NUMDEPOSITO) AS NUMDEPOSITO, " & vbCrLf & _
                " CAST(MAX(C.FECHA) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                " FROM CREDITOS C " & vbCrLf & _
                " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & vbCrLf & _
                " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND (select CASE ISNULL(c.codegreso, 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end from CREDITOS cre " & vbCrLf & _
                " where cre.CODCREDITO = c.CODCREDITO ) IS not NULL " & vbCrLf & _
                " AND C.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                " " & condicionesDepositos & " " & vbCrLf & _
                " GROUP BY C.CODCREDITO " & vbCrLf & _
                " ORDER BY ORDENFECHA, NUMDEPOSITO " & vbCrLf & _
                " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODCREDITO, @IMPORTE, @CUENTADEBE, @CUENTAHABER, @NUMDEPOSITO, @FECHA " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " IF  @CODANTERIOR <> @CODCREDITO " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                " SET @CODDETASIENTO = 0 " & vbCrLf & _
                " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                " SET @COMENTARIO = 'Depósito Nº: ' + RTRIM(@NUMDEPOSITO) " & vbCrLf & _
                " SET @CODANTERIOR = @CODCREDITO " & vbCrLf & _
                " SET @SUMADEBE = 0 " & vbCrLf & _
                " SET @SUMAHABER = 0 " & vbCrLf & _
                " SET @DIFERENCIA = 0 " & vbCrLf & _
                " /*MOVIASIENTO*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & vbCrLf & _
                " VALUES (@CODCREDITO, @CODASIENTO) " & vbCrLf & _
                " END " & vbCrLf & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                " /*MOVIASIENTODET - Debe*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                " /*MOVIASIENTODET - Haber*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbCrLf & _
                " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODCREDITO, @IMPORTE, @CUENTADEBE, @CUENTAHABER, @NUMDEPOSITO, @FECHA " & vbCrLf & _
                " IF  @CODANTERIOR <> @CODCREDITO " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbCrLf & _
                " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
                " END " & vbCrLf & _
                " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
                " END " & vbCrLf & _
                " END " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                " SELECT @CONTADOR AS CONTADOR "

            ElseIf Tipo = 2 Then
                ' Per-date batch. The outer STATIC cursor returns one row per distinct C.FECHA.
                ' ORDENFECHA keeps the stored value and dates the header; FECHA is that day passed
                ' through style 103, which drops any time part, and filters the inner cursors. For
                ' each row the batch writes a header, then runs a detail cursor with debit rows
                ' summed per bank account and credit rows summed per credit type or cash box
                ' account, with ORDER BY TIPO writing all debits first. It then balances the entry
                ' and inserts one link row per credit of that date. Inner cursors are deallocated
                ' each iteration so their names can be declared again.
                sql = " DECLARE @CODCREDITO NUMERIC(18), @CUENTA NUMERIC(25), @FECHA DATETIME, " & vbCrLf & _
      " @IMPORTE NUMERIC(18,5), @NUMDEPOSITO NUMERIC(18), @TIPO NUMERIC " & vbCrLf & _
      " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & vbCrLf & _
      " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbCrLf & _
      " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbCrLf & _
      " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbCrLf & _
      " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @FECHADEPOSITO DATETIME " & vbCrLf & _
      " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
      " SET @CODUSUARIO =  " & codUsuario & " " & vbCrLf & _
      " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
      " SET @CODMONEDAP =  " & codMonedaPrincipal & " " & vbCrLf & _
      " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf & _
      " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
      " SET @CONTADOR = 0 " & vbCrLf & _
      " SET @CODANTERIOR = 0 " & vbCrLf & _
                " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
                " SELECT CAST(C.FECHA AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
                " CAST(CONVERT(VARCHAR(10),MAX(C.FECHA), 103) AS DATETIME) AS FECHA " & vbCrLf & _
                " FROM CREDITOS C " & vbCrLf & _
                " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & vbCrLf & _
                " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND (select CASE ISNULL(c.codegreso, 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end from CREDITOS cre " & vbCrLf & _
                " where cre.CODCREDITO = c.CODCREDITO ) IS not NULL " & vbCrLf & _
                " AND C.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                " " & condicionesDepositos & " " & vbCrLf & _
                " GROUP BY C.FECHA " & vbCrLf & _
                " ORDER BY ORDENFECHA " & vbCrLf & _
                " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                " /*MOVIASIENTO*/ " & vbCrLf & _
                " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHADEPOSITO, @FECHA " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                " SET @CODDETASIENTO = 0 " & vbCrLf & _
                " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                " SET @COMENTARIO = 'Depósitos del ' + CONVERT(VARCHAR(10),@FECHADEPOSITO,103) " & vbCrLf & _
                " SET @SUMADEBE = 0 " & vbCrLf & _
                " SET @SUMAHABER = 0 " & vbCrLf & _
                " SET @DIFERENCIA = 0 " & vbCrLf & _
                " /*MOVIASIENTO*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHADEPOSITO, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                " /*DEBE*/ " & vbCrLf & _
                " SELECT 0 AS TIPO, SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & vbCrLf & _
                " (CB.CODPLANCUENTA) AS CUENTADEBE " & vbCrLf & _
                " FROM CREDITOS C " & vbCrLf & _
                " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & vbCrLf & _
                " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND (select CASE ISNULL(c.codegreso, 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end from CREDITOS cre " & vbCrLf & _
                " where cre.CODCREDITO = c.CODCREDITO ) IS not NULL " & vbCrLf & _
                " AND C.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                " " & condicionesDepositos & " " & vbCrLf & _
                " GROUP BY CB.CODPLANCUENTA " & vbCrLf & _
                " UNION ALL /*Haber*/ " & vbCrLf & _
                " SELECT 1 AS TIPO, SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & vbCrLf & _
                " CASE ISNULL(MAX(c.codegreso), 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end AS CUENTAHABER " & vbCrLf & _
                " FROM CREDITOS C " & vbCrLf & _
                " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & vbCrLf & _
                " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND (select CASE ISNULL(c.codegreso, 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end from CREDITOS cre " & vbCrLf & _
                " where cre.CODCREDITO = c.CODCREDITO ) IS not NULL " & vbCrLf & _
                " AND C.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                " " & condicionesDepositos & " " & vbCrLf & _
                " GROUP BY TC.CODPLANCUENTA, CA.CODPLANCUENTA " & vbCrLf & _
                " ORDER BY TIPO " & vbCrLf & _
                " OPEN CURSORDETALLE " & vbCrLf & _
                " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " IF @TIPO = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                " /*MOVIASIENTODET - Debe*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                " END " & vbCrLf & _
                " ELSE " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                " /*MOVIASIENTODET - Haber*/ " & vbCrLf & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbCrLf & _
                " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                " END " & vbCrLf & _
                " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORDETALLE " & vbCrLf & _
                " DEALLOCATE CURSORDETALLE " & vbCrLf & _
                " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbCrLf & _
                " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
                " END " & vbCrLf & _
                " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
                " END " & vbCrLf & _
                " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                " SELECT DISTINCT C.CODCREDITO AS CODCREDITO " & vbCrLf & _
                " FROM CREDITOS C " & vbCrLf & _
                " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & vbCrLf & _
                " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
                " WHERE CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND (select CASE ISNULL(c.codegreso, 0) WHEN 0 then (TC.CODPLANCUENTA) ELSE (CA.CODPLANCUENTA) end from CREDITOS cre  " & vbCrLf & _
                " where cre.CODCREDITO = c.CODCREDITO ) IS not NULL " & vbCrLf & _
                " AND C.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                " " & condicionesDepositos & " " & vbCrLf & _
                " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & vbCrLf & _
                " VALUES(@CODCREDITO, @CODASIENTO) " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHADEPOSITO, @FECHA " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                " SELECT @CONTADOR AS CONTADOR "
            End If
            Try
                ' The batch runs on a fresh connection inside a ReadCommitted transaction named
                ' Depositos, so every header, detail line and link row it inserts commits or rolls
                ' back together.
                ser = New BD.ABD
                cnn = New SqlConnection
                cnn = ser.Abrir
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Depositos")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                ' CommandTimeout is measured in seconds, so this value gives the cursor loops a
                ' very long time to run before the client gives up.
                cmd.CommandTimeout = 300000
                ' ExecuteReader runs the whole batch. The INSERT, SET and FETCH INTO statements
                ' return no rows, so the only result set the reader sees is the final SELECT
                ' @CONTADOR.
                dr = cmd.ExecuteReader
                Dim mensaje As String = ""
                Dim cantComprobantes As Long
                Try
                    ' The single row holds the number of entries created. A failure here is
                    ' rethrown to the outer Catch, which rolls everything back.
                    dr.Read()
                    cantComprobantes = CLng(dr.Item("CONTADOR"))
                Catch ex As Exception
                    Throw
                Finally
                    ' The reader has to be closed before Commit, because the transaction cannot be
                    ' committed while a reader is still open on its connection.
                    dr.Close()
                End Try
                ' A count of zero still commits, with nothing inserted. detalleDevolucion chooses
                ' between reporting the count, such as "Se han Integrado 3 Comprobantes...", and a
                ' generic message.
                If cantComprobantes = 0 Then
                    mensaje = "No existen comprobantes para la integración!"
                ElseIf detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & cantComprobantes & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
                ' The commit happens only after the count has been read, so the returned message
                ' describes the rows that were actually committed.
                myTrans.Commit()
                Return mensaje
            Catch ex As Exception
                ' The full exception text is shown in a message box before the rollback is
                ' attempted.
                MsgBox(ex.ToString)
                Try
                    ' Rolls back using the name passed to BeginTransaction.
                    myTrans.Rollback("Depositos")
                Catch ex2 As Exception
                    ' Whether or not the rollback succeeds, the caller receives the same error
                    ' message.
                    If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    End If
                Finally
                End Try
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                ' The connection is closed on every path, including a Return from inside the Try
                ' or the Catch.
                ser.Cerrar(cnn)
            End Try
        End Function

#End Region

    End Class

End Namespace
