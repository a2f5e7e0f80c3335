Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Builds one T-SQL batch, chosen by Tipo, that turns production orders not yet posted into
    ''' accounting entries (MOVIASIENTO headers and MOVIASIENTODET lines) and links each order to
    ''' its entry in MOVIASIENTOMOVI. It then runs the batch in one transaction and returns a
    ''' message for the user. condicionesProduccion is pasted verbatim after the company filter in
    ''' every WHERE clause, so it must be empty or a fragment that starts with AND.
    ''' candecimalesimporte, codMonedaPrincipal and CodSucursal are written into SQL variables only
    ''' in the Tipo 2 and 3 batches.
    ''' </summary>
    Public Function OrdenProduccionBalanceados(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesProduccion As String, ByVal Tipo As Byte) As String
        ' Number of entry headers reported by the batch's final SELECT. Zero selects the "nothing
        ' to integrate" message.
        Dim contador As Long

        dt = New DataTable
        ' Reads today's rates for the main currency, passing the date as a string in the current
        ' culture's short format. Row 0 of the table named "Table" is read without a check, so an
        ' empty result throws here. That is outside the Try, so the exception reaches the caller
        ' instead of the error-message path.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The Replace calls below assume that '.' groups thousands and ',' marks decimals in the
        ' text of this column, because that is how they rewrite it.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' The order of the two steps matters. Removing '.' first turns "6.850,50" into "6850,50",
        ' then ',' becomes '.', giving "6850.50" as a SQL literal. In the reverse order the result
        ' would be "685050". A value with no comma only loses its dots.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate gets the same rewrite. Both rewritten strings are spliced unquoted into
        ' the Tipo 2 and 3 batches as @COTIZACION1P and @COTIZACION2P, so they must be valid
        ' numeric literals. Tipo 1 ignores them and uses each order's own rates.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' A Tipo other than 1, 2 or 3 leaves sql empty. ExecuteReader then fails on the empty
        ' CommandText, and the catch below returns the generic error text.
        sql = ""

        ' Tipo picks the grouping: 1 makes one entry per order, 2 one per FECHAOP and branch, 3
        ' one per year, month and branch. Each batch scans orders of @CODEMPRESA whose product
        ' rows have CUENTAMERCADERIA, whose raw materials all have one, and that have no
        ' MOVIASIENTOMOVI row yet. The outer cursor is STATIC, so its row set is fixed at OPEN
        ' even though the loop writes to MOVIASIENTOMOVI, which that filter reads. @CODASIENTO and
        ' @NUMMOVIMIENTO start at MAX+1 over MOVIASIENTO and rise by one per header. The final
        ' SELECT returns the header count.
        If Tipo = 1 Then
            ' For each order, the header uses that order's CODMONEDA, COTIZACION1/2 and FECHAOP. A
            ' UNION ALL builds the detail rows. ORDEN 1 groups the order's material rows by the
            ' finished product's account and becomes debit lines. ORDEN 2 groups them by the raw
            ' material's account and becomes credit lines. Each amount is
            ' SUM(CANTIDAD*COSTO*COTIZACION1) rounded to whole units, and CODDETASIENTO counts
            ' from 1 within the entry. Any gap is then added to the last line of the smaller side:
            ' debits 100.4 and 200.4 become 100+200=300, a credit of 300.8 becomes 301, so the
            ' last debit line goes from 200 to 201.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " /*ORDEN DE PRODUCCION*/ " & vbCrLf & _
                  " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(OP.CODSUCURSAL) AS CODSUCURSALOP, " & vbCrLf & _
                  " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
                  " OP.CODORDENPRODUCCION AS CODORDENPRODUCCION, " & vbCrLf & _
                  " RTRIM(MAX(OP.NUMEROOP)) AS NUMEROOP, " & vbCrLf & _
                  " MAX(OP.CODMONEDA) AS CODMONEDA, MAX(OP.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
                  " MAX(OP.COTIZACION2) AS COTIZACION2 " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY OP.CODORDENPRODUCCION " & vbCrLf & _
                  " ORDER BY ORDENFECHA, NUMEROOP " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORORDENPRODUCCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPRODUCCION, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @CODMONEDA, @FECHAOP, @COTIZACION1,@COTIZACION2) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Orden de Produccion Nº: ' + @NUMEROOP " & vbCrLf & _
                  " SET @COMENTARIOH = 'Orden de Produccion Nº: ' + @NUMEROOP " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE OP.CODORDENPRODUCCION = @CODORDENPRODUCCION " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE OP.CODORDENPRODUCCION = @CODORDENPRODUCCION " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN, CODPLANCUENTA " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Debe */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Haber */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDETALLE " & vbCrLf & _
                  " DEALLOCATE CURSORDETALLE " & vbCrLf & _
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
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPRODUCCION, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORORDENPRODUCCION " & vbCrLf & _
                  " DEALLOCATE CURSORORDENPRODUCCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 2 Then
            ' Tipo 2 makes one entry per distinct FECHAOP and branch, ordered by date and then
            ' branch number. Orders share an entry only when their FECHAOP values compare equal.
            ' The header takes the main currency and the rates read at the top of the method, and
            ' its comment shows the date in style 103 (dd/mm/yyyy). Both detail halves repeat the
            ' outer filters, narrowed to that date and branch. Linking runs only after the lines
            ' and balancing are done: a second cursor finds the qualifying orders of that date and
            ' branch and writes one MOVIASIENTOMOVI row for each, all pointing to the same
            ' CODASIENTO.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =   " & CStr(candecimalesimporte) & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & "  " & vbCrLf & _
                  " SET @CODSUCURSAL = " & CodSucursal & "  " & vbCrLf & _
                  " /*ORDEN DE PRODUCCION*/ " & vbCrLf & _
                  " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " & vbCrLf & _
                  " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
                  " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY OP.FECHAOP, OP.CODSUCURSAL " & vbCrLf & _
                  " ORDER BY ORDENFECHA, NUMSUCURSALOP " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORORDENPRODUCCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAOP, @COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Orden de Produccion del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " & vbCrLf & _
                  " SET @COMENTARIOH = 'Orden de Produccion del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN, CODPLANCUENTA " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Debe */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Haber */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDETALLE " & vbCrLf & _
                  " DEALLOCATE CURSORDETALLE " & vbCrLf & _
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
                  " SELECT DISTINCT (OP.CODORDENPRODUCCION) AS CODOP " & vbCrLf & _
                  " FROM ORDENPRODUCCIONMATERIAPRIMA OPD " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCION OP ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA =   @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODORDENPRODUCCION) FROM MOVIASIENTOMOVI WHERE CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MPF.CODPRODUCTOMATERIAPRIMA) FROM ORDENPRODUCCIONMATERIAPRIMA MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMATERIAPRIMA = PPF.CODPRODUCTO " & vbCrLf & _
                  " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORORDENPRODUCCION " & vbCrLf & _
                  " DEALLOCATE CURSORORDENPRODUCCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 3 Then
            ' Tipo 3 makes one entry per year, month and branch. The header date is text built as
            ' day/month/year from DBO.FNULTIMODIAMES's result for that month and year, with no
            ' zero padding, so day D, month M and year Y give 'D/M/Y'. The comment uses
            ' DATENAME(MONTH), so the month name follows the session language. Detail lines and
            ' links match orders by the MONTH and YEAR of FECHAOP plus the branch. @FECHAOP holds
            ' the group's latest order date, so these tests land in the same month as the outer
            ' row.
            sql = " DECLARE @CODORDENPRODUCCION NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =   " & CStr(candecimalesimporte) & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & "  " & vbCrLf & _
                  " SET @CODSUCURSAL = " & CodSucursal & "  " & vbCrLf & _
                  " /*ORDEN DE PRODUCCION*/ " & vbCrLf & _
                  " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " & vbCrLf & _
                  " MAX(MONTH(OP.FECHAOP)) AS MES, " & vbCrLf & _
                  " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
                  " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY YEAR(OP.FECHAOP), MONTH(OP.FECHAOP), OP.CODSUCURSAL " & vbCrLf & _
                  " ORDER BY ORDENFECHA, NUMSUCURSALOP " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORORDENPRODUCCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAOP),YEAR(@FECHAOP)) " & vbCrLf & _
                  " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAOP)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAOP)) " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAASIENTO, @COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Orden de Produccion de ' + DATENAME(MONTH, @FECHAOP) " & vbCrLf & _
                  " SET @COMENTARIOH = 'Orden de Produccion de ' + DATENAME(MONTH, @FECHAOP) " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbCrLf & _
                  " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM ORDENPRODUCCION OP " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OP.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODUCCION = (OP.CODORDENPRODUCCION)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN, CODPLANCUENTA " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Debe */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Haber */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDETALLE " & vbCrLf & _
                  " DEALLOCATE CURSORDETALLE " & vbCrLf & _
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
                  " SELECT DISTINCT (OP.CODORDENPRODUCCION) AS CODOP " & vbCrLf & _
                  " FROM ORDENPRODUCCIONMATERIAPRIMA OPD " & vbCrLf & _
                  " INNER JOIN ORDENPRODUCCION OP ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMATERIAPRIMA = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE OP.CODEMPRESA =   @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbCrLf & _
                  " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODORDENPRODUCCION) FROM MOVIASIENTOMOVI WHERE CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MPF.CODPRODUCTOMATERIAPRIMA) FROM ORDENPRODUCCIONMATERIAPRIMA MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMATERIAPRIMA = PPF.CODPRODUCTO " & vbCrLf & _
                  " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODUCCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODORDENPRODUCCION, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPRODUCCION " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORORDENPRODUCCION " & vbCrLf & _
                  " DEALLOCATE CURSORORDENPRODUCCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from connecting to committing sits inside this block. Any failure in the
        ' batch, the read or the commit therefore ends in the rollback path and returns an error
        ' string instead of throwing to the caller.
        Try
            ' ser supplies the connection here and receives it back in the Finally below.
            ser = New BD.ABD
            ' If Abrir throws, cnn keeps this unopened instance, and that is what Cerrar receives
            ' in the Finally.
            cnn = New SqlConnection
            ' The returned connection goes straight into BeginTransaction, so Abrir must hand it
            ' back already open.
            cnn = ser.Abrir
            ' Snapshot isolation only works when the database allows it; otherwise an error is
            ' raised and the catch path runs. Inside the batch, reads see one consistent snapshot,
            ' including the MAX+1 reads for CODASIENTO and NUMMOVIMIENTO. The transaction name
            ' given here is reused by the Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionOrdenProd.")
            ' cmd is a class-level command. SqlClient refuses to run a command on a connection
            ' with a pending transaction unless the command is enlisted in it, so both Connection
            ' and Transaction must be set.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' The whole batch goes to the server as one text command. Every cursor loop, insert
            ' and update runs there, and only the final SELECT returns data.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 allows about 83 hours (300000 /
            ' 3600 ≈ 83.3) before the client stops waiting.
            cmd.CommandTimeout = 300000
            ' The batch's INSERT and UPDATE statements produce no result sets, so the first result
            ' set this reader sees is the one-row SELECT @CONTADOR at the end.
            dr = cmd.ExecuteReader
            ' Text returned to the caller when the commit succeeds.
            Dim msg As String = ""
            ' This inner block makes sure the reader is closed before the commit, even when
            ' reading the count fails.
            Try
                ' The return value of Read is not checked. If no row came back, the indexer on the
                ' next line throws and the outer catch rolls back.
                dr.Read()
                ' CONTADOR is NUMERIC(18) in SQL, so it arrives as a Decimal and is converted
                ' implicitly to Long. It counts headers, so in Tipo 2 and 3 it can be smaller than
                ' the number of orders posted.
                contador = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrowing keeps the original exception, so the outer catch can show it and roll
                ' back. The Finally still closes the reader first.
                Throw
            Finally
                ' The reader must be closed before Commit, because SqlClient will not commit a
                ' transaction while a data reader on its connection is still open.
                dr.Close()
            End Try

            ' Zero means the outer cursor found no group to post. The transaction is still
            ' committed below, with nothing written.
            If contador = 0 Then
                ' Shown when there was nothing to post.
                msg = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a class-level flag that this method never sets. It only
                ' chooses between a message with the count and a generic one.
                If detalleDevolucion Then
                    ' For example, contador 3 gives "Se han Integrado 3 Comprobantes...".
                    msg = "Se han Integrado " & CStr(contador) & " Comprobantes..."
                Else
                    ' The generic text, used when the flag is off.
                    msg = "Registros Generados..."
                End If
            End If

            ' The commit happens only after the count has been read and the reader closed. An
            ' exception here also lands in the catch and triggers the rollback attempt.
            myTrans.Commit()
            Return msg
        Catch ex As Exception
            ' Shows the full exception text, stack trace included, in a modal box before rolling
            ' back. The method does not continue until the user dismisses it.
            MsgBox(ex.ToString)
            ' The rollback can itself fail, for example when the transaction never started in this
            ' call, so it has its own guard.
            Try
                ' Uses the same name passed to BeginTransaction. If the failure happened before
                ' BeginTransaction, myTrans was not set by this call, and a failing rollback is
                ' caught below.
                myTrans.Rollback("IntegracionOrdenProd.")
            Catch ex3 As Exception
                ' The caller gets the same error text either way. This branch returns it early
                ' when the transaction still has a connection; otherwise control falls through to
                ' the return after this Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    ' Same text as the return after the inner Try.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Reached after a rollback that succeeded or failed. Only this fixed text goes back,
            ' not the exception.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after every Return in this block, on both success and error paths, so the
            ' connection always goes back to ser for closing.
            ser.Cerrar(cnn)
        End Try

    End Function


End Class
End Namespace
