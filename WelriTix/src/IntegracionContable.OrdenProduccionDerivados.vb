Imports System.Data.SqlClient
Imports System
Imports GarnoVio
Imports SentLibroCompra
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Orden de Produccion Derivados"

    Public Function OrdenProduccionDerivados(ByVal codEmpresa As Long, _
                                    ByVal codUsuario As Long, _
                                    ByVal CodModulo As Long, _
                                    ByVal candecimalesimporte As Integer, _
                                    ByVal codMonedaPrincipal As Long, _
                                    ByVal CodSucursal As Long, _
                                    ByVal CodCentroCosto As Long, _
                                    ByVal condicionesProduccion As String, _
                                    ByVal Tipo As Byte, _
                                    ByVal FechaHasta As String) As String

        ' Receives @CONTADOR from the batch, the number of entries written; for Tipo 2 and 3 that
        ' counts date or month groups, not orders, so three orders on one day and branch count as
        ' 1.
        Dim cantidadregistros As Long

        '****Datatable****************************

        dt = New DataTable
        ' Today's rates for the main currency, with today's date passed as short-date text in the
        ' current culture. Only the first row of the "Table" result is read. An empty result makes
        ' Rows(0) throw here, before the Try, so the exception reaches the caller before any
        ' connection or transaction is opened.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' The code treats the rate as text with a comma decimal and dot thousands, and reshapes it
        ' into a literal SQL can read: "1.234,56" becomes "1234,56" after the first replace and
        ' "1234.56" after the second. Only the Tipo 2 and 3 batches paste these values into
        ' @COTIZACION1P and @COTIZACION2P; Tipo 1 stamps each entry with the rates stored on the
        ' order itself.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Dots must go first: if the comma were turned into a point before this step, this replace
        ' would also strip the new decimal point, so "1.234,56" would end up as "123456".
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The result is pasted into the SQL text unquoted, where a point is the only decimal
        ' separator the NUMERIC(18,5) assignment accepts.
        cotizacion1 = cotizacion1.Replace(",", ".")

        ' Same reshaping for the second rate, e.g. "12,75" has no dot to remove and becomes
        ' "12.75"; it feeds @COTIZACION2P.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Left empty when Tipo is not 1, 2 or 3; ExecuteReader then rejects the empty command and
        ' the Catch returns the generic error text. All three batches post the same way: each
        ' detail amount is rounded to whole units with ROUND(@IMPORTE,0), debits and credits are
        ' summed, and any gap is added to the last credit or last debit line. Example: a debit of
        ' 1000.4 gives 1000; credits 300.6 and 699.6 give 301 and 700, total 1001; debits are 1
        ' short, so the last debit line rises to 1001.
        sql = ""
        ' Tipo 1: one entry per order, dated with its FECHAOP and stamped with the order's own
        ' CODMONEDA, COTIZACION1 and COTIZACION2, each taken through MAX() because the query
        ' groups by CODORDENPRODUCCION. Detail rows with ORDEN 1 debit the CUENTAMERCADERIA of the
        ' produced product (OPM.CODPRODUCTO), rows with ORDEN 2 credit that of the raw material
        ' (OPM.CODPRODUCTOMATERIAPRIMA), both valued as CANTIDAD * COSTO * OP.COTIZACION1 summed
        ' per account. ORDER BY ORDEN, CODPLANCUENTA numbers every debit line before any credit
        ' line, so the last debit line is the one with the highest debit account.
        If Tipo = 1 Then
            ' condicionesProduccion is pasted straight after the company test, so it must be empty
            ' or begin with AND, and may use the aliases OP, OPM, P and S. An order is taken only
            ' when no MOVIASIENTOMOVI row points to it and none of its raw-material products has a
            ' null CUENTAMERCADERIA; its link row is written after its lines, which makes a second
            ' run skip it. @CODASIENTO and @NUMMOVIMIENTO start at the MOVIASIENTO maximum plus
            ' one (1 on an empty table) and grow by one per entry, while @CODDETASIENTO restarts
            ' at 0 for every entry.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " _
            & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " _
            & " DECLARE @CODSUCURSALOP NUMERIC(9) " _
            & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " _
            & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " _
            & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " _
            & " DECLARE @CENTROCOSTO NUMERIC(18) " _
            & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " _
            & " DECLARE @CODASIENTO NUMERIC(18) " _
            & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " _
            & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " _
            & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " _
            & " DECLARE @CODSISTEMAS NUMERIC(18) " _
            & " DECLARE @CODMODULO NUMERIC(18) " _
            & " DECLARE @CODDETASIENTO NUMERIC(18) " _
            & " DECLARE @CUENTA NUMERIC(18) " _
            & " DECLARE @IMPORTE NUMERIC(18,5) " _
            & " DECLARE @CONTADOR NUMERIC(18) " _
            & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " _
            & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " _
            & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " _
            & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " _
            & " SET @CONTADOR = 0 " _
            & " SET @CODEMPRESA = " & codEmpresa & " " _
            & " SET @CODUSUARIO = " & codUsuario & " " _
            & " SET @CENTROCOSTO = " & CodCentroCosto & " " _
            & " /*ORDEN DE PRODUCCION*/ " _
            & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " _
            & " SELECT MAX(OP.CODSUCURSAL) AS CODSUCURSALOP, " _
            & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " _
            & " OP.CODORDENPRODUCCION AS CODORDENPRODUCCION, " _
            & " RTRIM(MAX(OP.NUMEROOP)) AS NUMEROOP, " _
            & " MAX(OP.CODMONEDA) AS CODMONEDA, MAX(OP.COTIZACION1) AS COTIZACION1, " _
            & " MAX(OP.COTIZACION2) AS COTIZACION2 " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
            & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
            & " " & condicionesProduccion & " " _
            & " AND P.CUENTAMERCADERIA IS NOT NULL " _
            & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
            & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
            & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
            & " GROUP BY OP.CODORDENPRODUCCION " _
            & " ORDER BY ORDENFECHA, NUMEROOP " _
            & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " _
            & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " _
            & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " _
            & " SET @CODMODULO = " & CodModulo & " " _
            & " OPEN CURSORORDENPRODUCCION " _
            & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPRODUCCION, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " _
            & " WHILE @@FETCH_STATUS = 0 " _
            & " BEGIN " _
            & " SET @CONTADOR = @CONTADOR + 1 " _
            & " /*MOVIASIENTO*/ " _
            & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
            & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " _
            & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " _
            & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @CODMONEDA, @FECHAOP, @COTIZACION1,@COTIZACION2) " _
            & " SET @SUMADEBE = 0 " _
            & " SET @SUMAHABER = 0 " _
            & " SET @DIFERENCIA = 0 " _
            & " SET @CODDETASIENTO = 0 " _
            & " SET @COMENTARIOD = 'Orden de Produccion de Derivados Nº: ' + @NUMEROOP " _
            & " SET @COMENTARIOH = 'Orden de Produccion de Derivados Nº: ' + @NUMEROOP " _
            & " DECLARE CURSORDETALLE CURSOR STATIC FOR " _
            & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
            & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
            & " WHERE OP.CODORDENPRODUCCION = @CODORDENPRODUCCION " _
            & " GROUP BY P.CUENTAMERCADERIA " _
            & " UNION ALL " _
            & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
            & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " _
            & " WHERE OP.CODORDENPRODUCCION = @CODORDENPRODUCCION " _
            & " GROUP BY P.CUENTAMERCADERIA " _
            & " ORDER BY ORDEN, CODPLANCUENTA " _
            & " OPEN CURSORDETALLE " _
            & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
            & " WHILE @@FETCH_STATUS = 0 " _
            & " BEGIN " _
            & " IF @ORDEN = 1 " _
            & " BEGIN " _
            & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
            & " /*MoviAsientoDet Debe */ " _
            & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
            & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " _
            & " SET @ULTIMALINEADEBE = @CODDETASIENTO " _
            & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " _
            & " END " _
            & " ELSE " _
            & " BEGIN " _
            & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
            & " /*MoviAsientoDet Haber */ " _
            & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
            & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " _
            & " SET @ULTIMALINEAHABER = @CODDETASIENTO " _
            & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " _
            & " END " _
            & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
            & " END " _
            & " CLOSE CURSORDETALLE " _
            & " DEALLOCATE CURSORDETALLE " _
            & " IF @SUMADEBE > @SUMAHABER " _
            & " BEGIN " _
            & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " _
            & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " _
            & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " _
            & " END " _
            & " IF @SUMADEBE < @SUMAHABER " _
            & " BEGIN " _
            & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " _
            & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " _
            & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " _
            & " END " _
            & " SET @SUMADEBE = 0 " _
            & " SET @SUMAHABER = 0 " _
            & " SET @DIFERENCIA = 0 " _
            & " /*MOVIASIENTOMOVI*/ " _
            & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCIONDERIVADO, CODASIENTO) " _
            & " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " _
            & " SET @CODASIENTO = @CODASIENTO + 1 " _
            & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " _
            & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPRODUCCION, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " _
            & " END " _
            & " CLOSE CURSORORDENPRODUCCION " _
            & " DEALLOCATE CURSORORDENPRODUCCION " _
            & " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 2 Then


            ' Tipo 2: one entry per branch and distinct stored FECHAOP value, in the main currency
            ' with today's converted rates, with comments carrying the date in style 103
            ' (dd/mm/yyyy). Both detail queries repeat every order filter plus the group's date
            ' and branch, so only unlinked, fully-accounted orders add up. The third cursor links
            ' those orders only after the lines exist, since a linked order would fail the detail
            ' filter. condicionesProduccion appears in four queries here, so it may only use OP, P
            ' and S; P is the produced product everywhere except the ORDEN 2 query, where it is
            ' the raw material.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " _
                  & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " _
                  & " DECLARE @CODSUCURSALOP NUMERIC(9) " _
                  & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " _
                  & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " _
                  & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " _
                  & " DECLARE @CENTROCOSTO NUMERIC(18) " _
                  & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " _
                  & " DECLARE @CODASIENTO NUMERIC(18) " _
                  & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " _
                  & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " _
                  & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " _
                  & " DECLARE @CODSISTEMAS NUMERIC(18) " _
                  & " DECLARE @CODMODULO NUMERIC(18) " _
                  & " DECLARE @CODDETASIENTO NUMERIC(18) " _
                  & " DECLARE @CUENTA NUMERIC(18) " _
                  & " DECLARE @IMPORTE NUMERIC(18,5) " _
                  & " DECLARE @CONTADOR NUMERIC(18) " _
                  & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " _
                  & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " _
                  & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " _
                  & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " _
                  & " SET @CONTADOR = 0 " _
                  & " SET @CODEMPRESA = " & codEmpresa & " " _
                  & " SET @CODUSUARIO = " & codUsuario & " " _
                  & " SET @CENTROCOSTO =  " & CodCentroCosto & " " _
                  & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " _
                  & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " _
                  & " SET @COTIZACION1P = " & cotizacion1 & " " _
                  & " SET @COTIZACION2P = " & cotizacion2 & " " _
                  & " SET @CODSUCURSAL = " & CodSucursal & " " _
                  & " /*ORDEN DE PRODUCCION*/ " _
                  & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " _
                  & " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " _
                  & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " _
                  & " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " _
                  & " FROM ORDENPRODUCCIONDERIVADO OP " _
                  & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
                  & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
                  & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
                  & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
                  & " " & condicionesProduccion & " " _
                  & " AND P.CUENTAMERCADERIA IS NOT NULL " _
                  & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
                  & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
                  & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
                  & " GROUP BY OP.FECHAOP, OP.CODSUCURSAL " _
                  & " ORDER BY ORDENFECHA, NUMSUCURSALOP " _
                  & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " _
                  & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " _
                  & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " _
                  & " SET @CODMODULO = " & CodModulo & " " _
                  & " OPEN CURSORORDENPRODUCCION " _
                  & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " _
                  & " WHILE @@FETCH_STATUS = 0 " _
                  & " BEGIN " _
                  & " SET @CONTADOR = @CONTADOR + 1 " _
                  & " /*MOVIASIENTO*/ " _
                  & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
                  & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " _
                  & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " _
                  & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAOP, @COTIZACION1P,@COTIZACION2P) " _
                  & " SET @SUMADEBE = 0 " _
                  & " SET @SUMAHABER = 0 " _
                  & " SET @DIFERENCIA = 0 " _
                  & " SET @CODDETASIENTO = 0 " _
                  & " SET @COMENTARIOD = 'Orden de Produccion de Derivados del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " _
                  & " SET @COMENTARIOH = 'Orden de Produccion de Derivados del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " _
                  & " DECLARE CURSORDETALLE CURSOR STATIC FOR " _
                  & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
                  & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
                  & " FROM ORDENPRODUCCIONDERIVADO OP " _
                  & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
                  & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
                  & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
                  & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
                  & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " _
                  & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
                  & " " & condicionesProduccion & " " _
                  & " AND P.CUENTAMERCADERIA IS NOT NULL " _
                  & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
                  & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
                  & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
                  & " GROUP BY P.CUENTAMERCADERIA " _
                  & " UNION ALL " _
                  & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
                  & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
                  & " FROM ORDENPRODUCCIONDERIVADO OP " _
                  & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
                  & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " _
                  & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
                  & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
                  & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " _
                  & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
                  & " " & condicionesProduccion & " " _
                  & " AND P.CUENTAMERCADERIA IS NOT NULL " _
                  & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
                  & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
                  & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
                  & " GROUP BY P.CUENTAMERCADERIA " _
                  & " ORDER BY ORDEN, CODPLANCUENTA " _
                  & " OPEN CURSORDETALLE " _
                  & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
                  & " WHILE @@FETCH_STATUS = 0 " _
                  & " BEGIN " _
                  & " IF @ORDEN = 1 " _
                  & " BEGIN " _
                  & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
                  & " /*MoviAsientoDet Debe */ " _
                  & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
                  & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " _
                  & " SET @ULTIMALINEADEBE = @CODDETASIENTO " _
                  & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " _
                  & " END " _
                  & " ELSE " _
                  & " BEGIN " _
                  & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
                  & " /*MoviAsientoDet Haber */ " _
                  & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
                  & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " _
                  & " SET @ULTIMALINEAHABER = @CODDETASIENTO " _
                  & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " _
                  & " END " _
                  & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
                  & " END " _
                  & " CLOSE CURSORDETALLE " _
                  & " DEALLOCATE CURSORDETALLE " _
                  & " IF @SUMADEBE > @SUMAHABER " _
                  & " BEGIN " _
                  & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " _
                  & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " _
                  & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " _
                  & " END " _
                  & " IF @SUMADEBE < @SUMAHABER " _
                  & " BEGIN " _
                  & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " _
                  & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " _
                  & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " _
                  & " END " _
                  & " SET @SUMADEBE = 0 " _
                  & " SET @SUMAHABER = 0 " _
                  & " SET @DIFERENCIA = 0 " _
                  & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " _
                  & " FOR " _
                  & " SELECT DISTINCT (OP.CODORDENPRODUCCION) AS CODOP " _
                  & " FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPD " _
                  & " INNER JOIN ORDENPRODUCCIONDERIVADO OP ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " _
                  & " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " _
                  & " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
                  & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " _
                  & " WHERE OP.CODEMPRESA =  " _
                  & " @CODEMPRESA " _
                  & " AND P.CUENTAMERCADERIA IS NOT NULL " _
                  & " AND PP.CUENTAMERCADERIA IS NOT NULL " _
                  & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " _
                  & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
                  & " " & condicionesProduccion & " " _
                  & " AND (SELECT COUNT(M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = OP.CODORDENPRODUCCION) = 0 " _
                  & " AND (SELECT COUNT(MPF.CODPRODUCTOMATERIAPRIMA) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMATERIAPRIMA = PPF.CODPRODUCTO " _
                  & " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
                  & " OPEN CURSORMOVIASIENTOMOVI " _
                  & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " _
                  & " WHILE @@FETCH_STATUS = 0 " _
                  & " BEGIN " _
                  & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCIONDERIVADO, CODASIENTO) " _
                  & " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " _
                  & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " _
                  & " END " _
                  & " CLOSE CURSORMOVIASIENTOMOVI " _
                  & " DEALLOCATE CURSORMOVIASIENTOMOVI " _
                  & " SET @CODASIENTO = @CODASIENTO + 1 " _
                  & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " _
                  & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " _
                  & " END " _
                  & " CLOSE CURSORORDENPRODUCCION " _
                  & " DEALLOCATE CURSORORDENPRODUCCION " _
                  & " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 3 Then
            ' Tipo 3: one entry per branch and calendar month; the fetched @FECHAOP is the latest
            ' order date in that group and is used for its month and year. The entry date is the
            ' text built from the day DBO.FNULTIMODIAMES returns plus month and year, e.g. a
            ' return of 30 for month 6 gives 30/6/ followed by the year. Comments use
            ' DATENAME(MONTH, @FECHAOP), whose month name follows the session language. Detail and
            ' link queries match MONTH and YEAR with the group, and links are again written after
            ' the lines, keeping the same reason as Tipo 2.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " _
            & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " _
            & " DECLARE @CODSUCURSALOP NUMERIC(9) " _
            & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " _
            & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " _
            & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " _
            & " DECLARE @CENTROCOSTO NUMERIC(18) " _
            & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " _
            & " DECLARE @CODASIENTO NUMERIC(18) " _
            & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " _
            & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " _
            & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " _
            & " DECLARE @CODSISTEMAS NUMERIC(18) " _
            & " DECLARE @CODMODULO NUMERIC(18) " _
            & " DECLARE @CODDETASIENTO NUMERIC(18) " _
            & " DECLARE @CUENTA NUMERIC(18) " _
            & " DECLARE @IMPORTE NUMERIC(18,5) " _
            & " DECLARE @CONTADOR NUMERIC(18) " _
            & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " _
            & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " _
            & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " _
            & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10), @ANO AS INT " _
            & " SET @CONTADOR = 0 " _
            & " SET @CODEMPRESA = " & codEmpresa & " " _
            & " SET @CODUSUARIO =  " & codUsuario & " " _
            & " SET @CENTROCOSTO =  " & CodCentroCosto & " " _
            & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " _
            & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " _
            & " SET @COTIZACION1P = " & cotizacion1 & " " _
            & " SET @COTIZACION2P = " & cotizacion2 & " " _
            & " SET @CODSUCURSAL = " & CodSucursal & " " _
            & " SET @ANO = YEAR(CAST('" & Replace(FechaHasta, "'", "''") & "' AS DATETIME)) " _
            & " /*ORDEN DE PRODUCCION*/ " _
            & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " _
            & " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " _
            & " MAX(MONTH(OP.FECHAOP)) AS MES, " _
            & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " _
            & " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
            & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
            & " " & condicionesProduccion & " " _
            & " AND P.CUENTAMERCADERIA IS NOT NULL " _
            & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
            & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
            & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
            & " GROUP BY YEAR(OP.FECHAOP), MONTH(OP.FECHAOP), OP.CODSUCURSAL " _
            & " ORDER BY ORDENFECHA, NUMSUCURSALOP " _
            & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " _
            & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " _
            & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " _
            & " SET @CODMODULO =  " & CodModulo & " " _
            & " OPEN CURSORORDENPRODUCCION " _
            & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " _
            & " WHILE @@FETCH_STATUS = 0 " _
            & " BEGIN " _
            & " SET @CONTADOR = @CONTADOR + 1 " _
            & " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAOP),YEAR(@FECHAOP)) " _
            & " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAOP)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAOP)) " _
            & " /*MOVIASIENTO*/ " _
            & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
            & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " _
            & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " _
            & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAASIENTO, @COTIZACION1P,@COTIZACION2P) " _
            & " SET @SUMADEBE = 0 " _
            & " SET @SUMAHABER = 0 " _
            & " SET @DIFERENCIA = 0 " _
            & " SET @CODDETASIENTO = 0 " _
            & " SET @COMENTARIOD = 'Orden de Produccion de Derivados de ' + DATENAME(MONTH, @FECHAOP) " _
            & " SET @COMENTARIOH = 'Orden de Produccion de Derivados de ' + DATENAME(MONTH, @FECHAOP) " _
            & " DECLARE CURSORDETALLE CURSOR STATIC FOR " _
            & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
            & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " _
            & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
            & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " _
            & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " _
            & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
            & " " & condicionesProduccion & " " _
            & " AND P.CUENTAMERCADERIA IS NOT NULL " _
            & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
            & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
            & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
            & " GROUP BY P.CUENTAMERCADERIA " _
            & " UNION ALL " _
            & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " _
            & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " _
            & " FROM ORDENPRODUCCIONDERIVADO OP " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " _
            & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE OP.CODEMPRESA = @CODEMPRESA " _
            & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " _
            & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " _
            & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
            & " " & condicionesProduccion & " " _
            & " AND P.CUENTAMERCADERIA IS NOT NULL " _
            & " AND ISNULL((SELECT (M.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = (OP.CODORDENPRODUCCION)),0) = 0 " _
            & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
            & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
            & " GROUP BY P.CUENTAMERCADERIA " _
            & " ORDER BY ORDEN, CODPLANCUENTA " _
            & " OPEN CURSORDETALLE " _
            & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
            & " WHILE @@FETCH_STATUS = 0 " _
            & " BEGIN " _
            & " IF @ORDEN = 1 " _
            & " BEGIN " _
            & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
            & " /*MoviAsientoDet Debe */ " _
            & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
            & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " _
            & " SET @ULTIMALINEADEBE = @CODDETASIENTO " _
            & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " _
            & " END " _
            & " ELSE " _
            & " BEGIN " _
            & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
            & " /*MoviAsientoDet Haber */ " _
            & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
            & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " _
            & " SET @ULTIMALINEAHABER = @CODDETASIENTO " _
            & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " _
            & " END " _
            & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
            & " END " _
            & " CLOSE CURSORDETALLE " _
            & " DEALLOCATE CURSORDETALLE " _
            & " IF @SUMADEBE > @SUMAHABER " _
            & " BEGIN " _
            & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " _
            & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " _
            & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " _
            & " END " _
            & " IF @SUMADEBE < @SUMAHABER " _
            & " BEGIN " _
            & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " _
            & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " _
            & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " _
            & " END " _
            & " SET @SUMADEBE = 0 " _
            & " SET @SUMAHABER = 0 " _
            & " SET @DIFERENCIA = 0 " _
            & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " _
            & " FOR " _
            & " SELECT DISTINCT (OP.CODORDENPRODUCCION) AS CODOP " _
            & " FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPD " _
            & " INNER JOIN ORDENPRODUCCIONDERIVADO OP ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " _
            & " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " _
            & " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " _
            & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE OP.CODEMPRESA =  " _
            & " @CODEMPRESA " _
            & " AND P.CUENTAMERCADERIA IS NOT NULL " _
            & " AND PP.CUENTAMERCADERIA IS NOT NULL " _
            & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " _
            & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " _
            & " AND OP.CODSUCURSAL = @CODSUCURSALOP " _
            & " " & condicionesProduccion & " " _
            & " AND (SELECT COUNT(CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCIONDERIVADO = OP.CODORDENPRODUCCION) = 0 " _
            & " AND (SELECT COUNT(MPF.CODPRODUCTOMATERIAPRIMA) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMATERIAPRIMA = PPF.CODPRODUCTO " _
            & " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " _
            & " OPEN CURSORMOVIASIENTOMOVI " _
            & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " _
            & " WHILE @@FETCH_STATUS = 0 " _
            & " BEGIN " _
            & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCIONDERIVADO, CODASIENTO) " _
            & " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " _
            & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " _
            & " END " _
            & " CLOSE CURSORMOVIASIENTOMOVI " _
            & " DEALLOCATE CURSORMOVIASIENTOMOVI " _
            & " SET @CODASIENTO = @CODASIENTO + 1 " _
            & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " _
            & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " _
            & " END " _
            & " CLOSE CURSORORDENPRODUCCION " _
            & " DEALLOCATE CURSORORDENPRODUCCION " _
            & " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from creating the connection to committing runs inside this Try, so any
        ' failure lands in the Catch and the method returns a message instead of throwing; the
        ' rate lookup above is outside it.
        Try

            ' A new ser object is made on every call, and the outer Finally uses this same object
            ' to close the connection.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' The connection used below comes from Abrir and is handed back to Cerrar in the outer
            ' Finally on every path; BeginTransaction needs it already open.
            cnn = ser.Abrir

            ' Every insert and update in the batch belongs to this transaction, so they are kept
            ' or discarded together; the same name is passed to Rollback in the Catch.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionOrdenProd.")

            ' cmd is reused across calls, so its Connection is reassigned each time to point at
            ' this call's connection.
            cmd.Connection = cnn
            ' SqlCommand will not run on a connection that has a pending transaction unless the
            ' command is enlisted in it, so this line is required for the batch to execute at all.
            cmd.Transaction = myTrans
            ' The text is whichever batch Tipo selected; codes, rates and condicionesProduccion
            ' are already written into it, and no SqlParameter objects are added here.
            cmd.CommandText = sql
            ' The value is in seconds; the batch walks nested cursors over every qualifying order,
            ' so it can run far longer than the 30-second default.
            cmd.CommandTimeout = 300000

            ' Runs the whole batch; the inserts and balancing updates happen on the server while
            ' it executes, and the one result set is the closing SELECT of @CONTADOR.
            dr = cmd.ExecuteReader

            ' Chosen from the count below and returned only after the commit succeeds.
            Dim mensaje As String = ""

            ' This inner Try exists so the reader is closed whatever happens while reading the
            ' count.
            Try
                ' On success the batch yields exactly one row, so a single Read reaches CONTADOR.
                dr.Read()
                ' CONTADOR comes back as a NUMERIC value and is converted implicitly to Long on
                ' assignment.
                cantidadregistros = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrown unchanged so the outer Catch shows it and rolls back; the Finally below
                ' still closes the reader first.
                Throw

            Finally
                ' The reader must be closed before Commit or Rollback, because the connection
                ' cannot run other commands while a SqlDataReader on it is open.
                dr.Close()
            End Try

            ' Zero means the header cursor found no qualifying order or group, e.g. every
            ' candidate is already linked in MOVIASIENTOMOVI or uses raw material without
            ' CUENTAMERCADERIA.
            If cantidadregistros = 0 Then
                ' The transaction is still committed in this case; with nothing inserted the
                ' commit keeps nothing.
                mensaje = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                ' detalleDevolucion is set outside this method; when true the message shows the
                ' number of entries, which for Tipo 2 and 3 counts groups rather than orders.
                mensaje = "Se han Integrado " & cantidadregistros & " Comprobantes..."
            Else
                ' Any other non-zero count gets this fixed text without the number.
                mensaje = "Registros Generados..."
            End If

            ' Commit runs only after the count is read and the reader closed; from here the new
            ' entries and their MOVIASIENTOMOVI links are kept.
            myTrans.Commit()

            ' Reached only after a successful commit; every failure above goes to the Catch
            ' instead.
            Return mensaje


        Catch Err As Exception
            ' Err.ToString includes the exception type, message and stack trace; the rollback
            ' below runs only once the user closes this box.
            MsgBox(Err.ToString)
            ' Rollback can fail on its own, for example when myTrans is Nothing or its transaction
            ' has already ended; that failure is caught here so the method still returns a
            ' message.
            Try
                ' Rolls back by the name given at BeginTransaction, undoing every insert and
                ' update the batch made.
                myTrans.Rollback("IntegracionOrdenProd.")
            Catch excn As Exception
                ' Both paths return the same text; this test only decides whether it is returned
                ' here or by the Return after this Try.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Reached when the rollback succeeded, or when it failed and myTrans or its connection
            ' was Nothing.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit, including the Return statements inside Try and Catch, handing
            ' the connection back to Cerrar.
            ser.Cerrar(cnn)

        End Try

    End Function

#End Region


End Class
End Namespace
