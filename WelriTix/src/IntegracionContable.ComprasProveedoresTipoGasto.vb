Imports BD.Funciones

Namespace WelriTix
Partial Public Class IntegracionContable

    'INTEGRACION GASTOS

#Region "Integracion Compras Proveedor - Gastos"
    ''' <summary>
    ''' Builds one T-SQL batch that walks the candidate purchases with a cursor. For each purchase
    ''' it writes a CONCOMPRAS header, copies its MAGICIVA rows, and writes CONCOMPRASDETALLE lines
    ''' from COMPRASTIPOGASTO and from the payment side. It then rewrites the header totals and
    ''' stores the new key in COMPRAS. The batch runs in one snapshot transaction and returns the
    ''' count of purchases processed, which becomes the message. CondicionesCompras is pasted into
    ''' the WHERE clause, so it must be empty or start with AND.
    ''' </summary>
    Function ComprasProveedoresTipoGasto(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CondicionesCompras As String) As String

        Dim Registros As Long
        Dim mResultado As String

        Dim objMovimiento As New SentLibroCompra.LibroCompra
        Dim NroMovimientoContable As Long
        ' The starting voucher number comes from NuevaCompra; it seeds @NUMCOMPRACON, which the
        ' batch raises by one per purchase.
        NroMovimientoContable = objMovimiento.NuevaCompra(codEmpresa)


        sql = ""

        sql = " DECLARE @CODCOMPRA NUMERIC(18),@NUMCOMPRA VARCHAR(25),@CODMONEDA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf
        sql = sql & " DECLARE @CODPROVEEDOR NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & vbCrLf
        sql = sql & " DECLARE @CUENTAHABERCREDITO NUMERIC(18), @CUENTAHABERCONTADO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODTIPOGASTODET NUMERIC(18),@CODCENTRO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CUENTACOMPRA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @ANULADO INTEGER,@COTIZACION1 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @COTIZACION2 NUMERIC(18,5), @TIPOIVA INTEGER " & vbCrLf
        sql = sql & " DECLARE @MODALIDADPAGO INTEGER " & vbCrLf
        sql = sql & " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf
        sql = sql & " DECLARE @TOTALFACTURA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CODCONCOMPRA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @NUMCOMPRACON NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @IMPORTESIVA NUMERIC(18,5), @TOTALDEBE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER, @TOTALFORMACOBRO NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @PROVEEDOR VARCHAR(80), @TOTALIVA NUMERIC(18,5), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIMPONIBLE NUMERIC(18,5), @NROTIMBRADO VARCHAR(25), @IMPUTAIVA TINYINT, @IMPUTAIRE TINYINT, @IMPUTAIRP_RSP TINYINT, @NOIMPUTA TINYINT" & vbCrLf
        sql = sql & " DECLARE @ORDEN INT, @FECHAPROCESO DATETIME, @CODPLANCUENTAPROVEEDOR NUMERIC(25), @TIPOASIENTO INT " & vbCrLf
        ' Caller values and the tipoIva field are written into the batch as literals; everything
        ' else lives in T-SQL variables for the duration of the batch.
        sql = sql & " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO =  " & codUsuario & " " & vbCrLf
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON =  " & NroMovimientoContable & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        sql = sql & " SET @TIPOIVA =  " & tipoIva & " " & vbCrLf
        ' A STATIC cursor iterates over a copy of the result taken at OPEN. The query excludes
        ' purchases already in CONCOMPRAS, yet the CONCOMPRAS rows inserted inside the loop cannot
        ' change which purchases are visited.
        sql = sql & " DECLARE CURSORCOMPRA CURSOR STATIC FOR " & vbCrLf

        '-- COMPRAS POR PROVEEDOR

        sql = sql & " SELECT C.CODCOMPRA AS CODCOMPRA,  C.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf
        sql = sql & " C.CODSUCURSAL AS CODSUCURSAL, C.CODMONEDA AS CODMONEDA, " & vbCrLf
        sql = sql & " C.CODPROVEEDOR AS CODPROVEEDOR, RTRIM(C.NUMCOMPRA) AS NUMCOMPROBANTE, " & vbCrLf
        sql = sql & " CAST(C.FECHACOMPRA AS DATE) AS FECCOMPROBANTE, C.MODALIDADPAGO AS MODALIDADPAGO, " & vbCrLf
        sql = sql & " C.TOTALEXENTA AS IMPORTEEXENTA, C.TOTALGRAVADA AS IMPORTEGRAVADA, " & vbCrLf
        sql = sql & " C.TOTALIVA AS IMPORTEIVA, C.TOTALGRAVADA AS IMPORTEBASEIMPONIBLE, " & vbCrLf
        sql = sql & " C.COTIZACION1 AS COTIZACION1, C.COTIZACION2 AS COTIZACION2, " & vbCrLf
        sql = sql & " C.CODCENTRO AS CODCENTRO, RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) + ' ' + LTRIM(RTRIM(PR.RUC)) AS PROVEEDOR, " & vbCrLf
        sql = sql & " C.FECHAPROCESO AS FECHAPROCESO, PR.CODPLANCUENTA AS CODPLANCUENTAPROVEEDOR, " & vbCrLf
        sql = sql & " 0 AS TIPOASIENTO, C.NROTIMBRADO, C.IMPUTAIVA AS IMPUTAIVA, C.IMPUTAIRE AS IMPUTAIRE, C.IMPUTAIRP_RSP AS IMPUTAIRP_RSP, C.NOIMPUTA AS NOIMPUTA" & vbCrLf
        sql = sql & " FROM COMPRAS C " & vbCrLf
        sql = sql & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
        sql = sql & " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf
        sql = sql & " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf
        ' A purchase is taken when it has a state, belongs to the company, has a supplier account,
        ' is not yet in CONCOMPRAS and has at least one COMPRASTIPOGASTO row, and its voucher type
        ' has an account.
        sql = sql & " WHERE C.ESTADO IS NOT NULL " & vbCrLf
        sql = sql & " AND C.CODEMPRESA =  @EMPRESA " & vbCrLf
        sql = sql & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA " & vbCrLf
        sql = sql & " /* OR (CC.CODCOMPROBANTE = C.CODCOMPROBANTE AND CC.NUMCOMPROBANTE = C.NUMCOMPRA "
        sql = sql & " AND CC.CODPROVEEDOR = C.CODPROVEEDOR)*/ ) = 0 " & vbCrLf
        sql = sql & " AND C.CODCOMPRA IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(TG.CODCOMPRA) FROM COMPRASTIPOGASTO TG WHERE TG.CODCOMPRA = C.CODCOMPRA) > 0 " & vbCrLf
        sql = sql & " " & CondicionesCompras & " " & vbCrLf
        ' A cash purchase (MODALIDADPAGO 0) with a positive total needs at least one
        ' COMPRASFORMAPAGO row, and every payment type it uses must have CODPLANCUENTA. Credit
        ' purchases (1) and cash purchases with a zero total pass without this check.
        sql = sql & " AND ((C.MODALIDADPAGO = 0 AND C.TOTALCOMPRA > 0 AND (SELECT COUNT(FP.CODCOMPRA) FROM COMPRASFORMAPAGO FP WHERE FP.CODCOMPRA = C.CODCOMPRA) > 0 " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CODTIPOPAGO) FROM TIPOPAGO " & vbCrLf
        sql = sql & " WHERE CODTIPOPAGO IN(SELECT DISTINCT CODTIPOPAGO FROM COMPRASFORMAPAGO FP WHERE FP.CODCOMPRA = C.CODCOMPRA) " & vbCrLf
        sql = sql & " AND CODPLANCUENTA IS NULL) = 0) OR " & vbCrLf
        sql = sql & " C.MODALIDADPAGO = 1 OR (C.MODALIDADPAGO = 0 AND C.TOTALCOMPRA = 0 )) " & vbCrLf
        sql = sql & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf
        ' Date order, then number order, decides which purchase gets which key and voucher number.
        sql = sql & " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE " & vbCrLf
        ' The first key is computed inside the transaction as the highest CODCONCOMPRA plus one,
        ' or 1 for an empty table, and rises by one per purchase.
        sql = sql & " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & vbCrLf
        sql = sql & " OPEN CURSORCOMPRA " & vbCrLf
        ' The INTO list must match the 24 SELECT columns in order, and the second FETCH at the end
        ' of the loop must be kept identical to it.
        sql = sql & " FETCH NEXT FROM CURSORCOMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & vbCrLf
        sql = sql & " @CODPROVEEDOR,@NUMCOMPRA, @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA,@IMPORTEGRAVADA, " & vbCrLf
        sql = sql & " @IMPORTEIVA,@IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, @CODCENTRO, @PROVEEDOR, @FECHAPROCESO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO, @NROTIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' @CONTADOR counts processed purchases and is the only value the batch returns.
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        ' Payment amounts are rounded to 0 places for a currency with DECIMALES 0, otherwise to
        ' the caller's value. If no MONEDA row matches, the SELECT leaves @DECIMALES as it was
        ' from the previous purchase.
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " IF @DECIMALES = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The voucher number is cast to at most 20 characters, and the whole text, which here
        ' includes the supplier's RUC, is cut to 80.
        sql = sql & " SET @COMENTARIOD = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' - '+ @PROVEEDOR ),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' - '+ @PROVEEDOR ),1,80) " & vbCrLf
        ' This block is unconditional, so every header gets a NULL CODTIPOGASTODET; the expense
        ' accounts come from COMPRASTIPOGASTO instead.
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @CODTIPOGASTODET = NULL " & vbCrLf

        sql = sql & " END " & vbCrLf
        ' A zero centre is stored as NULL.
        sql = sql & " IF @CODCENTRO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @CODCENTRO = NULL " & vbCrLf
        sql = sql & " END " & vbCrLf

        ' The header is written first with NULL accounts and the amounts from COMPRAS; the amount
        ' columns are overwritten at the end of the pass with totals rebuilt from the detail rows.
        sql = sql & " INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf
        sql = sql & " CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf
        sql = sql & " CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf
        sql = sql & " FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & vbCrLf
        sql = sql & " IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, TIPO, NROTIMBRADO, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & vbCrLf
        sql = sql & " VALUES( @CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & vbCrLf
        sql = sql & " @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & vbCrLf
        sql = sql & " @FECHACOMPROBANTE,@TIPOIVA,@IMPORTEEXENTA,@IMPORTERETENCION,@IMPORTEGRAVADA,@IMPORTEIVA, " & vbCrLf
        sql = sql & " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2,GETDATE(),0,@CODTIPOGASTODET, @TIPOASIENTO, @NROTIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf
        ' Totals start at zero for each purchase, since variables otherwise keep the previous
        ' pass's values.
        sql = sql & " SET @TOTALIVA = 0.00 " & vbCrLf
        sql = sql & " SET @TOTALEXE = 0.00 " & vbCrLf
        sql = sql & " SET @TOTALGRA = 0.00 " & vbCrLf
        sql = sql & " SET @TOTALIMPONIBLE = 0.00 " & vbCrLf
        sql = sql & " SET @TOTALFORMACOBRO = 0.00 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0.00 " & vbCrLf
        sql = sql & " " & vbCrLf
        ' Copies each MAGICIVA row of the purchase under the new key and adds its IMPUESTO to both
        ' @TOTALIVA and @TOTALIMPONIBLE. The cursor is declared, closed and deallocated within
        ' each pass, which lets the same name be declared again for the next purchase.
        sql = sql & " DECLARE CURSORIVA CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT MI.CODIVA AS CODIVA, MI.IMPORTE AS IMPORTEIVA, MI.IMPUESTO AS IMPUESTO " & vbCrLf
        sql = sql & " FROM MAGICIVA MI " & vbCrLf
        sql = sql & " WHERE MI.CODCOMPRA = @CODCOMPRA " & vbCrLf
        sql = sql & " OPEN CURSORIVA " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & "   VALUES(@CODIVA,@IMPORTESIVA,@CODCONCOMPRA,@IMPUESTO) " & vbCrLf
        sql = sql & "   SET @TOTALIMPONIBLE = @TOTALIMPONIBLE + @IMPUESTO " & vbCrLf
        sql = sql & "   SET @TOTALIVA = @TOTALIVA + @IMPUESTO " & vbCrLf
        sql = sql & "   FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORIVA " & vbCrLf
        sql = sql & " DEALLOCATE CURSORIVA " & vbCrLf
        sql = sql & " " & vbCrLf
        ' For expense lines, COMPRASTIPOGASTO rows with TIPOMOVIMIENTO 0 come through as ORDEN 0
        ' and rows with 2 as ORDEN 1; ORDEN is what gets stored as TIPOMOVIMIENTO. @CONLINEA
        ' restarts at 0 per purchase and keeps counting through the payment lines below. Only
        ' ORDEN 0 rows add to @TOTALEXE and @TOTALGRA, which later set the debit total and the
        ' header amounts.
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT 0 AS ORDEN, G.CODPLANCUENTA AS CUENTACOMPRADETALLE, " & vbCrLf
        sql = sql & " G.IMPORTEEXENTA AS IMPORTEEXENTADETALLE, " & vbCrLf
        sql = sql & " G.IMPORTEGRAVADA AS IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " FROM COMPRASTIPOGASTO G " & vbCrLf
        sql = sql & " WHERE G.CODCOMPRA = @CODCOMPRA " & vbCrLf
        sql = sql & " AND TIPOMOVIMIENTO = 0 " & vbCrLf
        sql = sql & " UNION ALL " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, G.CODPLANCUENTA AS CUENTACOMPRADETALLE, " & vbCrLf
        sql = sql & " G.IMPORTEEXENTA AS IMPORTEEXENTADETALLE, " & vbCrLf
        sql = sql & " G.IMPORTEGRAVADA AS IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " FROM COMPRASTIPOGASTO G " & vbCrLf
        sql = sql & " WHERE G.CODCOMPRA = @CODCOMPRA " & vbCrLf
        sql = sql & " AND TIPOMOVIMIENTO = 2 " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "   INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf
        sql = sql & "   IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "   VALUES ( @CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, " & vbCrLf
        sql = sql & "   @IMPORTEGRAVADADETALLE, @ORDEN ,@COMENTARIOD) " & vbCrLf
        sql = sql & "   IF @ORDEN = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET  @TOTALEXE =  @TOTALEXE +  @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & "       SET  @TOTALGRA =  @TOTALGRA +  @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        sql = sql & " " & vbCrLf

        ' Cash purchases get credit lines from their payments. @TOTALDEBE is the full debit, and
        ' @IMPORTEEXENTADETALLE is reused as the exempt amount still to be assigned to payment
        ' lines.
        sql = sql & " IF @MODALIDADPAGO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @TOTALDEBE = @TOTALEXE + @TOTALGRA + @TOTALIVA " & vbCrLf
        sql = sql & "   SET @IMPORTEEXENTADETALLE = @TOTALEXE " & vbCrLf
        sql = sql & "   " & vbCrLf
        sql = sql & "   /* FORMA DE PAGO DE LA COMPRA */ " & vbCrLf
        ' Payments are summed per account: cash payments (NUMTIPOPAGO 'EFE') use the type's
        ' CODPLANCUENTA2, and every other type uses its CODPLANCUENTA.
        sql = sql & "   DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR " & vbCrLf
        sql = sql & "   SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE) AS IMPORTE " & vbCrLf
        sql = sql & "   FROM COMPRASFORMAPAGO CFP " & vbCrLf
        sql = sql & "   INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & "   WHERE CFP.CODCOMPRA = @CODCOMPRA AND TP.NUMTIPOPAGO <> 'EFE' " & vbCrLf
        sql = sql & "   GROUP BY TP.CODPLANCUENTA " & vbCrLf
        sql = sql & "   UNION ALL " & vbCrLf
        sql = sql & "   SELECT TP.CODPLANCUENTA2 AS CODPLANCUENTA, SUM(CFP.IMPORTE) AS IMPORTE " & vbCrLf
        sql = sql & "   FROM COMPRASFORMAPAGO CFP " & vbCrLf
        sql = sql & "   INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & "   WHERE CFP.CODCOMPRA = @CODCOMPRA AND TP.NUMTIPOPAGO = 'EFE' " & vbCrLf
        sql = sql & "   GROUP BY TP.CODPLANCUENTA2 " & vbCrLf
        sql = sql & "   " & vbCrLf
        sql = sql & "   OPEN CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "   FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "   WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "       SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "       IF ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES) <= @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "       INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "       VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES), 0, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "       SET @IMPORTEEXENTADETALLE =  @IMPORTEEXENTADETALLE - ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       ELSE " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "       IF @IMPORTEEXENTADETALLE < ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           SET @IMPORTEGRAVADADETALLE =  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) - @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & "           INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "           VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "           SET @IMPORTEEXENTADETALLE = 0 " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   CLOSE CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "   DEALLOCATE CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "   " & vbCrLf
        sql = sql & "   SET @DIFERENCIA = @TOTALDEBE - @TOTALFORMACOBRO " & vbCrLf

        '-- UPDATE EN LA CONCOMPRAS DETALLE
        sql = sql & " /*Update en ConComprasDetalle*/ " & vbCrLf
        ' Whatever the rounded payments leave uncovered, positive or negative, is added to the
        ' last line written. It goes to that line's exempt column while exempt remains unassigned,
        ' and to its gravado column otherwise; a debit of 1000.00 against rounded payments of
        ' 999.99 adds 0.01. With no payment rows, the last line is the last expense line.
        sql = sql & " IF @IMPORTEEXENTADETALLE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   UPDATE CONCOMPRASDETALLE SET IMPORTEEXENTO = IMPORTEEXENTO + @DIFERENCIA " & vbCrLf
        sql = sql & "   WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   UPDATE CONCOMPRASDETALLE SET IMPORTENETOGRAVADO = IMPORTENETOGRAVADO + @DIFERENCIA " & vbCrLf
        sql = sql & "   WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Credit purchases get a single credit line on the supplier's account holding the exempt
        ' total and gravado plus IVA, so exempt 100, gravado 900 and IVA 90 give 100 and 990.
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CODPLANCUENTAPROVEEDOR, @TOTALEXE, " & vbCrLf
        sql = sql & " @TOTALGRA + @TOTALIVA, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " END " & vbCrLf
        '-- UPDATE EN LAS CONCOMPRAS
        sql = sql & " /*Update en ConCompras*/ " & vbCrLf
        ' Header amounts are replaced by totals from the ORDEN 0 lines and the copied IVA rows,
        ' keeping the detail's split: IMPORTEGRABADA holds gravado plus IVA and IMPORTEBASEIMPO
        ' holds gravado alone.
        sql = sql & " UPDATE CONCOMPRAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALGRA + @TOTALIVA, " & vbCrLf
        sql = sql & " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @TOTALGRA " & vbCrLf
        sql = sql & " WHERE CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf
        '-- UPDATE EN LAS COMPRAS
        sql = sql & " /*Update en compras*/ " & vbCrLf
        ' Links the source purchase to its new header.
        sql = sql & " UPDATE COMPRAS SET CODCONCOMPRA = @CODCONCOMPRA WHERE CODCOMPRA = @CODCOMPRA " & vbCrLf

        sql = sql & " FETCH NEXT FROM CURSORCOMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & vbCrLf
        sql = sql & " @CODPROVEEDOR,@NUMCOMPRA, @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA,@IMPORTEGRAVADA, " & vbCrLf
        sql = sql & " @IMPORTEIVA,@IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, @CODCENTRO, @PROVEEDOR, @FECHAPROCESO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO, @NROTIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        ' Key and number advance after the next FETCH, so they are ready for the purchase just
        ' fetched; after the last fetch the increments go unused.
        sql = sql & " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORCOMPRA " & vbCrLf
        sql = sql & " DEALLOCATE CURSORCOMPRA " & vbCrLf

        ' Only this SELECT produces a result set, since cursor fetches go into variables, so the
        ' reader opened below sees this row first.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "

        Try

            ser = New BD.ABD
            'CREAR LA CONEXION
            cnn = New SqlClient.SqlConnection

            'ABRIR LA CONEXION
            cnn = ser.Abrir

            'crear la transaccion      
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionComprasProveedor")

            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            ' CommandTimeout is in seconds, which gives a long batch over many purchases ample
            ' time.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader

            mResultado = ""
            Try
                ' The reader is closed before Commit, which runs on the same connection. A read
                ' failure is rethrown to the outer handler, which rolls back.
                dr.Read()
                Registros = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' A count of 0 gives the no-vouchers text and 1 the singular; 7 gives Se han Integrado
            ' 7 Comprobantes... The transaction is committed whatever the count.
            If Registros = 0 Then
                mResultado = "No existen comprobantes para la integración!"
            ElseIf Registros = 1 Then
                mResultado = "Se ha Integrado 1 Comprobante ..."
            Else
                mResultado = "Se han Integrado " & Registros & " Comprobantes..."
            End If

            myTrans.Commit()

            Return mResultado

        Catch ex As Exception

            ' The error is shown and a rollback of the named transaction is attempted; the caller
            ' gets the same message whether or not the rollback succeeds.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionComprasProveedor")

            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including the returns above.
            ser.Cerrar(cnn)

        End Try

    End Function


#End Region

End Class
End Namespace
