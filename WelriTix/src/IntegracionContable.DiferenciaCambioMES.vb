Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlDataAdapter
Imports BD.ABD
Imports System.Data.SqlClient.SqlException
Imports Funcion.Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Defincion de Variables"

#End Region


#Region "Devolucion de Prestamo"

#End Region

#Region "Diferencia de Cambio de Mes"

    ''' <summary>
    ''' Posts exchange-difference journal entries for purchases that have voucher type 'DC' and no
    ''' MOVIASIENTOMOVI link yet, creating one entry per purchase month, all from a single SQL batch
    ''' run inside a named transaction. First it reads today's buying rates for the main currency
    ''' and rewrites them as SQL numeric literals. It then splices those rates, the caller's ids and
    ''' the raw condicionesCompra text into the batch. The batch inserts headers into MOVIASIENTO,
    ''' lines into MOVIASIENTODET and links into MOVIASIENTOMOVI, and ends by returning how many
    ''' grouped rows it processed. That count picks the user message; any failure shows the
    ''' exception, rolls back and returns a generic error text.
    ''' </summary>
    Public Function DiferenciaCambioMES(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, _
                                         ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal condicionesCompra As String) As String

        ' Receives @CONTADOR from the batch. It counts fetched cursor rows, which are
        ' account/month groups rather than individual purchases, and it includes groups whose
        ' rounded amount was zero and so produced no line.
        Dim contador As Long
        dt = New DataTable

        ' Rates of the main currency for the current date, taken only from the first row of table
        ' "Table". An empty result makes Rows(0) throw before the Try below, so the exception
        ' reaches the caller before any connection or transaction exists.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The rate is read in its string form, and the replaces below assume that text uses a dot
        ' for grouping and a comma for decimals.
        cotizacion1 = CType(dt.Rows(0).Item("Cotizacion1Compra"), String)
        ' The rate text is concatenated straight into the batch as a numeric literal, so it must
        ' use a dot as the decimal mark. Grouping dots are dropped first, then the comma becomes a
        ' dot: "7.250,50" becomes "7250,50" and then "7250.50".
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The order of the two replaces matters: if the comma were replaced first, the dot it
        ' creates would then be stripped as a grouping dot.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second buying rate is converted the same way. Both rates are written into every
        ' header row the batch inserts, as @COTIZACION1P and @COTIZACION2P.
        cotizacion2 = CType(dt.Rows(0).Item("Cotizacion2Compra"), String)
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' In the loop, the first row of each month (@PRIMERO = 0) opens a new entry. Its numbers
        ' are the current MOVIASIENTO maxima plus one, its date is the month's last day from
        ' DBO.FNULTIMODIAMES, its branch is '1101', and every unlinked purchase of that month is
        ' linked to it. Rows whose amount rounds to 0 or less add no line. When the month changes,
        ' and once more after the loop, the smaller side is topped up on its last line: debits of
        ' 1500 against credits of 1499 add 1 to the last credit line, so each entry balances
        ' despite per-group rounding.
        sql = ""

        ' Cursor rows come from four UNION ALL branches over purchases with ESTADO 5, voucher
        ' 'DC', both account codes present, CODCOMPRADIF and CODPAGODIF set and no link yet.
        ' condicionesCompra is pasted after a complete clause, both here and in the link cursors,
        ' so it must be empty or start with AND. Each branch sums TOTALEXENTA per month and
        ' account. COLUMNA 1 marks a debit and COLUMNA 2 a credit. 'DCP' debits the TIPOGASTODET
        ' account and credits the PROVEEDOR account, and 'DCN' does the reverse. MES is
        ' year*100+month, so ordering by MES, COLUMNA, CODPLANCUENTA keeps each month together,
        ' with its debits before its credits.
        sql = " DECLARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
            " DECLARE @CODASIENTO NUMERIC(25), @CODMODULO NUMERIC(9), @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
            " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @FECHAASIENTO VARCHAR(10), @CONTADOR NUMERIC(25), @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
            " DECLARE @CANDECIMALESIMPORTE NUMERIC(9), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
            " DECLARE @COLUMNA NUMERIC(9), @CODCOMPRA NUMERIC(18), @CODCOM NUMERIC(18), @NUMCOMPROBANTE NUMERIC(18) " & vbCrLf & _
            " DECLARE @FECHACOMPRA VARCHAR(10), @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(25) " & vbCrLf & _
            " DECLARE @PRIMERO NUMERIC(9), @FECHA VARCHAR(10), @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
            " DECLARE @COMENTARIOD VARCHAR(80), @MES INT , " & _
            " @FECHADIF VARCHAR(10), @ORDENMES INT, @ULTIMODIA INT, @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & vbCrLf & _
            " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT , @PROVEEDOR VARCHAR (1000), @NUMPAGODIF VARCHAR (20), @NUMCOMPRADIF VARCHAR (50) " & vbCrLf & _
            " SET @CONTADOR = 0 " & vbCrLf & _
            " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            " SET @CODUSUARIO =  " & codUsuario & " " & vbCrLf & _
            " SET @CODCENTROCOSTO = (SELECT MAX(CODCENTRO) FROM COMPRAS WHERE ESTADO = 5 AND CODCOMPRADIF IS NOT NULL AND CODPAGODIF IS NOT NULL AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
            " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf & _
            " SET @CODMONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf & _
            " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf & _
            " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
            " SET @CODSUCURSAL =  (SELECT MAX(CODSUCURSAL) FROM COMPRAS WHERE ESTADO = 5 AND CODCOMPRADIF IS NOT NULL AND CODPAGODIF IS NOT NULL) " & vbCrLf & _
            " DECLARE CURSORDIFCAMBIO CURSOR  FOR " & vbCrLf & _
            " /* CUANDO ES DCP(+) - DEBE: CTA DIF CAMBIO PERDIDA HABER: CTA PROVEEDOR  */ " & vbCrLf & _
            " /* CUANDO ES DCN(-) - DEBE: CTA PROVEEDOR HABER: CTA DIF CAMBIO HABER  */ " & vbCrLf & _
             " SELECT 1 AS COLUMNA, MAX(C.CODCOMPRA) AS CODCOMPRA, " & vbCrLf & _
             " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) AS MES, " & vbCrLf & _
             " MAX(CONVERT( VARCHAR(10),C.FECHACOMPRA,103)) AS FECHACOMPRA,    " & vbCrLf & _
             " MAX(C.CODMONEDA) AS CODMONEDA, SUM(C.TOTALEXENTA) AS IMPORTE,  " & vbCrLf & _
             "  TG.CODPLANCUENTA AS CODPLANCUENTA, MAX(RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR    " & vbCrLf & _
             "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T    " & vbCrLf & _
             "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR      AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET       " & vbCrLf & _
             "  AND C.CODMONEDA = M.CODMONEDA  AND C.CODCOMPROBANTE = T.CODCOMPROBANTE     " & vbCrLf & _
             "  AND C.ESTADO = 5       " & vbCrLf & _
             "  AND C.CODEMPRESA =   @CODEMPRESA       " & vbCrLf & _
             "  AND TG.CODPLANCUENTA IS NOT NULL  AND PR.CODPLANCUENTA IS NOT NULL      " & vbCrLf & _
             "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0  " & vbCrLf & _
             "  AND T.NUMTIPOCOMPRO = 'DC'         AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
             "  AND TG.NUMTIPOGASTODET = 'DCP'   " & condicionesCompra & " " & vbCrLf & _
             "  GROUP BY YEAR(C.FECHACOMPRA), MONTH(C.FECHACOMPRA), TG.CODPLANCUENTA   " & vbCrLf & _
             " UNION ALL " & vbCrLf & _
             " SELECT 2 AS COLUMNA,    " & vbCrLf & _
             "  MAX(C.CODCOMPRA) AS CODCOMPRA, MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE,   " & vbCrLf & _
             "  YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) AS MES,   " & vbCrLf & _
             "  MAX(CONVERT( VARCHAR(10),C.FECHACOMPRA,103)) AS FECHACOMPRA,    " & vbCrLf & _
             "  MAX(C.CODMONEDA) AS CODMONEDA,  SUM(C.TOTALEXENTA) AS IMPORTE,     " & vbCrLf & _
             "  (PR.CODPLANCUENTA) AS CODPLANCUENTA, MAX(RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR  " & vbCrLf & _
             "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T   " & vbCrLf & _
             "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR   " & vbCrLf & _
             "  AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
             "  AND C.CODMONEDA = M.CODMONEDA  AND C.CODCOMPROBANTE = T.CODCOMPROBANTE  " & vbCrLf & _
             "  AND C.ESTADO = 5   " & vbCrLf & _
             "  AND C.CODEMPRESA =   @CODEMPRESA " & vbCrLf & _
             "  AND TG.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
             "  AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
             "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0   " & vbCrLf & _
             "  AND T.NUMTIPOCOMPRO = 'DC'       " & vbCrLf & _
             "  AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
             "  AND TG.NUMTIPOGASTODET = 'DCP'  " & condicionesCompra & " " & vbCrLf & _
             "  GROUP BY YEAR(C.FECHACOMPRA), MONTH(C.FECHACOMPRA), PR.CODPLANCUENTA " & vbCrLf & _
              "UNION ALL    " & vbCrLf & _
             " SELECT 1 AS COLUMNA,    " & vbCrLf & _
             " MAX(C.CODCOMPRA) AS CODCOMPRA,   " & vbCrLf & _
             " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) AS MES,   " & vbCrLf & _
             " MAX(CONVERT( VARCHAR(10),C.FECHACOMPRA,103)) AS FECHACOMPRA,    " & vbCrLf & _
             " MAX(C.CODMONEDA) AS CODMONEDA, SUM(C.TOTALEXENTA) AS IMPORTE,      " & _
             " PR.CODPLANCUENTA AS CODPLANCUENTA, MAX( RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR    " & vbCrLf & _
             "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T    " & vbCrLf & _
             "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR      AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
             "  AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = T.CODCOMPROBANTE    " & vbCrLf & _
             "  AND C.ESTADO = 5   " & vbCrLf & _
             "  AND C.CODEMPRESA = @CODEMPRESA    " & vbCrLf & _
             "  AND TG.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCUENTA IS NOT NULL    " & vbCrLf & _
             "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0    " & vbCrLf & _
             "  AND T.NUMTIPOCOMPRO = 'DC'      AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL     " & vbCrLf & _
             "  AND TG.NUMTIPOGASTODET = 'DCN'   " & condicionesCompra & " " & vbCrLf & _
             "  GROUP BY YEAR(C.FECHACOMPRA), MONTH(C.FECHACOMPRA), PR.CODPLANCUENTA  " & vbCrLf & _
              " UNION ALL    " & vbCrLf & _
             " SELECT 2 AS COLUMNA, MAX(C.CODCOMPRA) AS CODCOMPRA,   " & vbCrLf & _
             " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE,  YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) AS MES,   " & vbCrLf & _
             " MAX(CONVERT( VARCHAR(10),C.FECHACOMPRA,103)) AS FECHACOMPRA,    " & vbCrLf & _
             " MAX(C.CODMONEDA) AS CODMONEDA, SUM(C.TOTALEXENTA) AS IMPORTE,      " & _
             " (TG.CODPLANCUENTA) AS CODPLANCUENTA, MAX( RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR     " & vbCrLf & _
             "  FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T       " & vbCrLf & _
             "  WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR       " & vbCrLf & _
             "  AND C.CODSUCURSAL = S.CODSUCURSAL AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET      " & vbCrLf & _
             "  AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = T.CODCOMPROBANTE   " & vbCrLf & _
             "  AND C.ESTADO = 5       " & vbCrLf & _
             "  AND C.CODEMPRESA =   @CODEMPRESA       " & vbCrLf & _
             "  AND TG.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCUENTA IS NOT NULL     " & vbCrLf & _
             "  AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
             "  AND T.NUMTIPOCOMPRO = 'DC'  " & vbCrLf & _
             "  AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL   " & vbCrLf & _
             "  AND TG.NUMTIPOGASTODET = 'DCN'    " & condicionesCompra & " " & vbCrLf & _
             "  GROUP BY YEAR(C.FECHACOMPRA), MONTH(C.FECHACOMPRA), TG.CODPLANCUENTA " & vbCrLf & _
             "  ORDER BY MES , COLUMNA , CODPLANCUENTA   " & vbCrLf & _
             " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
             " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
             " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
             " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
             " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
             " OPEN CURSORDIFCAMBIO " & vbCrLf & _
             " FETCH NEXT FROM CURSORDIFCAMBIO INTO @COLUMNA, @CODCOMPRA, @NUMCOMPROBANTE, @ORDENMES, @FECHACOMPRA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @PROVEEDOR   " & vbCrLf & _
             " SET @PRIMERO = 0 " & vbCrLf & _
             " SET @SUMADEBE = 0 " & vbCrLf & _
             " SET @SUMAHABER = 0 " & vbCrLf & _
             " SET @DIFERENCIA = 0 " & vbCrLf & _
             " SET @MES = @ORDENMES " & vbCrLf & _
             " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
             " BEGIN " & vbCrLf & _
                    " IF @MES <> @ORDENMES  " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                     " SET @PRIMERO = 0 " & vbCrLf & _
                     " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                     " BEGIN " & vbCrLf & _
                     " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                    " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                     " END " & vbCrLf & _
                     " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                     " BEGIN " & vbCrLf & _
                     " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
                    " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                     " END " & vbCrLf & _
                     " SET @SUMADEBE = 0 " & vbCrLf & _
                     " SET @SUMAHABER = 0 " & vbCrLf & _
                     " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @PRIMERO = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                    " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                    " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHACOMPRA),YEAR(@FECHACOMPRA)) " & vbCrLf & _
                    " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHACOMPRA)) + '/' + CONVERT(VARCHAR, YEAR(@FECHACOMPRA))  " & vbCrLf & _
                    " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                    " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf & _
                    " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                    " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAASIENTO AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL)  " & _
                    " SET @CODDETASIENTO = 1 " & vbCrLf & _
                    " SET @COMENTARIOD = 'Diferencia de Cambio de '  + DATENAME(MONTH, @FECHACOMPRA)     " & _
                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                     " SELECT  DISTINCT C.CODCOMPRA AS CODCOMPRA " & vbCrLf & _
                     " FROM COMPRAS C " & vbCrLf & _
                     " INNER JOIN TIPOGASTODET TG ON C.CODTIPOGASTODET = TG.CODTIPOGASTODET   " & vbCrLf & _
                     " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
                     " INNER JOIN TIPOCOMPROBANTE T  ON C.CODCOMPROBANTE = T.CODCOMPROBANTE  " & vbCrLf & _
                     " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                     " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                     " " & condicionesCompra & "  AND C.ESTADO = 5 AND PR.CODPLANCUENTA IS NOT NULL  AND TG.CODPLANCUENTA IS NOT NULL  " & vbCrLf & _
                     " AND T.NUMTIPOCOMPRO = 'DC' AND C.CODCOMPRADIF IS NOT NULL AND C.CODPAGODIF IS NOT NULL " & vbCrLf & _
                     " AND YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) = @ORDENMES  " & vbCrLf & _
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
                     " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                     "  SET @MES = @ORDENMES " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @COLUMNA = 1  AND ROUND(@IMPORTE,0) > 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                    " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @COLUMNA = 2  AND ROUND(@IMPORTE,0) > 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0))  " & _
                    " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " END " & vbCrLf & _
                    " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
                    " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                    " FETCH NEXT FROM CURSORDIFCAMBIO INTO @COLUMNA, @CODCOMPRA, @NUMCOMPROBANTE, @ORDENMES, @FECHACOMPRA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @PROVEEDOR   " & vbCrLf & _
             " END " & vbCrLf & _
             " CLOSE CURSORDIFCAMBIO " & vbCrLf & _
             " DEALLOCATE CURSORDIFCAMBIO " & vbCrLf & _
             " IF @CONTADOR > 0 " & vbCrLf & _
             " BEGIN " & vbCrLf & _
                    " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                   " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                   " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
                   " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                   " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " SET @SUMADEBE = 0 " & vbCrLf & _
                    " SET @SUMAHABER = 0 " & vbCrLf & _
                    " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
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
                     " AND YEAR(C.FECHACOMPRA) * 100 + MONTH(C.FECHACOMPRA) = @MES " & vbCrLf & _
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
                     " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
             " END " & vbCrLf & _
             " SELECT @CONTADOR AS CONTADOR "

        Try
            ' The BD.ABD instance opens the connection here and closes it again in the outer
            ' Finally.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            'doy inicio a la transacion
            myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "IntegracionDifCambioMes")
            ' cmd, dr, cnn, myTrans, ser and sql are members declared outside this method, and
            ' they are reassigned on every call.
            cmd.Connection = cnn
            ' A command on a connection with a pending local transaction must carry that
            ' transaction, or ExecuteReader refuses to run.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 allows roughly 83 hours for the
            ' whole cursor-driven batch.
            cmd.CommandTimeout = 300000

            'ejecuto
            dr = cmd.ExecuteReader
            ' Every branch below assigns mensaje before it is returned.
            Dim mensaje As String = ""
            Try
                ' Reads the one row from the batch's closing SELECT @CONTADOR. The FETCH ... INTO
                ' statements, inserts and updates return no result sets, so this row is the first
                ' one the reader sees.
                dr.Read()

                ' @CONTADOR is declared NUMERIC(25), so it arrives as a Decimal and CType narrows
                ' it to Long.
                contador = CType(dr.Item("CONTADOR"), Long)

            Catch ex As Exception
                ' Rethrowing keeps the original exception for the outer handler, which rolls back
                ' only after the Finally below has closed the reader.
                Throw
            Finally
                ' The reader must be closed before Commit or Rollback can use the connection,
                ' because an open reader keeps the connection busy.
                dr.Close()
            End Try

            ' A count of zero means the cursor returned no rows, so the batch inserted nothing,
            ' although the transaction is still committed below.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a member set outside this method, and it only chooses
                ' between the detailed and the short success text.
                If detalleDevolucion = True Then
                    ' The number shown is the grouped-row count from the batch, not the number of
                    ' distinct purchases linked.
                    mensaje = "Se han Integrado " & CStr(contador) & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If

            End If

            ' Commit makes every header, line and link written by the batch visible at once. On
            ' the success path, nothing is persisted before this point.
            myTrans.Commit()

            Return mensaje

        Catch ex As System.Exception
            ' The full exception text is shown before the rollback, so the transaction stays open
            ' until the dialog is dismissed.
            MsgBox(ex.ToString)
            Try
                ' Rolls back using the name given to BeginTransaction, which discards every insert
                ' and update the batch made.
                myTrans.Rollback("IntegracionDifCambioMes")
            Catch exR As Exception
                ' If Rollback itself throws, this returns the generic message when the transaction
                ' still has a connection; otherwise control falls through to the same message
                ' below.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then

                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If

            Finally

            End Try
            ' Every failure path ends with this same text, so the caller cannot tell one kind of
            ' failure from another.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally

            ' The outer Finally runs after each Return in this Try, on success and on failure, so
            ' the connection from Abrir is handed back to ser for closing either way.
            ser.Cerrar(cnn)

        End Try

    End Function

#End Region

End Class
End Namespace
