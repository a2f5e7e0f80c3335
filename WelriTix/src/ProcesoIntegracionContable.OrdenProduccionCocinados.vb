Imports System.Data.SqlClient
Imports Funcion.sentFunciones
Imports BD.ABD

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

    ''' <summary>
    ''' Builds one T-SQL batch that turns production orders in ORDENPRODCOCINADO not yet linked in
    ''' MOVIASIENTOMOVI into accounting entries, and returns a message giving how many entries it
    ''' created. Tipo picks the grouping: 1 makes an entry per order in that order's currency and
    ''' rates, 2 one per order date and branch, and 3 one per month and branch. Tipo 2 and 3 use
    ''' codMonedaPrincipal and the rates read for today. Each entry is a MOVIASIENTO header,
    ''' balanced debit and credit lines in MOVIASIENTODET, and MOVIASIENTOMOVI links that keep its
    ''' orders out of later runs. Everything runs in one transaction, committed after the count is
    ''' read and, when nonzero, audited.
    ''' </summary>
    Public Function OrdenProduccionCocinados(ByVal codEmpresa As Int64, ByVal codUsuario As Int64, ByVal CodModulo As Int64, _
                                             ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Int64, _
                                             ByVal CodSucursal As Int64, ByVal CodCentroCosto As Int64, ByVal condicionesProduccion As String, _
                                             ByVal Tipo As Byte, ByVal FechaHasta As String) As String
        ' cant receives the @CONTADOR value the batch selects at its end. That value counts
        ' MOVIASIENTO headers inserted, one per row of the outer cursor, so under Tipo 2 and 3 it
        ' is the number of grouped entries rather than the number of orders.
        Dim cant As Int64
        dt = New DataTable
        ' The rate row is looked up for codMonedaPrincipal at the current date, and only row 0 of
        ' table "Table" is read. An empty result throws here, before the Try further down, so the
        ' exception goes straight to the caller without the message box or the error text.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' The rate is handled as text with '.' as thousands separator and ',' as decimal mark, and
        ' it is later pasted unquoted into SQL. Dots must be removed before the comma is turned
        ' into a dot: "1.234,56" becomes "1234.56", while the reverse order would give "123456".
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate gets the same conversion. Both converted values are spliced only into
        ' the Tipo 2 and 3 batches and passed to the audit call; Tipo 1 headers take each order's
        ' own COTIZACION1 and COTIZACION2 instead.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' sql stays empty when Tipo is not 1, 2 or 3. An empty CommandText makes ExecuteReader
        ' throw, so such calls end in the Catch branch and return the generic error text.
        sql = ""
        ' Tipo 1 builds one entry per production order, with the header taking that order's
        ' branch, currency, exchange rates and FECHAOP.
        If Tipo = 1 Then
            sql = " DECLARE @CODORDENPROD NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine
            sql = sql & " DECLARE @CODASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbNewLine
            sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODMODULO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CUENTA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbNewLine
            sql = sql & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbNewLine
            sql = sql & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " & vbNewLine
            sql = sql & " SET @CONTADOR = 0 " & vbNewLine
            ' The Int64 arguments are concatenated as bare numeric literals into SET statements,
            ' so they need no quoting. Every later query refers to @CODEMPRESA instead of
            ' repeating the value.
            sql = sql & " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine
            sql = sql & " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine
            sql = sql & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine
            sql = sql & " /*ORDEN DE PRODUCCION*/ " & vbNewLine
            ' STATIC takes a snapshot of the qualifying orders when the cursor opens. This matters
            ' because the loop inserts into MOVIASIENTOMOVI, which the cursor's own filter reads,
            ' so the set being walked stays fixed while links are added.
            sql = sql & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbNewLine
            ' Grouping by CODORDENPROD yields one row per order. The MAX calls only collapse the
            ' repeated header values produced by the joins to line, product and branch rows.
            sql = sql & " SELECT MAX(OP.CODSUCURSAL) AS CODSUCURSALOP, " & vbNewLine
            sql = sql & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbNewLine
            sql = sql & " OP.CODORDENPROD AS CODORDENPROD, " & vbNewLine
            sql = sql & " RTRIM(MAX(OP.NUMEROOP)) AS NUMEROOP, " & vbNewLine
            sql = sql & " MAX(OP.CODMONEDA) AS CODMONEDA, MAX(OP.COTIZACION1) AS COTIZACION1, " & vbNewLine
            sql = sql & " MAX(OP.COTIZACION2) AS COTIZACION2 " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            ' condicionesProduccion is pasted raw after the company test, so it must be empty or
            ' begin with AND. Every "FECHA" in it becomes "OP.FECHAOP", so a caller writes e.g.
            ' "AND FECHA BETWEEN ...". Any other text containing FECHA is rewritten as well.
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            ' An order is kept when at least one of its lines has a CODPRODUCTO product with a
            ' CUENTAMERCADERIA. The link test that follows passes only orders with no
            ' MOVIASIENTOMOVI row, because it yields 0 when the subquery finds nothing.
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            ' Any line whose CODPRODUCTOMP product has no CUENTAMERCADERIA excludes the whole
            ' order. This keeps an order from being integrated with a credit side that lacks an
            ' account.
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " GROUP BY OP.CODORDENPROD " & vbNewLine
            ' Ordering by date and then order number makes CODASIENTO and NUMMOVIMIENTO, which are
            ' handed out in fetch order, increase chronologically.
            sql = sql & " ORDER BY ORDENFECHA, NUMEROOP " & vbNewLine
            ' Both numbers are read once as MAX + 1 over the whole MOVIASIENTO table, regardless
            ' of company, and advanced by one at the end of each loop pass. For example, a highest
            ' CODASIENTO of 500 gives entries 501, 502 and so on.
            sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            ' @CODSISTEMAS is the highest CODSISTEMAS among the company's SISTEMAS rows with
            ' NUMSISTEMAS '2'. If there is no such row it is NULL, and every header receives NULL.
            sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine
            sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbNewLine

            sql = sql & " OPEN CURSORORDENPRODUCCION " & vbNewLine
            ' The INTO list must follow the select list column for column. ORDENFECHA therefore
            ' lands in @FECHAOP, which later becomes the header's FECHAASIENTO.
            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPROD, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            ' The count rises once per header, before any line is written, and its final value is
            ' what the VB code reads back.
            sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine
            sql = sql & " /*MOVIASIENTO*/ " & vbNewLine
            ' The header takes the branch, currency, rates and date of the current order. FECGRA
            ' records the server's time of the insert through GETDATE().
            sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine
            sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine
            sql = sql & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbNewLine
            sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @CODMONEDA, @FECHAOP, @COTIZACION1,@COTIZACION2) " & vbNewLine
            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine
            ' Resetting the line counter per entry makes CODDETASIENTO start again at 1 for every
            ' CODASIENTO. The balancing UPDATEs depend on this, because they address a line by
            ' both numbers.
            sql = sql & " SET @CODDETASIENTO = 0 " & vbNewLine
            ' The debit and credit lines share this text, which carries the trimmed order number.
            ' @NUMEROOP holds at most 10 characters, so the result stays within VARCHAR(100).
            sql = sql & " SET @COMENTARIOD = 'Orden de Produccion de Cocinados Nº: ' + @NUMEROOP " & vbNewLine
            sql = sql & " SET @COMENTARIOH = 'Orden de Produccion de Cocinados Nº: ' + @NUMEROOP " & vbNewLine
            ' Both halves sum CANTIDAD × COSTO × the order's COTIZACION1 over the same lines. Part
            ' 1 groups by the account of the CODPRODUCTO product and part 2 by the account of the
            ' CODPRODUCTOMP product, so before rounding the two sides total the same. A line of 2
            ' units at cost 10.25 and rate 1 adds 20.5 to each side.
            sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine
            sql = sql & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE OP.CODORDENPROD = @CODORDENPROD " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            sql = sql & " UNION ALL " & vbNewLine
            sql = sql & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMP = P.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE OP.CODORDENPROD = @CODORDENPROD " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            ' Sorting by ORDEN places every debit row before every credit row. Line numbers
            ' therefore run debits first, and each remembered last line is the highest-numbered
            ' line of its side.
            sql = sql & " ORDER BY ORDEN, CODPLANCUENTA " & vbNewLine
            sql = sql & " OPEN CURSORDETALLE " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            ' Rows from part 1 (ORDEN 1) become IMPORTEDEBE lines, and every other row becomes an
            ' IMPORTEHABER line.
            sql = sql & " IF @ORDEN = 1 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Debe */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            ' The amount is rounded to whole units both in the insert and in the running total, so
            ' the total matches what is stored. ROUND(20.5, 0) gives 21, because SQL Server rounds
            ' halves away from zero.
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbNewLine
            ' The last debit line is remembered because it is the one that absorbs a rounding gap
            ' when credits exceed debits.
            sql = sql & " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " ELSE " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            ' Credit lines continue the same counter after the debits, so numbering is unbroken
            ' within the entry.
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Haber */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbNewLine
            sql = sql & " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORDETALLE " & vbNewLine
            sql = sql & " DEALLOCATE CURSORDETALLE " & vbNewLine
            ' Rounding each line separately can leave the two sides unequal, so the gap is added
            ' to the last line of the smaller side. For example, debits of 10.4 and 10.4 store 10
            ' + 10 = 20, while one credit of 20.8 stores 21; the second debit line then gets +1
            ' and becomes 11.
            sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbNewLine
            ' The UPDATE reaches exactly one line, identified by the entry number and the
            ' remembered CODDETASIENTO.
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " IF @SUMADEBE < @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbNewLine
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbNewLine
            sql = sql & " END " & vbNewLine

            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine

            sql = sql & " /*MOVIASIENTOMOVI*/ " & vbNewLine
            ' The link is written after the detail lines. It makes every later run's filter skip
            ' this order, while the STATIC outer cursor keeps the current run unaffected.
            sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODCOCINADO, CODASIENTO) " & vbNewLine
            sql = sql & " VALUES(@CODORDENPROD, @CODASIENTO) " & vbNewLine

            ' Both numbers advance only after the entry's header, lines and link have all used the
            ' current values.
            sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine

            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @CODORDENPROD, @NUMEROOP, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORORDENPRODUCCION " & vbNewLine
            sql = sql & " DEALLOCATE CURSORORDENPRODUCCION " & vbNewLine
            ' This is the only statement in the batch that returns rows. Its column name CONTADOR
            ' is what dr("CONTADOR") reads.
            sql = sql & " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 2 Then
            ' Tipo 2 builds one entry per distinct FECHAOP and branch. The header uses
            ' codMonedaPrincipal and the rates converted at the top, while amounts still multiply
            ' each line by its own order's COTIZACION1.
            sql = " DECLARE @CODORDENPROD NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine
            sql = sql & " DECLARE @CODASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbNewLine
            sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODMODULO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CUENTA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbNewLine
            sql = sql & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbNewLine
            sql = sql & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10) " & vbNewLine
            sql = sql & " SET @CONTADOR = 0 " & vbNewLine
            sql = sql & " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine
            sql = sql & " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine
            sql = sql & " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbNewLine
            'Decimales de los importes, Moneda de pago y Cotizaciones al Momento del Proceso
            sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbNewLine
            ' The principal currency and the converted rates go into SET statements as bare
            ' literals, which is why the rates were rewritten with a dot decimal.
            sql = sql & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbNewLine
            sql = sql & " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine
            sql = sql & " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine
            sql = sql & " SET @CODSUCURSAL = " & CodSucursal & " " & vbNewLine
            sql = sql & " /*ORDEN DE PRODUCCION*/ " & vbNewLine
            sql = sql & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbNewLine
            ' The outer rows carry no order number. CODSUCURSALOP, the date and the branch's
            ' NUMSUCURSAL identify a group, and every following query in the loop re-selects its
            ' orders by date and branch.
            sql = sql & " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " & vbNewLine
            sql = sql & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbNewLine
            sql = sql & " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            ' Grouping on the stored FECHAOP value means orders share an entry only when their
            ' FECHAOP values are identical, including any time part.
            sql = sql & " GROUP BY OP.FECHAOP, OP.CODSUCURSAL " & vbNewLine
            ' Ordering by date and then branch number fixes the sequence in which entry numbers
            ' are assigned.
            sql = sql & " ORDER BY ORDENFECHA, NUMSUCURSALOP " & vbNewLine
            sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine
            sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbNewLine

            sql = sql & " OPEN CURSORORDENPRODUCCION " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine
            sql = sql & " /*MOVIASIENTO*/ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine
            sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine
            sql = sql & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbNewLine
            ' Unlike Tipo 1, the header's currency and rates come from the process arguments
            ' rather than from the orders.
            sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAOP, @COTIZACION1P,@COTIZACION2P) " & vbNewLine
            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = 0 " & vbNewLine
            ' CONVERT style 103 renders the group date as dd/mm/yyyy in the line comment.
            sql = sql & " SET @COMENTARIOD = 'Orden de Produccion de Cocinados del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " & vbNewLine
            sql = sql & " SET @COMENTARIOH = 'Orden de Produccion de Cocinados del ' + CONVERT(VARCHAR(10),@FECHAOP,103) " & vbNewLine
            ' The detail query repeats the outer filters and adds the current date and branch. Its
            ' sums therefore cover every qualifying order in that group, per account.
            sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine
            sql = sql & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            ' Casting both sides to DATETIME and comparing for equality matches the outer GROUP BY
            ' on the exact FECHAOP value.
            sql = sql & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            ' The caller's conditions are applied again here, so the summed lines come from the
            ' same orders that formed the group.
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            ' This repeats the per-order exclusion for missing CODPRODUCTOMP accounts, so amounts
            ' from excluded orders do not reach the entry.
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            sql = sql & " UNION ALL " & vbNewLine
            sql = sql & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMP = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            sql = sql & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            sql = sql & " ORDER BY ORDEN, CODPLANCUENTA " & vbNewLine
            sql = sql & " OPEN CURSORDETALLE " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " IF @ORDEN = 1 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Debe */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbNewLine
            sql = sql & " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " ELSE " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Haber */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbNewLine
            sql = sql & " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORDETALLE " & vbNewLine
            sql = sql & " DEALLOCATE CURSORDETALLE " & vbNewLine
            sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbNewLine
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " IF @SUMADEBE < @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbNewLine
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine

            ' This cursor writes one MOVIASIENTOMOVI row per order of the group, all with the
            ' current CODASIENTO. It must follow the detail cursor, because the detail queries
            ' exclude linked orders and would return nothing if the links came first.
            sql = sql & " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbNewLine
            sql = sql & " SELECT DISTINCT (OP.CODORDENPROD) AS CODOP " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADOMP OPD " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADO OP ON OPD.CODORDENPROD = OP.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA =   @CODEMPRESA " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            ' Unlike the detail query, a line here counts only if both its CODPRODUCTO and its
            ' CODPRODUCTOMP product have a CUENTAMERCADERIA.
            sql = sql & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            sql = sql & " AND CAST(OP.FECHAOP AS DATETIME) = CAST(@FECHAOP AS DATETIME) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            ' This is the same "never linked" test written as a COUNT, so an order is linked at
            ' most once by this cursor.
            sql = sql & " AND (SELECT COUNT(M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MPF.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMP = PPF.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " OPEN CURSORMOVIASIENTOMOVI " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPROD " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODCOCINADO, CODASIENTO) " & vbNewLine
            sql = sql & " VALUES(@CODORDENPROD, @CODASIENTO) " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPROD " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORMOVIASIENTOMOVI " & vbNewLine
            sql = sql & " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbNewLine

            ' The numbers advance after the links, so each link carries the number of the entry
            ' just written.
            sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @FECHAOP, @NUMSUCURSALOP " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORORDENPRODUCCION " & vbNewLine
            sql = sql & " DEALLOCATE CURSORORDENPRODUCCION " & vbNewLine
            ' The final count again reports grouped entries, one per date and branch pair, not
            ' individual orders.
            sql = sql & " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 3 Then
            ' Tipo 3 builds one entry per year, month and branch, dated on the last day of the
            ' month, in the principal currency with the rates read at the top.
            sql = " DECLARE @CODORDENPROD NUMERIC(18),@NUMEROOP VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(9),@CODEMPRESA NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODSUCURSALOP NUMERIC(9) " & vbNewLine
            sql = sql & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAOP DATETIME " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine
            sql = sql & " DECLARE @CODASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbNewLine
            sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODMODULO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @CUENTA NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbNewLine
            sql = sql & " DECLARE @ORDEN INT, @FECHAASIENTO VARCHAR(10), @ULTIMODIA INT " & vbNewLine
            sql = sql & " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbNewLine
            sql = sql & " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbNewLine
            sql = sql & " DECLARE @MES INT, @ORDENFECHA AS DATETIME, @NUMSUCURSALOP VARCHAR(10), @ANO AS INT " & vbNewLine
            sql = sql & " SET @CONTADOR = 0 " & vbNewLine
            sql = sql & " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine
            sql = sql & " SET @CODUSUARIO =  " & codUsuario & " " & vbNewLine
            sql = sql & " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbNewLine
            'Decimales de los importes, Moneda de pago y Cotizaciones al Momento del Proceso
            sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbNewLine
            sql = sql & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbNewLine
            sql = sql & " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine
            sql = sql & " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine
            sql = sql & " SET @CODSUCURSAL = " & CodSucursal & " " & vbNewLine
            ' Doubling single quotes keeps FechaHasta inside the string literal. The text must be
            ' a date SQL Server can cast under the session's date settings, or the whole batch
            ' fails.
            sql = sql & " SET @ANO = YEAR(CAST('" & Replace(FechaHasta, "'", "''") & "' AS DATETIME)) " & vbNewLine
            sql = sql & " /*ORDEN DE PRODUCCION*/ " & vbNewLine
            sql = sql & " DECLARE CURSORORDENPRODUCCION CURSOR STATIC FOR " & vbNewLine
            ' MES is fetched alongside the latest FECHAOP of the group. The loop takes month and
            ' year from @FECHAOP, which falls inside the grouped month.
            sql = sql & " SELECT OP.CODSUCURSAL AS CODSUCURSALOP, " & vbNewLine
            sql = sql & " MAX(MONTH(OP.FECHAOP)) AS MES, " & vbNewLine
            sql = sql & " CAST(MAX(OP.FECHAOP) AS DATETIME) AS ORDENFECHA, " & vbNewLine
            sql = sql & " RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSALOP " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            ' Grouping by year as well as month keeps the same month of different years in
            ' separate entries.
            sql = sql & " GROUP BY YEAR(OP.FECHAOP), MONTH(OP.FECHAOP), OP.CODSUCURSAL " & vbNewLine
            sql = sql & " ORDER BY ORDENFECHA, NUMSUCURSALOP " & vbNewLine
            sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine
            sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine
            sql = sql & " SET @CODMODULO =  " & CodModulo & " " & vbNewLine

            sql = sql & " OPEN CURSORORDENPRODUCCION " & vbNewLine
            ' The INTO order mirrors the select list: the month goes to @MES and the latest date
            ' in the month goes to @FECHAOP.
            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine
            ' DBO.FNULTIMODIAMES receives the month and year of @FECHAOP, and its result is used
            ' as the day number of the entry date.
            sql = sql & " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAOP),YEAR(@FECHAOP)) " & vbNewLine
            ' The entry date is built as day/month/year text without leading zeros and stored in
            ' VARCHAR(10). How MOVIASIENTO reads it depends on the session's date format.
            sql = sql & " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAOP)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAOP)) " & vbNewLine
            sql = sql & " /*MOVIASIENTO*/ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine
            sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine
            sql = sql & " VALUES(@CODASIENTO,@CODSUCURSALOP,@CODSISTEMAS, @CODMODULO, @CODUSUARIO,@CODEMPRESA, " & vbNewLine
            ' The header takes the month-end text built above instead of an order date, so every
            ' entry in a month carries the same FECHAASIENTO.
            sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(), @MONEDAPRINCIPAL, @FECHAASIENTO, @COTIZACION1P,@COTIZACION2P) " & vbNewLine
            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = 0 " & vbNewLine
            ' DATENAME returns the month name in the session language, so the line comment text
            ' varies with server settings.
            sql = sql & " SET @COMENTARIOD = 'Orden de Produccion de Cocinados de ' + DATENAME(MONTH, @FECHAOP) " & vbNewLine
            sql = sql & " SET @COMENTARIOH = 'Orden de Produccion de Cocinados de ' + DATENAME(MONTH, @FECHAOP) " & vbNewLine
            sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine
            sql = sql & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            ' Month and year are both matched, so the detail sums cover every qualifying order of
            ' the branch in that calendar month.
            sql = sql & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " & vbNewLine
            sql = sql & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            sql = sql & " UNION ALL " & vbNewLine
            sql = sql & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CODPLANCUENTA, " & vbNewLine
            sql = sql & " SUM(OPM.CANTIDAD * OPM.COSTO * OP.COTIZACION1) AS IMPORTE " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADO OP " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADOMP OPM ON OP.CODORDENPROD = OPM.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMP = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON  OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA = @CODEMPRESA " & vbNewLine
            sql = sql & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " & vbNewLine
            sql = sql & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            'Control de Registros en MoviAsientoMovi "Ordenes de produccion que se desean integrar"
            sql = sql & " AND ISNULL((SELECT (M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = (OP.CODORDENPROD)),0) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MP.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MP INNER JOIN PRODUCTOS PP ON MP.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PP.CUENTAMERCADERIA IS NULL AND MP.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbNewLine
            sql = sql & " ORDER BY ORDEN, CODPLANCUENTA " & vbNewLine
            sql = sql & " OPEN CURSORDETALLE " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " IF @ORDEN = 1 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Debe */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbNewLine
            sql = sql & " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " ELSE " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine
            sql = sql & " /*MoviAsientoDet Haber */ " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine
            sql = sql & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbNewLine
            sql = sql & " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbNewLine
            sql = sql & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORDETALLE " & vbNewLine
            sql = sql & " DEALLOCATE CURSORDETALLE " & vbNewLine
            sql = sql & " IF @SUMADEBE > @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbNewLine
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " IF @SUMADEBE < @SUMAHABER " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbNewLine
            sql = sql & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine
            sql = sql & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " SET @SUMADEBE = 0 " & vbNewLine
            sql = sql & " SET @SUMAHABER = 0 " & vbNewLine
            sql = sql & " SET @DIFERENCIA = 0 " & vbNewLine

            ' Links are written for each order of the month and branch after its lines exist, so
            ' the detail queries above still saw those orders as unlinked.
            sql = sql & " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbNewLine
            sql = sql & " SELECT DISTINCT (OP.CODORDENPROD) AS CODOP " & vbNewLine
            sql = sql & " FROM ORDENPRODCOCINADOMP OPD " & vbNewLine
            sql = sql & " INNER JOIN ORDENPRODCOCINADO OP ON OPD.CODORDENPROD = OP.CODORDENPROD " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS P ON OPD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN PRODUCTOS PP ON OPD.CODPRODUCTOMP = PP.CODPRODUCTO " & vbNewLine
            sql = sql & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine
            sql = sql & " WHERE OP.CODEMPRESA =   @CODEMPRESA " & vbNewLine
            sql = sql & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            sql = sql & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine
            ' These month and year tests must match the detail queries. Otherwise an order could
            ' be linked without its amounts being posted, or posted but left unlinked.
            sql = sql & " AND MONTH(OP.FECHAOP) = MONTH(@FECHAOP) " & vbNewLine
            sql = sql & " AND YEAR(OP.FECHAOP) = YEAR(@FECHAOP) " & vbNewLine
            sql = sql & " AND OP.CODSUCURSAL = @CODSUCURSALOP " & vbNewLine
            sql = sql & " " & condicionesProduccion.Replace("FECHA", "OP.FECHAOP") & " " & vbNewLine
            sql = sql & " AND (SELECT COUNT(M.CODORDENPRODCOCINADO) FROM MOVIASIENTOMOVI M WHERE M.CODORDENPRODCOCINADO = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " AND (SELECT COUNT(MPF.CODPRODUCTO) FROM ORDENPRODCOCINADOMP MPF INNER JOIN PRODUCTOS PPF ON MPF.CODPRODUCTOMP = PPF.CODPRODUCTO " & vbNewLine
            sql = sql & " WHERE PPF.CUENTAMERCADERIA IS NULL AND MPF.CODORDENPROD = OP.CODORDENPROD) = 0 " & vbNewLine
            sql = sql & " OPEN CURSORMOVIASIENTOMOVI " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPROD " & vbNewLine
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbNewLine
            sql = sql & " BEGIN " & vbNewLine
            sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODORDENPRODCOCINADO, CODASIENTO) " & vbNewLine
            sql = sql & " VALUES(@CODORDENPROD, @CODASIENTO) " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODORDENPROD " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORMOVIASIENTOMOVI " & vbNewLine
            sql = sql & " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbNewLine

            ' Each month and branch pair consumes one CODASIENTO and one NUMMOVIMIENTO.
            sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine
            sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine
            sql = sql & " FETCH NEXT FROM CURSORORDENPRODUCCION INTO @CODSUCURSALOP, @MES, @FECHAOP, @NUMSUCURSALOP " & vbNewLine
            sql = sql & " END " & vbNewLine
            sql = sql & " CLOSE CURSORORDENPRODUCCION " & vbNewLine
            sql = sql & " DEALLOCATE CURSORORDENPRODUCCION " & vbNewLine
            sql = sql & " SELECT @CONTADOR AS CONTADOR "
        End If
        Try
            'INICIAR TRANSACCION 
            ser = New BD.ABD
            ' The connection actually used is the one returned by ser.Abrir. It must already be
            ' open, because BeginTransaction is called on it next.
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The transaction is named so that the Rollback below can name it too. ReadCommitted
            ' applies to every query of the batch.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionOrdenProd.")
            cmd.Connection = cnn
            ' The command must be attached to the transaction. SqlClient refuses to run a command
            ' on a connection that has a pending local transaction the command does not carry.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The timeout is in seconds, and it covers the whole cursor batch, which runs as this
            ' single command.
            cmd.CommandTimeout = 300000
            ' ExecuteReader runs the batch up to its first result set, which is the closing SELECT
            ' of @CONTADOR.
            dr = cmd.ExecuteReader
            Dim Respuesta As String = ""
            Try
                ' If the batch returns no row, Read returns False and reading CONTADOR throws. The
                ' rethrow passes that error to the outer Catch after the Finally has closed the
                ' reader.
                dr.Read()
                cant = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed on every path, which frees the connection for the audit
                ' call that receives cmd and for Commit or Rollback.
                dr.Close()
            End Try

            ' A zero count means no order passed the filters. The transaction is still committed
            ' even though nothing was written, and no audit row is requested.
            If cant = 0 Then
                Respuesta = "No existen comprobantes para la integración!"
            Else
                ' The message reports headers created, so under Tipo 2 and 3 it counts grouped
                ' entries rather than orders.
                Respuesta = "Se han Integrado " & cant & " Comprobantes..."
                ' Auditing happens only when entries exist. It receives cmd, which still carries
                ' the open transaction, and the branch description is looked up from CodSucursal
                ' for the company.
                auditoria.InsertarMovimiento("INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, codEmpresa), _
                                             "INTEGRACION Orden de Produccion de Cocinados ", "", "", _
                                             cotizacion1, cotizacion2, fechaasiento, Now, _
                                             fechaDesde & " - " & FechaHasta, "", _
                                             cant, 1, 0, 0, _
                                             codUsuario, codEmpresa, cmd)
            End If
            ' Commit comes after the audit call, so an exception in auditing reaches the Catch,
            ' and the Rollback there also undoes the new entries.
            myTrans.Commit()
            Return Respuesta
        Catch ex As Exception
            ' The full exception text is shown in a message box before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' Rolling back by the name given at BeginTransaction discards every header, line
                ' and link the batch inserted.
                myTrans.Rollback("IntegracionOrdenProd.")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    ' This path is taken when the rollback itself throws while the transaction and
                    ' its connection are still present. It returns the same text as the final
                    ' Return below, so callers see one error message whatever the rollback does.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' This is reached after a successful rollback, or when the failed rollback's
            ' transaction has no connection left.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' ser.Cerrar runs on every path, including after the Return statements inside Try and
            ' Catch, so the connection opened by ser.Abrir is always handed back to it.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
