Option Strict Off
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

    'Integraciones
    Public Function DiferenciaCambioCompraProv(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, _
                               ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal condicionesCompra As String) As String

        ' Builds journal entries for purchases of voucher type DC, ESTADO 5 and gasto detail DCP
        ' or DCN that carry both CODCOMPRADIF and CODPAGODIF. All such purchases of the same date
        ' are grouped into one entry. Each purchase adds a debit and a credit of
        ' ROUND(TOTALEXENTA, 0) between its gasto account and its supplier account, and gets a
        ' MOVIASIENTOMOVI.CODCOMPRA link so later runs skip it. It runs one T-SQL batch in one
        ' transaction through class-level fields and returns a status message.
        Dim resultado As String
        Dim contador As Long

        dt = New DataTable
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' This routine uses buying rates, not selling ones. The same conversion turns "6.950,50"
        ' into "6950.50" for use as a SQL literal, and an empty rate table throws at Rows(0)
        ' before the Try.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1Compra")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0).Item("Cotizacion2Compra")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        sql = ""
        sql = " DECLARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODSUCURSAL NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CODASIENTO NUMERIC(25), @CODMODULO NUMERIC(9), @CODSISTEMAS NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf
        ' @FECHAASIENTO, @FECHACOMPRA and @FECHADIF hold dates as dd/mm/yyyy text, produced by
        ' style 103 in the cursor. Entry grouping compares these strings, not date values.
        sql = sql & " DECLARE @FECHAASIENTO VARCHAR(10), @CONTADOR NUMERIC(25), @CODCENTROCOSTO NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CANDECIMALESIMPORTE NUMERIC(9), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @COLUMNA NUMERIC(9), @CODCOMPRA NUMERIC(18), @CODCOM NUMERIC(18), @NUMCOMPROBANTE NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @FECHACOMPRA VARCHAR(10), @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(25) " & vbCrLf
        sql = sql & " DECLARE @PRIMERO NUMERIC(9), @FECHA VARCHAR(10), @CODDETASIENTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @COMENTARIOD VARCHAR(80), @FECHADIF VARCHAR(10), @ORDENMES INT, @ULTIMODIA INT, @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT , @PROVEEDOR VARCHAR (1000), @NUMPAGODIF VARCHAR (20), @NUMCOMPRADIF VARCHAR (50) " & vbCrLf
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @CODUSUARIO =  " & codUsuario & " " & vbCrLf
        ' The centre for every header is the highest CODCENTRO among all the company's qualifying
        ' DC purchases, regardless of date or condicionesCompra.
        sql = sql & " SET @CODCENTROCOSTO = (SELECT MAX(CODCENTRO) FROM COMPRAS WHERE ESTADO = 5 AND CODCOMPRADIF IS NOT NULL AND CODPAGODIF IS NOT NULL AND CODEMPRESA = @CODEMPRESA) " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @CODMONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf
        sql = sql & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf
        sql = sql & " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf
        ' This branch value is replaced by the NUMSUCURSAL '1101' lookup before the cursor opens,
        ' so every header carries that lookup's branch.
        sql = sql & " SET @CODSUCURSAL =  (SELECT MAX(CODSUCURSAL) FROM COMPRAS WHERE ESTADO = 5 AND CODCOMPRADIF IS NOT NULL AND CODPAGODIF IS NOT NULL) " & vbCrLf
        ' Four UNION ALL branches give two rows per purchase: COLUMNA 1 is the debit side and
        ' COLUMNA 2 the credit side. For DCP the gasto account (TG.CODPLANCUENTA) is debited and
        ' the supplier credited; DCN does the reverse. condicionesCompra is appended to each
        ' branch and to both link cursors, so it must be empty or start with AND and may only use
        ' the aliases C, S, PR, TG and T. Sorting by the date text keeps same-date rows adjacent,
        ' with debits before credits.
        sql = sql & " DECLARE CURSORDIFCAMBIO CURSOR " & _
                    " FOR " & vbCrLf & _
                    " /* CUANDO ES DCP(+) - DEBE: CTA DIF CAMBIO PERDIDA HABER: CTA PROVEEDOR  */ " & vbCrLf & _
                    " /* CUANDO ES DCN(-) - DEBE: CTA PROVEEDOR HABER: CTA DIF CAMBIO HABER  */ " & vbCrLf & _
                    " SELECT 1 AS COLUMNA, (C.CODCOMPRA) AS CODCOMPRA, " & vbCrLf & _
                    " (RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, CONVERT( VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA, " & vbCrLf & _
                    " (C.CODMONEDA) AS CODMONEDA, (C.TOTALEXENTA) AS IMPORTE,  " & vbCrLf & _
                    "  TG.CODPLANCUENTA AS CODPLANCUENTA, (RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR    " & vbCrLf & _
                    " , (SELECT MAX(NUMCOMPROBANTE) FROM PAGANZAS WHERE CODPAGANZAS = C.CODPAGODIF)AS NUMPAGODIF, " & vbCrLf & _
                    " (SELECT (NUMCOMPRA) FROM COMPRAS WHERE CODCOMPRA = C.CODCOMPRADIF) AS NUMCOMPRADIF " & vbCrLf & _
                    "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T    " & vbCrLf & _
                    "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR      AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET       " & vbCrLf & _
                    "  AND C.CODMONEDA = M.CODMONEDA  AND C.CODCOMPROBANTE = T.CODCOMPROBANTE     " & vbCrLf & _
                    "  AND C.ESTADO = 5       " & vbCrLf & _
                    "  AND C.CODEMPRESA =   @CODEMPRESA       " & vbCrLf & _
                    "  AND TG.CODPLANCUENTA IS NOT NULL  AND PR.CODPLANCUENTA IS NOT NULL      " & vbCrLf & _
                    "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0  " & vbCrLf & _
                    "  AND T.NUMTIPOCOMPRO = 'DC'         AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
                    "  AND TG.NUMTIPOGASTODET = 'DCP'   " & condicionesCompra & " " & vbCrLf & _
                    " UNION ALL " & vbCrLf & _
                    " SELECT 2 AS COLUMNA,    " & vbCrLf & _
                    "  (C.CODCOMPRA) AS CODCOMPRA, (RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE,   " & vbCrLf & _
                    "  CONVERT( VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA,    " & vbCrLf & _
                    "  (C.CODMONEDA) AS CODMONEDA,  (C.TOTALEXENTA) AS IMPORTE,     " & vbCrLf & _
                    "  (PR.CODPLANCUENTA) AS CODPLANCUENTA, ( RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR  " & vbCrLf & _
                    " , (SELECT MAX(NUMCOMPROBANTE) FROM PAGANZAS WHERE CODPAGANZAS = C.CODPAGODIF)AS NUMPAGODIF, " & vbCrLf & _
                    " (SELECT (NUMCOMPRA) FROM COMPRAS WHERE CODCOMPRA = C.CODCOMPRADIF) AS NUMCOMPRADIF " & vbCrLf & _
                    "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T   " & vbCrLf & _
                    "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR   " & vbCrLf & _
                    "  AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
                    "  AND C.CODMONEDA = M.CODMONEDA  AND C.CODCOMPROBANTE = T.CODCOMPROBANTE  " & vbCrLf & _
                    "  AND C.ESTADO = 5   " & vbCrLf & _
                    "  AND C.CODEMPRESA =   @CODEMPRESA " & vbCrLf & _
                    "  AND TG.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    "  AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0  " & vbCrLf & _
                    "  AND T.NUMTIPOCOMPRO = 'DC'       " & vbCrLf & _
                    "  AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
                    "  AND TG.NUMTIPOGASTODET = 'DCP'  " & condicionesCompra & " " & vbCrLf & _
                    "UNION ALL    " & vbCrLf & _
                    " SELECT 1 AS COLUMNA,    " & vbCrLf & _
                    "  (C.CODCOMPRA) AS CODCOMPRA,   " & vbCrLf & _
                    " (RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, CONVERT( VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA,    " & vbCrLf & _
                    " (C.CODMONEDA) AS CODMONEDA, (C.TOTALEXENTA) AS IMPORTE,     " & _
                    " PR.CODPLANCUENTA AS CODPLANCUENTA, ( RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR    " & vbCrLf & _
                    " , (SELECT MAX(NUMCOMPROBANTE) FROM PAGANZAS WHERE CODPAGANZAS = C.CODPAGODIF)AS NUMPAGODIF, " & vbCrLf & _
                    " (SELECT (NUMCOMPRA) FROM COMPRAS WHERE CODCOMPRA = C.CODCOMPRADIF) AS NUMCOMPRADIF " & vbCrLf & _
                    "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T    " & vbCrLf & _
                    "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR      AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
                    "  AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = T.CODCOMPROBANTE    " & vbCrLf & _
                    "  AND C.ESTADO = 5   " & vbCrLf & _
                    "  AND C.CODEMPRESA = @CODEMPRESA    " & vbCrLf & _
                    "  AND TG.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCUENTA IS NOT NULL    " & vbCrLf & _
                    "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0   " & vbCrLf & _
                    "  AND T.NUMTIPOCOMPRO = 'DC'      AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
                    "  AND TG.NUMTIPOGASTODET = 'DCN'   " & condicionesCompra & " " & vbCrLf & _
                    " UNION ALL    " & vbCrLf & _
                    " SELECT 2 AS COLUMNA, (C.CODCOMPRA) AS CODCOMPRA,   " & vbCrLf & _
                    " (RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, CONVERT( VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA,    " & vbCrLf & _
                    "    (C.CODMONEDA) AS CODMONEDA, (C.TOTALEXENTA) AS IMPORTE,    " & _
                    "  (TG.CODPLANCUENTA) AS CODPLANCUENTA, ( RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR     " & vbCrLf & _
                    " , (SELECT MAX(NUMCOMPROBANTE) FROM PAGANZAS WHERE CODPAGANZAS = C.CODPAGODIF)AS NUMPAGODIF, " & vbCrLf & _
                    " (SELECT (NUMCOMPRA) FROM COMPRAS WHERE CODCOMPRA = C.CODCOMPRADIF) AS NUMCOMPRADIF " & vbCrLf & _
                    "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T       " & vbCrLf & _
                    "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR       " & vbCrLf & _
                    "  AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET      " & vbCrLf & _
                    "  AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = T.CODCOMPROBANTE   " & vbCrLf & _
                    "  AND C.ESTADO = 5       " & vbCrLf & _
                    "  AND C.CODEMPRESA =   @CODEMPRESA       " & vbCrLf & _
                    " AND TG.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCUENTA IS NOT NULL     " & vbCrLf & _
                    "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
                    "  AND T.NUMTIPOCOMPRO = 'DC'  " & vbCrLf & _
                    "  AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL   " & vbCrLf & _
                    "  AND TG.NUMTIPOGASTODET = 'DCN'    " & condicionesCompra & " " & vbCrLf & _
                    "  ORDER BY FECHACOMPRA, COLUMNA, CODPLANCUENTA   " & vbCrLf

        ' The counters start at the table maximum, not maximum + 1, because they are incremented
        ' when each entry opens. Example: MAX(CODASIENTO) 500 gives 501 to the first date's entry
        ' and 502 to the next.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf
        ' CODSISTEMAS comes from a fixed NUMSISTEMAS code for this company, and the lookup yields
        ' NULL when no such row exists.
        sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf
        sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbCrLf
        sql = sql & " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf

        sql = sql & " OPEN CURSORDIFCAMBIO " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDIFCAMBIO INTO @COLUMNA, @CODCOMPRA, @NUMCOMPROBANTE, @FECHACOMPRA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @PROVEEDOR, @NUMPAGODIF, @NUMCOMPRADIF  " & vbCrLf
        ' @PRIMERO counts the rows placed in the current entry, and 0 means the next row must open
        ' a new header. @FECHADIF starts at the first row's date so that the first pass does not
        ' try to close an entry.
        sql = sql & " SET @PRIMERO = 0 " & vbCrLf
        sql = sql & " SET @SUMADEBE = 0 " & vbCrLf
        sql = sql & " SET @SUMAHABER = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf
        sql = sql & " SET @FECHADIF = @FECHACOMPRA" & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        'INFORMAR LA DIFERENCIA ENCONTRADA
        sql = sql & " IF @FECHADIF <> @FECHACOMPRA " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @PRIMERO = 0 " & vbCrLf
        sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf
        sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @SUMADEBE < @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE  UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " SET @SUMADEBE = 0 " & vbCrLf
        sql = sql & " SET @SUMAHABER = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Opening an entry: the header takes the next CODASIENTO and NUMMOVIMIENTO, the current
        ' row's date text cast to DATETIME, today's buying rates, and the fixed branch and centre.
        ' Detail numbering restarts at 1.
        sql = sql & " IF @PRIMERO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf
        sql = sql & " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHACOMPRA),YEAR(@FECHACOMPRA)) " & vbCrLf
        sql = sql & " SET @FECHAASIENTO = @FECHACOMPRA" & vbCrLf

        sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf
        sql = sql & " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf
        sql = sql & " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAASIENTO AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL) " & _
                    " SET @CODDETASIENTO = 1 " & vbCrLf

        sql = sql & " SET @COMENTARIOD = 'Fecha ' + CONVERT(VARCHAR(10),@FECHACOMPRA,103) + ' - REC ' +  LTRIM(RTRIM(@NUMPAGODIF)) + ' - FAC ' + LTRIM(RTRIM(@NUMCOMPRADIF))  "

        ' Every qualifying purchase of this date that is not yet linked is tied to the new header
        ' at once, before its lines are written. The main cursor still visits each purchase twice
        ' to produce its two lines.
        sql = sql & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                    " FOR " & vbCrLf & _
                    " SELECT  DISTINCT C.CODCOMPRA AS CODCOMPRA " & vbCrLf & _
                    " FROM COMPRAS C " & vbCrLf & _
                    " INNER JOIN TIPOGASTODET TG ON C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
                    " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
                    " INNER JOIN TIPOCOMPROBANTE T  ON C.CODCOMPROBANTE = T.CODCOMPROBANTE  " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                    " " & condicionesCompra & " " & _
                    " AND C.ESTADO = 5 AND PR.CODPLANCUENTA IS NOT NULL  AND TG.CODPLANCUENTA IS NOT NULL  " & vbCrLf & _
                    " AND T.NUMTIPOCOMPRO = 'DC' AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL " & vbCrLf & _
                    " AND C.FECHACOMPRA = @FECHACOMPRA " & vbCrLf & _
                    " AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
                    " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOM " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT INTO MOVIASIENTOMOVI(CODCOMPRA, CODASIENTO) " & vbCrLf & _
                    " VALUES(@CODCOM, @CODASIENTO) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOM " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf

        ' Recording the date here is what lets the next row detect a date change.
        sql = sql & " SET @FECHADIF = @FECHACOMPRA " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The comment is rebuilt for every row, so each line carries its own purchase's payment
        ' and invoice references.
        sql = sql & " SET @COMENTARIOD = 'Fecha ' + CONVERT(VARCHAR(10),@FECHACOMPRA,103) + ' - REC ' +  LTRIM(RTRIM(@NUMPAGODIF)) + ' - FAC ' + LTRIM(RTRIM(@NUMCOMPRADIF)) " & vbCrLf

        ' Debit side: only rows whose rounded amount is positive get a line, and @ULTIMALINEADEBE
        ' remembers that line as the target of any balancing adjustment. Rows skipped here still
        ' count in @CONTADOR.
        sql = sql & " IF @COLUMNA = 1  AND ROUND(@IMPORTE,0) > 0 " & vbCrLf

        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf
        sql = sql & " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Credit side, under the same rule. @ULTIMALINEAHABER records the line that a debit
        ' surplus is added to.
        sql = sql & " IF @COLUMNA = 2  AND ROUND(@IMPORTE,0) > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & _
                    " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf
        sql = sql & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Once @PRIMERO is above 0, later rows of the same date reuse the open header instead of
        ' starting a new one.
        sql = sql & " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf
        ' @CONTADOR counts cursor rows, two per purchase, so three purchases on one date report 6
        ' while producing a single entry.
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDIFCAMBIO INTO @COLUMNA, @CODCOMPRA, @NUMCOMPROBANTE, @FECHACOMPRA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @PROVEEDOR , @NUMPAGODIF, @NUMCOMPRADIF  " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDIFCAMBIO " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDIFCAMBIO " & vbCrLf
        ' After the loop the last entry is still open, and it gets the same balancing as at a date
        ' change. The FETCH that ended the loop leaves @FECHACOMPRA at the last row's date. When
        ' nothing was fetched, this whole block is skipped.
        sql = sql & " IF @CONTADOR > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @SUMADEBE < @SUMAHABER " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE  UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " SET @SUMADEBE = 0 " & vbCrLf
        sql = sql & " SET @SUMAHABER = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf

        ' A second pass of the link cursor runs for the final date. Purchases linked when that
        ' entry opened are excluded by the COUNT filter.
        sql = sql & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                    " FOR " & vbCrLf & _
                    " SELECT  DISTINCT C.CODCOMPRA AS CODCOMPRA " & vbCrLf & _
                    " FROM COMPRAS C " & vbCrLf & _
                    " INNER JOIN TIPOGASTODET TG ON C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
                    " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
                    " INNER JOIN TIPOCOMPROBANTE T  ON C.CODCOMPROBANTE = T.CODCOMPROBANTE  " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                    " " & condicionesCompra & " " & vbCrLf & _
                    " AND C.ESTADO = 5 AND PR.CODPLANCUENTA IS NOT NULL  AND TG.CODPLANCUENTA IS NOT NULL  " & vbCrLf & _
                    " AND T.NUMTIPOCOMPRO = 'DC' AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL " & vbCrLf & _
                    " AND C.FECHACOMPRA = @FECHACOMPRA " & vbCrLf & _
                    " AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
                    " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOM " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT INTO MOVIASIENTOMOVI(CODCOMPRA, CODASIENTO) " & vbCrLf & _
                    " VALUES(@CODCOM, @CODASIENTO) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOM " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf

        sql = sql & " END " & vbCrLf

        ' The batch's only result set is the row count read below.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' This routine uses ReadCommitted, unlike the Snapshot transaction of the collection
            ' and payment routines. Rollback reuses the transaction name.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionDifCambioDia")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            ' The whole batch runs on this call, and its inserts and updates stay pending in the
            ' transaction until Commit.
            dr = cmd.ExecuteReader()
            resultado = ""
            Try
                dr.Read()
                ' @CONTADOR arrives as an Object holding a decimal, and Option Strict Off lets it
                ' convert implicitly to Long.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed on every path before Commit or Rollback uses the
                ' connection.
                dr.Close()
            End Try
            ' Zero means no purchase qualified; otherwise the wording depends on
            ' detalleDevolucion.
            If contador = 0 Then
                resultado = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                resultado = "Se han Integrado " & contador & " Comprobantes..."
            Else
                resultado = "Registros Generados..."
            End If
            ' Commit also runs with a zero count, which leaves nothing changed.
            myTrans.Commit()
            Return resultado

        Catch ex As Exception
            ' The message box blocks until closed, and the rollback is tried afterwards.
            MsgBox(ex.ToString)
            Try
                ' If the rollback fails as well, that error is swallowed, and the same error text
                ' is returned.
                myTrans.Rollback("IntegracionDifCambioDia")
            Catch exa As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The connection from ser.Abrir is closed on every path.
            ser.Cerrar(cnn)
        End Try
    End Function


End Class
End Namespace
