Imports System.Data.SqlClient
Imports Funcion
Namespace WelriTix
Partial Public Class IntegracionContable

    Public Function CostosDeVentasPorSucursal(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCostos As String, ByVal Tipo As Byte) As String

        ' The quote is taken for today's date, not for the months being integrated. An empty table
        ' makes Rows(0) throw here, outside the Try, so the exception reaches the caller.
        dt = New DataTable
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Same dot and comma conversion as the daily method, so "1.234,5" becomes "1234.5". The
        ' result is inlined as the SQL literal for @COTIZACION1P.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Second quote, converted the same way and written into every header as COTIZACION2.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' sql is shared with the daily method and is fully replaced by the batch below. That batch
        ' first sets @CODCENTROCOSTO to the highest CODCENTRO of the CodSucursal argument's
        ' parent, or of the branch itself when CODSUCURSALPERTENECE is NULL. This lookup is the
        ' argument's only use, because every cursor fetch overwrites @CODSUCURSAL.
        sql = ""

        ' The cursor groups by year, month, selling branch and account, but reports the parent
        ' branch's code and its number-plus-description label. It orders by MES (year × 100 +
        ' month, keeping months in order across years), then SUCURSAL, then COLUMNA. This keeps
        ' the groups of all children of one parent together, debits before credits, so they land
        ' in one entry. FECHAVENTA is the group's latest sale date and is used only for its month
        ' and year. TIPOASIENTO is 0 on every row and becomes the header's TIPO. condicionesCostos
        ' is appended verbatim after the WHERE, so it must begin with AND or be blank.
        sql = " DECLARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
            " DECLARE @CODASIENTO NUMERIC(25), @CODMODULO NUMERIC(9), @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
            " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @FECHAASIENTO VARCHAR(10), @CONTADOR NUMERIC(25), @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
            " DECLARE @CANDECIMALESIMPORTE NUMERIC(9), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
            " DECLARE @COLUMNA NUMERIC(9), @CODVENTA NUMERIC(18), @CODVEN NUMERIC(18), @NUMVENTA VARCHAR(30) " & vbCrLf & _
            " DECLARE @FECHAVENTA DATETIME, @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(25), @SUCURSAL VARCHAR(60) " & vbCrLf & _
            " DECLARE @PRIMERO NUMERIC(9), @FECHA DATETIME, @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
            " DECLARE @COMENTARIOD VARCHAR(80), @MES INT, @ORDENMES INT, @ULTIMODIA INT, @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & vbCrLf & _
            " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT, @TIPOASIENTO INT, @TIPO INT, @SUC NUMERIC(9) " & vbCrLf & _
            " SET @CONTADOR = 0 " & vbCrLf & _
            " SET @CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
            " SET @CODUSUARIO =  " & codUsuario & " " & vbCrLf & _
            " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
            " SET @CODMONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
            " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
            " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
            " SET @CODSUCURSAL =  " & CodSucursal & " " & vbCrLf & _
            " SET @CODCENTROCOSTO =  (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = " & vbCrLf & _
            " (SELECT CASE WHEN CODSUCURSALPERTENECE IS NULL THEN CODSUCURSAL " & vbCrLf & _
            " ELSE CODSUCURSALPERTENECE END FROM SUCURSAL  WHERE  CODSUCURSAL = @CODSUCURSAL)) " & vbCrLf & _
            " DECLARE CURSORCOSTOS CURSOR  FOR " & vbCrLf & _
            " SELECT 1 AS COLUMNA, MAX(V.CODVENTA) AS CODVENTA, " & vbCrLf & _
            " RTRIM(MAX(V.NUMVENTA)) AS NUMVENTA, CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECHAVENTA, " & vbCrLf & _
            " MAX(V.CODMONEDA) AS CODMONEDA, SUM(VD.CANTIDADVENTA * VD.COSTOPROMEDIO * V.COTIZACION1) AS IMPORTE, " & vbCrLf & _
            " P.CUENTACOSTO AS CODPLANCUENTA, YEAR(MAX(V.FECHAVENTA)) * 100 + MONTH(MAX(V.FECHAVENTA)) AS MES, " & vbCrLf & _
            " (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN SU.CODSUCURSAL " & vbCrLf & _
            " ELSE SU.CODSUCURSALPERTENECE END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
            " (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN RTRIM(SU.NUMSUCURSAL) +  ' ' + RTRIM(SU.DESSUCURSAL) " & vbCrLf & _
            " ELSE RTRIM((SELECT NUMSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = SU.CODSUCURSALPERTENECE)) + ' ' + " & vbCrLf & _
            " RTRIM((SELECT DESSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = SU.CODSUCURSALPERTENECE)) " & vbCrLf & _
            " END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) AS SUCURSAL, " & vbCrLf & _
            " 0 AS TIPOASIENTO " & vbCrLf & _
            " FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
            " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbCrLf & _
            " WHERE V.CODEMPRESA = @CODEMPRESA  AND TC.NUMTIPOCOMPRO <> 'CEC' " & vbCrLf & _
            " " & condicionesCostos & " " & vbCrLf & _
            " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
            " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
            " AND V.ESTADO = 0  AND P.CONTROLASTOCK = 1 AND VD.COSTOPROMEDIO > 0 " & vbCrLf & _
            " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & vbCrLf & _
            " AND (SELECT COUNT(VDD.CODPRODUCTO) FROM VENTASDETALLE VDD WHERE VDD.COSTOPROMEDIO = 0 AND VDD.CODVENTA = V.CODVENTA) = 0  " & _
            " GROUP BY YEAR(V.FECHAVENTA), MONTH(V.FECHAVENTA), V.CODSUCURSAL, P.CUENTACOSTO " & vbCrLf & _
            " UNION ALL " & vbCrLf & _
            " SELECT 2 AS COLUMNA, MAX(V.CODVENTA) AS CODVENTA, " & vbCrLf & _
            " RTRIM(MAX(V.NUMVENTA)) AS NUMVENTA, CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECHAVENTA, " & vbCrLf & _
            " MAX(V.CODMONEDA) AS CODMONEDA, SUM(VD.CANTIDADVENTA * VD.COSTOPROMEDIO * V.COTIZACION1) AS IMPORTE, " & vbCrLf & _
            " P.CUENTAMERCADERIA AS CODPLANCUENTA, YEAR(MAX(V.FECHAVENTA)) * 100 + MONTH(MAX(V.FECHAVENTA)) AS MES, " & vbCrLf & _
            " (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN SU.CODSUCURSAL " & vbCrLf & _
            " ELSE SU.CODSUCURSALPERTENECE END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
            " (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN RTRIM(SU.NUMSUCURSAL) +  ' ' + RTRIM(SU.DESSUCURSAL) " & vbCrLf & _
            " ELSE RTRIM((SELECT NUMSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = SU.CODSUCURSALPERTENECE)) + ' ' + " & vbCrLf & _
            " RTRIM((SELECT DESSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = SU.CODSUCURSALPERTENECE)) " & vbCrLf & _
            " END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) AS SUCURSAL, " & vbCrLf & _
            " 0 AS TIPOASIENTO " & vbCrLf & _
            " FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
            " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbCrLf & _
            " WHERE V.CODEMPRESA = @CODEMPRESA  AND TC.NUMTIPOCOMPRO <> 'CEC' " & vbCrLf & _
            " " & condicionesCostos & " " & vbCrLf & _
            " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
            " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
            " AND V.ESTADO = 0  AND P.CONTROLASTOCK = 1 AND VD.COSTOPROMEDIO > 0 " & vbCrLf & _
            " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & vbCrLf & _
            " AND (SELECT COUNT(VDD.CODPRODUCTO) FROM VENTASDETALLE VDD WHERE VDD.COSTOPROMEDIO = 0 AND VDD.CODVENTA = V.CODVENTA) = 0  " & _
            " GROUP BY YEAR(V.FECHAVENTA), MONTH(V.FECHAVENTA), V.CODSUCURSAL, P.CUENTAMERCADERIA " & vbCrLf & _
            " ORDER BY MES, SUCURSAL, COLUMNA, CODPLANCUENTA " & vbCrLf & _
            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
            " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
            " OPEN CURSORCOSTOS " & vbCrLf & _
            " FETCH NEXT FROM CURSORCOSTOS INTO @COLUMNA, @CODVENTA, @NUMVENTA, @FECHAVENTA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @ORDENMES, @CODSUCURSAL, @SUCURSAL, @TIPOASIENTO " & vbCrLf & _
            " SET @PRIMERO = 0 " & vbCrLf & _
            " SET @SUMADEBE = 0 " & vbCrLf & _
            " SET @SUMAHABER = 0 " & vbCrLf & _
            " SET @DIFERENCIA = 0 " & vbCrLf & _
            " SET @MES = MONTH(@FECHAVENTA) SET @FECHA = @FECHAVENTA " & vbCrLf & _
            " SET @SUC = @CODSUCURSAL " & vbCrLf & _
            " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
            " BEGIN " & vbCrLf & _
            " IF @MES <> MONTH(@FECHAVENTA) OR YEAR(@FECHA) <> YEAR(@FECHAVENTA) OR @CODSUCURSAL <> @SUC " & vbCrLf & _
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
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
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
            " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAVENTA),YEAR(@FECHAVENTA)) " & vbCrLf & _
            " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAVENTA)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAVENTA)) " & vbCrLf & _
            " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
            " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA, TIPO) " & vbCrLf & _
            " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
            " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAASIENTO AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL, @TIPOASIENTO) " & vbCrLf & _
            " SET @CODDETASIENTO = 1 " & vbCrLf & _
            " SET @COMENTARIOD = 'Costos de Ventas de '  + DATENAME(MONTH, @FECHAVENTA) + ' ' + @SUCURSAL " & vbCrLf & _
            " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
            " SELECT  DISTINCT V.CODVENTA AS CODVENTA " & vbCrLf & _
            " FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
            " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
            " WHERE V.CODEMPRESA = @CODEMPRESA  AND TC.NUMTIPOCOMPRO <> 'CEC' " & vbCrLf & _
            " " & condicionesCostos & " " & vbCrLf & _
            " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
            " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
            " AND MONTH(V.FECHAVENTA) = MONTH(@FECHAVENTA) AND YEAR(V.FECHAVENTA) = YEAR(@FECHAVENTA) " & vbCrLf & _
            " AND (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN SU.CODSUCURSAL  " & vbCrLf & _
            " ELSE SU.CODSUCURSALPERTENECE END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) = @CODSUCURSAL " & vbCrLf & _
            " AND V.ESTADO = 0 " & vbCrLf & _
            " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & vbCrLf & _
            " AND (SELECT COUNT(VDD.CODPRODUCTO) FROM VENTASDETALLE VDD WHERE VDD.COSTOPROMEDIO = 0 AND VDD.CODVENTA = V.CODVENTA) = 0  " & _
            " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & vbCrLf & _
            " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
            " BEGIN " & vbCrLf & _
            " INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & vbCrLf & _
            " VALUES(@CODVEN, @CODASIENTO) " & vbCrLf & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & vbCrLf & _
            " END " & vbCrLf & _
            " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " SET @MES = MONTH(@FECHAVENTA) SET @FECHA = @FECHAVENTA " & vbCrLf & _
            " SET @SUC = @CODSUCURSAL " & vbCrLf & _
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
            " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & vbCrLf & _
            " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
            " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
            " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
            " END " & vbCrLf & _
            " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
            " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
            " FETCH NEXT FROM CURSORCOSTOS INTO @COLUMNA, @CODVENTA, @NUMVENTA, @FECHAVENTA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @ORDENMES, @CODSUCURSAL, @SUCURSAL, @TIPOASIENTO " & vbCrLf & _
            " END " & vbCrLf & _
            " CLOSE CURSORCOSTOS " & vbCrLf & _
            " DEALLOCATE CURSORCOSTOS " & vbCrLf & _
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
            " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
            " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
            " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
            " END " & vbCrLf & _
            " SET @SUMADEBE = 0 " & vbCrLf & _
            " SET @SUMAHABER = 0 " & vbCrLf & _
            " SET @DIFERENCIA = 0 " & vbCrLf & _
            " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
            " SELECT  DISTINCT V.CODVENTA AS CODVENTA " & vbCrLf & _
            " FROM VENTAS V " & vbCrLf & _
            " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & vbCrLf & _
            " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
            " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
            " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbCrLf & _
            " WHERE V.CODEMPRESA = @CODEMPRESA  AND TC.NUMTIPOCOMPRO <> 'CEC' " & vbCrLf & _
            " " & condicionesCostos & " " & vbCrLf & _
            " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
            " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
            " AND MONTH(V.FECHAVENTA) = @MES AND YEAR(V.FECHAVENTA) = YEAR(@FECHA) " & vbCrLf & _
            " AND (SELECT CASE WHEN SU.CODSUCURSALPERTENECE IS NULL THEN SU.CODSUCURSAL  " & vbCrLf & _
            " ELSE SU.CODSUCURSALPERTENECE END FROM SUCURSAL SU  WHERE  SU.CODSUCURSAL = V.CODSUCURSAL) = @CODSUCURSAL " & vbCrLf & _
            " AND V.ESTADO = 0 " & vbCrLf & _
            " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & vbCrLf & _
            " AND (SELECT COUNT(VDD.CODPRODUCTO) FROM VENTASDETALLE VDD WHERE VDD.COSTOPROMEDIO = 0 AND VDD.CODVENTA = V.CODVENTA) = 0  " & _
            " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & vbCrLf & _
            " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
            " BEGIN " & vbCrLf & _
            " INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & vbCrLf & _
            " VALUES(@CODVEN, @CODASIENTO) " & vbCrLf & _
            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & vbCrLf & _
            " END " & vbCrLf & _
            " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
            " END " & vbCrLf & _
            " SELECT @CONTADOR AS CONTADOR "

        ' Everything from connecting to committing is inside this Try. A failure anywhere there
        ' ends in the rollback path and a fixed message instead of an exception to the caller.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            ' BeginTransaction needs an open connection, so Abrir must return one that is already
            ' open. The SqlConnection created on the previous line is discarded.
            cnn = ser.Abrir
            ' Snapshot isolation needs ALLOW_SNAPSHOT_ISOLATION enabled on the database; without
            ' it the batch fails on its first data access and the Catch rolls back. New CODASIENTO
            ' and NUMMOVIMIENTO values continue from the MAX over the whole MOVIASIENTO table,
            ' read inside this transaction.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCostoVenta")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so the batch may run for about 83 hours before the
            ' client stops waiting.
            cmd.CommandTimeout = 300000
            ' Executing the batch performs every write before its single result row. A change of
            ' month, year or parent branch balances the finished entry and then opens a new header
            ' for that branch. The header date joins the day from DBO.FNULTIMODIAMES with the
            ' month and year as unpadded day/month/year text cast to DATETIME, so the cast relies
            ' on the session reading the day first. Lines are commented "Costos de Ventas de" plus
            ' the month name (in the session language) and the branch label. All qualifying sales
            ' of that month and branch are linked in MOVIASIENTOMOVI.
            dr = cmd.ExecuteReader
            Dim contador As Long
            Dim msg As String = ""
            Try
                ' The final SELECT @CONTADOR is the batch's only result set, so one Read reaches
                ' its single row.
                dr.Read()
                ' NUMERIC(25) arrives as Decimal and is converted to Long. The value counts
                ' fetched grouped rows, including those that rounded to 0 and produced no line,
                ' not sales.
                contador = CType(dr.Item("CONTADOR"), Long)
            Catch ex As Exception
                ' Rethrowing sends a read failure to the outer Catch, which rolls the transaction
                ' back.
                Throw
            Finally
                ' The reader must be closed before Commit, because the connection cannot complete
                ' its transaction while a reader is open on it.
                dr.Close()
            End Try
            ' Zero means the cursor fetched nothing, so no header was inserted and the commit
            ' changes nothing.
            If contador = 0 Then
                msg = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is set outside this method and only decides whether the count
                ' appears in the message.
                If detalleDevolucion Then
                    msg = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    msg = "Registros Generados..."
                End If
            End If
            ' The commit comes only after the count is read, so every entry and link of this run
            ' is kept or none is.
            myTrans.Commit()
            Return msg

        Catch ex As Exception
            ' The full exception is shown in a message box before the rollback, so this path
            ' assumes an interactive desktop session.
            MsgBox(ex.ToString)
            Try
                ' Rollback is attempted without a guard. If myTrans is Nothing or already
                ' finished, the resulting exception is caught below.
                myTrans.Rollback("IntegracionCostoVenta")
            Catch ex2 As Exception
                ' Both branches return the same text. The check only decides whether the Return
                ' happens inside this Catch or at the line after the Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached when the rollback succeeded, or when it failed with no live transaction.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including after each Return above, so ABD.Cerrar always receives
            ' the connection.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
