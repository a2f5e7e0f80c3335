Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds a single T-SQL batch that posts eligible stock purchases of codEmpresa as accounting
    ''' purchase records. Each record has a CONCOMPRAS header, CONCOMPRASDETALLE lines and MAGICIVA
    ''' tax rows. The batch runs in one snapshot transaction and the method returns a status text.
    ''' Parts of a split document that share base number, supplier and date become one record.
    ''' candecimalesimporte is the rounding scale when the currency has decimals. CondicionesCompras
    ''' is appended unchanged to the selection filter. Failures come back as the returned text,
    ''' after a message box.
    ''' </summary>
    Public Function ComprasStockCOPIA(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CondicionesCompras As String) As String
        ' Number of records the batch reports it posted; it picks which status message is
        ' returned.
        Dim contador As Long
        Dim libro As SentLibroCompra.LibroCompra
        Dim numcomprabis As Long
        libro = New SentLibroCompra.LibroCompra
        ' The first sequence number for CONCOMPRAS.NUMCOMPRA comes from NuevaCompra. The batch
        ' adds 1 for each further record, so three records starting from 40 get 40, 41 and 42. The
        ' value is taken before the transaction below is opened.
        numcomprabis = libro.NuevaCompra(codEmpresa)
        sql = ""

        ' All T-SQL variables for every cursor phase are declared up front. The whole text runs as
        ' one command, so these names stay in scope across all cursors. Amounts use NUMERIC(18,5)
        ' and keep five decimals until they are explicitly rounded.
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
        sql = sql & " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf
        sql = sql & " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TOTALIVA NUMERIC(18,5), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIMPONIBLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TOTALDESCUENTOEXE NUMERIC(18,5), @TOTALDESCUENTOGRA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TOTALDEBE NUMERIC(18,5), @TOTALHABER NUMERIC(18,5), @TOTALFORMACOBRO NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CODIVAIMPORT NUMERIC(9), @DIVIDO INT " & vbCrLf
        sql = sql & " DECLARE @CODIGO NUMERIC(18), @NUMERO VARCHAR(20), @ORDEN INT, " & vbCrLf
        sql = sql & " @TIVA NUMERIC(18,5), @TBASEIMPONIBLE NUMERIC(18,5), @TCOMPRA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @FECHA DATETIME, @CODPRO NUMERIC(18), @NUMPRO VARCHAR(30), @MODALIDAD INT, @PROVEEDOR VARCHAR(80) " & vbCrLf
        sql = sql & " DECLARE @MONEDA NUMERIC(9), @COT1 NUMERIC(18,5), @COT2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TIPOGASTO NUMERIC(9), @CENTRO NUMERIC(9), @HABERCREDITO NUMERIC(25), @CODSUC NUMERIC(9), @COMPROBANTE NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CODCOMPRAMAYOR NUMERIC(18), @POS INT, @SUCURSALMAYOR NUMERIC(9), @GASTOMAYOR NUMERIC(9), @CENTROMAYOR NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @COMPROBANTEMAYOR  NUMERIC(9), @IMPORTACION INT " & vbCrLf
        sql = sql & " DECLARE @DESCUENTOEXENTADETALLE  NUMERIC(18,5), @DESCUENTOGRAVADADETALLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CUENTAHABERDESCUENTO NUMERIC(18) " & vbCrLf
        sql = sql & " declare @CODCOMPROBANTEEXENTO NUMERIC(9),  " & vbCrLf
        sql = sql & " @TIMBRADO VARCHAR(25), @MODPAGO INT , " & vbCrLf
        sql = sql & " @FECHAPROCESO DATETIME, @IMPUTAIVA TINYINT, @IMPUTAIRE TINYINT, @IMPUTAIRP_RSP TINYINT, @NOIMPUTA TINYINT" & vbCrLf
        ' Work table that pairs each selected purchase (INCLUYE) with the purchase heading its
        ' group (CODCOMPRA). A purchase that starts its own group has CODCOMPRA = INCLUYE, and the
        ' lookups below test that equality to recognise heads. Every later query uses SELECT
        ' INCLUYE ... WHERE CODCOMPRA = head to reach all members' detail and payment rows.
        sql = sql & " DECLARE @TABLA TABLE(CODCOMPRA NUMERIC(18), NUMCOMPRA VARCHAR(20), INCLUYE NUMERIC(18), " & vbCrLf
        sql = sql & " FECHACOMPRA DATETIME,CODPROVEEDOR NUMERIC(18),NUMPROVEEDOR VARCHAR(30), NOMBREPROVEEDOR VARCHAR(80), " & vbCrLf
        sql = sql & " MODALIDAD INT, CODMONEDA NUMERIC(9), COTIZACION1 NUMERIC(18,5), COTIZACION2 NUMERIC(18,5), " & vbCrLf
        sql = sql & " CODTIPOGASTO NUMERIC(9), CODCENTRO NUMERIC(9), CUENTAHABERCREDITO NUMERIC(25), CODSUCURSAL NUMERIC(9), " & vbCrLf
        sql = sql & " CODCOMPROBANTE NUMERIC(9), IMPORTACION INT, TIVA NUMERIC(18,5), " & vbCrLf
        sql = sql & " TBASEIMPONIBLE NUMERIC(18,5), TCOMPRA NUMERIC(18,5), FECHAPROCESO DATETIME,TIMBRADO VARCHAR(25), IMPUTAIVA TINYINT, IMPUTAIRE TINYINT, IMPUTAIRP_RSP TINYINT, NOIMPUTA TINYINT)" & vbCrLf
        ' @CONTADOR counts posted groups and is returned at the end. The VB values are pasted in
        ' as literals, so they are fixed for the whole batch, except that @NUMCOMPRACON is
        ' advanced inside the loop.
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        sql = sql & " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO =   " & codUsuario & " " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON = " & numcomprabis & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf


        ' Account for the credit line that books obtained discounts. If the company has no
        ' CONPARAMETRO row, or the column is NULL, the value is 0 and discount lines are written
        ' against account 0.
        sql = sql & " SET @CUENTAHABERDESCUENTO = isnull((SELECT CUENTADESCUENTOOBTENIDO FROM CONPARAMETRO WHERE CODEMPRESA = @EMPRESA),0) " & vbCrLf


        sql = sql & " /*Para agrupar los comprobantes que fueron divididos*/ " & vbCrLf
        ' First phase. A STATIC cursor reads a fixed snapshot of the qualifying purchases, so the
        ' inserts into @TABLA inside the loop cannot change what it returns. FECHA is cast to
        ' DATE, so parts dated the same day at different times still compare equal when grouped.
        sql = sql & " DECLARE CURSORGRUPO CURSOR STATIC FOR " & vbCrLf
        sql = sql & "   SELECT C.CODCOMPRA AS CODCOMPRA, " & vbCrLf
        sql = sql & "   RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, " & vbCrLf
        sql = sql & "   CAST(C.FECHACOMPRA AS DATE) AS FECHA, " & vbCrLf
        sql = sql & "   C.CODPROVEEDOR AS CODPROVEEDOR, " & vbCrLf
        sql = sql & "   RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " & vbCrLf
        sql = sql & "   RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & vbCrLf
        sql = sql & "   C.MODALIDADPAGO AS MODALIDADPAGO, " & vbCrLf
        sql = sql & "   C.CODMONEDA AS CODMONEDA, " & vbCrLf
        sql = sql & "   C.COTIZACION1 AS COTIZACION1, " & vbCrLf
        sql = sql & "   C.COTIZACION2 AS COTIZACION2, " & vbCrLf
        sql = sql & "   ISNULL(C.CODTIPOGASTODET, 0) AS CODTIPOGASTODET, " & vbCrLf
        sql = sql & "   ISNULL(C.CODCENTRO, 0) AS CODCENTRO, " & vbCrLf
        sql = sql & "   PR.CODPLANCUENTA AS CUENTAHABERCREDITO, " & vbCrLf
        sql = sql & "   C.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf
        sql = sql & "   C.CODCOMPROBANTE AS CODCOMPROBANTE, C.IMPORTACION AS IMPORTACION, " & vbCrLf
        sql = sql & "   C.TOTALIVA AS TOTALIVA, C.BASEIMPONIBLE AS BASEIMPONIBLE, C.TOTALCOMPRA AS TOTALCOMPRA, " & vbCrLf
        sql = sql & "   ISNULL(C.FECHAPROCESO, C.FECHACOMPRA) AS FECHAPROCESO, RTRIM(C.NROTIMBRADO) AS TIMBRADO, C.IMPUTAIVA AS IMPUTAIVA, C.IMPUTAIRE AS IMPUTAIRE, C.IMPUTAIRP_RSP AS IMPUTAIRP_RSP, C.NOIMPUTA AS NOIMPUTA /*03042012*/ " & vbCrLf
        sql = sql & "   FROM COMPRAS C with (NOLOCK)" & vbCrLf
        sql = sql & "   INNER JOIN SUCURSAL S with (NOLOCK) ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
        sql = sql & "   INNER JOIN PROVEEDOR PR with (NOLOCK) ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf
        sql = sql & "   INNER JOIN TIPOCOMPROBANTE T with (NOLOCK) ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf
        sql = sql & "   WHERE C.CODEMPRESA =  @EMPRESA " & vbCrLf
        ' Only purchases not yet posted qualify: CODCONCOMPRA is NULL and no CONCOMPRAS row refers
        ' to them. The loop later sets CODCONCOMPRA on every member, so a second run does not pick
        ' the same purchases again.
        sql = sql & "   AND (C.ESTADO IS NULL or C.ESTADO = 7) AND C.CODCONCOMPRA IS NULL " & vbCrLf
        ' A purchase is left out entirely, not posted in part, in any of these cases: its supplier
        ' has no account, a detail product lacks CUENTAMERCADERIA, a payment type has no account,
        ' or a detail row has no matching product (the last two counts must be equal).
        sql = sql & "   AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf
        sql = sql & "   AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC with (NOLOCK) WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf
        sql = sql & "   AND (SELECT COUNT(CD.CODPRODUCTO) FROM COMPRASDETALLE CD with (NOLOCK) " & vbCrLf
        sql = sql & "       INNER JOIN PRODUCTOS PR with (NOLOCK) ON CD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & "       WHERE CD.CODCOMPRA = C.CODCOMPRA " & vbCrLf
        sql = sql & "       AND (PR.CUENTAMERCADERIA IS NULL)) = 0 " & vbCrLf
        sql = sql & "   AND (SELECT COUNT(CP.CODTIPOPAGO) FROM COMPRASFORMAPAGO CP with (NOLOCK) INNER JOIN TIPOPAGO TP with (NOLOCK) ON " & vbCrLf
        sql = sql & "   CP.CODTIPOPAGO = TP.CODTIPOPAGO WHERE TP.CODPLANCUENTA IS NULL AND CP.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf
        sql = sql & "   AND (SELECT COUNT(CD.CODPRODUCTO) FROM COMPRASDETALLE CD with (NOLOCK) INNER JOIN PRODUCTOS PR with (NOLOCK) ON " & vbCrLf
        sql = sql & "   CD.CODPRODUCTO = PR.CODPRODUCTO  WHERE CD.CODCOMPRA = C.CODCOMPRA) = " & vbCrLf
        sql = sql & "   (SELECT COUNT(CD.CODPRODUCTO) FROM COMPRASDETALLE CD with (NOLOCK) WHERE CD.CODCOMPRA = C.CODCOMPRA) " & vbCrLf
        ' The caller's text goes after the last AND condition and before ORDER BY. It must
        ' therefore be empty or start with a connector such as AND, and it can only use this
        ' query's aliases C, S, PR and T.
        sql = sql & "   " & CondicionesCompras & " " & vbCrLf
        ' This order decides which part of a split document heads its group: the first part
        ' fetched for a given base number, supplier and date. For example, 123/1 arrives before
        ' 123/2, so 123/1 becomes the head.
        sql = sql & "   ORDER BY FECHA, NUMPROVEEDOR, NUMCOMPRA " & vbCrLf
        sql = sql & " OPEN CURSORGRUPO " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA, " & vbCrLf
        sql = sql & " @FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA   " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' @POS locates the split marker. For a split number only the text before the first slash
        ' is compared, so 123/2 looks for a head whose base is 123. An unsplit number is compared
        ' whole.
        sql = sql & "   SET @POS = (SELECT CHARINDEX('/',@NUMERO)) " & vbCrLf
        sql = sql & "   IF @POS > 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' Looks for an existing head (CODCOMPRA = INCLUYE) with the same base number, supplier and
        ' date. Stored numbers are also cut at their slash, so a head stored as 123/1 has base
        ' 123. A result of 0 means no head exists yet. A new head is inserted only when this
        ' lookup finds none, so there is at most one head per base number, supplier and date.
        sql = sql & "       SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf
        sql = sql & "       WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf
        sql = sql & "               THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf
        sql = sql & "               ELSE NUMCOMPRA END) =  SUBSTRING(@NUMERO,1,CHARINDEX('/',@NUMERO)-1) " & vbCrLf
        sql = sql & "       AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf
        sql = sql & "       AND CODCOMPRA = INCLUYE ),0) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   ELSE " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' Same lookup for an unsplit number. A plain 123 therefore joins a group headed by 123/1
        ' with the same supplier and date, and a later 123/1 also joins a plain 123 head.
        sql = sql & "   SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf
        sql = sql & "       WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf
        sql = sql & "               THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf
        sql = sql & "               ELSE NUMCOMPRA END) = @NUMERO " & vbCrLf
        sql = sql & "       AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf
        sql = sql & "       AND CODCOMPRA = INCLUYE),0) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        ' Adds the purchase to an existing group: it is stored under the head's code with INCLUYE
        ' set to its own code. Branch, expense type, cost centre and voucher type are copied from
        ' the head, so MAX() in the next phase sees a single value for them. Supplier, currency,
        ' rates, totals and tax flags keep the member's own values.
        sql = sql & "   IF @CODCOMPRAMAYOR > 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @SUCURSALMAYOR = (SELECT CODSUCURSAL FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & "       SET @GASTOMAYOR = (SELECT CODTIPOGASTO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & "       SET @CENTROMAYOR = (SELECT CODCENTRO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & "       SET @COMPROBANTEMAYOR = (SELECT CODCOMPROBANTE FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & "       INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf
        sql = sql & "       MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf
        sql = sql & "       CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA,FECHAPROCESO,TIMBRADO, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & vbCrLf
        sql = sql & "       VALUES(@CODCOMPRAMAYOR, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & "       @MODALIDAD, @MONEDA, @COT1, @COT2, @GASTOMAYOR, @CENTROMAYOR, @HABERCREDITO, @SUCURSALMAYOR, " & vbCrLf
        sql = sql & "       @COMPROBANTEMAYOR, @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA, @FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   ELSE " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' No head was found, so the purchase heads its own group, with CODCOMPRA and INCLUYE both
        ' set to its code.
        sql = sql & "       INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf
        sql = sql & "       MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf
        sql = sql & "       CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA,FECHAPROCESO,TIMBRADO, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & vbCrLf
        sql = sql & "       VALUES(@CODIGO, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & "       @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & "       @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA, @FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "   FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & "   @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & "   @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA,@FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORGRUPO " & vbCrLf
        sql = sql & " DEALLOCATE CURSORGRUPO " & vbCrLf

        sql = sql & " " & vbCrLf
        ' Second phase: one row per group head. Values that differ between members are resolved
        ' column by column with MAX. So TIVA, TBASEIMPONIBLE and TCOMPRA are each the largest
        ' member value, not a sum, and NUMCOMPRA is the greatest member number compared as text.
        sql = sql & " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf
        sql = sql & "   SELECT CODCOMPRA, MAX(NUMCOMPRA) AS NUMCOMPRA, MAX(FECHACOMPRA) AS FECHACOMPROBANTE, " & vbCrLf
        sql = sql & "   MAX(CODPROVEEDOR), MAX(NOMBREPROVEEDOR), MAX(MODALIDAD), " & vbCrLf
        sql = sql & "   MAX(CODMONEDA), MAX(COTIZACION1), MAX(COTIZACION2), MAX(CODTIPOGASTO), " & vbCrLf
        sql = sql & "   MAX(CODCENTRO), MAX(CUENTAHABERCREDITO), MAX(CODSUCURSAL), MAX(CODCOMPROBANTE), " & vbCrLf
        ' IMPORTACION becomes 2 when the largest member value is 1, and 0 otherwise. Below, 0
        ' selects the domestic path and any other value the import path; the same value is stored
        ' in CONCOMPRAS.ACCION.
        sql = sql & "   CASE WHEN MAX(IMPORTACION) = 1 THEN 2 ELSE 0 END  AS IMPORTACION, " & vbCrLf
        sql = sql & "   MAX(TIVA) AS TOTALIVA, MAX(TBASEIMPONIBLE) AS BASEIMPONIBLE, " & vbCrLf
        sql = sql & "   MAX(TCOMPRA) AS TOTALCOMPRA, MAX(FECHAPROCESO) AS FECHAPROCESO ,  MAX(TIMBRADO) AS TIMBRADO, MAX(IMPUTAIVA), MAX(IMPUTAIRE), MAX(IMPUTAIRP_RSP) , MAX(NOIMPUTA)" & vbCrLf
        sql = sql & "   FROM @TABLA " & vbCrLf
        sql = sql & "   GROUP BY CODCOMPRA " & vbCrLf
        sql = sql & "   ORDER BY FECHACOMPROBANTE, NUMCOMPRA " & vbCrLf
        sql = sql & " " & vbCrLf
        ' Record codes come from the table maximum plus 1, read once, then incremented per group
        ' inside the loop. N groups therefore take N consecutive codes: with a maximum of 900,
        ' three groups get 901, 902 and 903.
        sql = sql & " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & vbCrLf
        ' Tax code used only for the single MAGICIVA row of import groups. MAX picks one code if
        ' several IVA rows of the company match, and the result is NULL if none does.
        sql = sql & " SET @CODIVAIMPORT = (SELECT MAX(CODIVA) FROM IVA WHERE NUMIVA = '10' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " OPEN CURSORCOMPRAS " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA,  @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA , @FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        sql = sql & " " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Counts groups, not source purchases, so the two parts of one split document add 1.
        sql = sql & "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        ' Rounding scale for this group: 0 when the currency has DECIMALES = 0, otherwise the
        ' caller's candecimalesimporte. If no MONEDA row matches, the SELECT leaves @DECIMALES at
        ' its value from the previous group (NULL on the first). A NULL makes the test false, so
        ' the caller's scale is used.
        sql = sql & "   SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & "   IF @DECIMALES = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   ELSE " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   /*Para sacar la / de los comprobantes divididos*/ " & vbCrLf
        ' Domestic groups are posted under the base number, so 123/1 becomes 123. Import groups
        ' keep the full number including the slash.
        sql = sql & "   SET @DIVIDO = CHARINDEX('/',@NUMCOMPRA) " & vbCrLf
        sql = sql & "   IF @IMPORTACION = 0 AND @DIVIDO > 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @NUMCOMPRA = SUBSTRING(@NUMCOMPRA,1,CHARINDEX('/',@NUMCOMPRA)-1) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        ' The line comment is "Nº:", the number and the supplier name, cut to 80 characters
        ' although the variables hold 100. A NULL supplier name makes the whole comment NULL.
        sql = sql & "   SET @COMENTARIOD = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR ),1,80) " & vbCrLf
        sql = sql & "   SET @COMENTARIOH = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR ),1,80) " & vbCrLf
        sql = sql & "   SET @IMPORTEEXENTA = 0 " & vbCrLf
        sql = sql & "   SET @IMPORTEGRAVADA = 0 " & vbCrLf
        sql = sql & "   SET @TOTALFACTURA = 0 " & vbCrLf
        sql = sql & "   SET @IMPORTEIVA = 0 " & vbCrLf
        sql = sql & "   SET @IMPORTEBASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & "   SET @TOTALFORMACOBRO = 0 " & vbCrLf
        sql = sql & "   SET @DIFERENCIA = 0 " & vbCrLf
        ' The 0 here came from ISNULL in the first phase. Turning it back into NULL makes the
        ' header store no expense type or cost centre instead of code 0.
        sql = sql & "   IF @CODTIPOGASTODET = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CODTIPOGASTODET = NULL " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   IF @CODCENTRO = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CODCENTRO = NULL " & vbCrLf
        sql = sql & "   END " & vbCrLf
        ' The header is inserted first, with all amounts 0 and no accounts, because the detail and
        ' tax rows need @CODCONCOMPRA. The UPDATE at the end of the loop fills in the amounts.
        ' NUMCOMPRA gets the sequence number and NUMCOMPROBANTE the document number.
        sql = sql & "   INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf
        sql = sql & "   CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf
        sql = sql & "   CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf
        sql = sql & "   FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & vbCrLf
        sql = sql & "   IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, NROTIMBRADO, TIPODOCUMENTO, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA ) " & vbCrLf
        sql = sql & "   VALUES(@CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & vbCrLf
        sql = sql & "   @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & vbCrLf
        sql = sql & "   @FECHACOMPROBANTE,0,0,0,0,0,0,@COTIZACION1,@COTIZACION2,GETDATE(),@IMPORTACION,@CODTIPOGASTODET, @TIMBRADO, 1, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf
        ' Per-group accumulators. @TOTALDEBE gathers debit amounts and @TOTALHABER the amount
        ' credited on the supplier side. @TOTALFORMACOBRO, reset above, gathers what credit lines
        ' already cover; the cash path compares it with @TOTALDEBE.
        sql = sql & "   SET @TOTALEXE = 0 " & vbCrLf
        sql = sql & "   SET @TOTALGRA = 0 " & vbCrLf
        sql = sql & "   SET @TOTALDESCUENTOEXE = 0 " & vbCrLf
        sql = sql & "   SET @TOTALDESCUENTOGRA = 0 " & vbCrLf
        sql = sql & "   SET @TOTALIVA = 0 " & vbCrLf
        sql = sql & "   SET @TOTALIMPONIBLE = 0 " & vbCrLf
        sql = sql & "   SET @TOTALDEBE = 0 " & vbCrLf
        sql = sql & "   SET @TOTALHABER = 0 " & vbCrLf
        sql = sql & "   IF @IMPORTACION = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' Sums tax per rate over all members' detail lines with a nonzero rate, joined to the
        ' company's IVA row for that percentage. IMPORTE is cost after the line discount times
        ' quantity; IMPUESTO divides that by COHEFICIENTE and applies the rate. Example: cost 110,
        ' discount 10, quantity 2, rate 10, COHEFICIENTE 1.1 gives IMPORTE 99 × 2 = 198 and
        ' IMPUESTO 198 / 1.1 × 10 / 100 = 18.
        sql = sql & "       DECLARE CURSORIVA CURSOR STATIC FOR " & vbCrLf
        sql = sql & "       SELECT MAX(I.CODIVA) AS CODIVA, " & vbCrLf
        sql = sql & "       SUM((CD.COSTOBRUTO - ((CD.COSTOBRUTO* ISNULL(ISNULL(CD.[DESC],0),0))/100 ))* CD.CANTIDADCOMPRA) AS IMPORTE, " & vbCrLf
        sql = sql & "       SUM(((((CD.COSTOBRUTO - ((CD.COSTOBRUTO* ISNULL(ISNULL(CD.[DESC],0),0))/100 ))* CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100)) AS IMPUESTO  " & vbCrLf
        sql = sql & "       FROM COMPRASDETALLE CD with (NOLOCK) , PRODUCTOS P with (NOLOCK), IVA I with (NOLOCK) " & vbCrLf
        sql = sql & "       WHERE CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & "       AND CD.IVA <> 0 AND CD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA =  @EMPRESA " & vbCrLf
        sql = sql & "       AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "       GROUP BY CD.IVA " & vbCrLf
        sql = sql & "       OPEN CURSORIVA " & vbCrLf
        sql = sql & "       FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & "       WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        ' One tax row is written per rate. The rounded tax is added both to the debit total and to
        ' the supplier credit total.
        sql = sql & "           INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & "           VALUES(@CODIVA,ROUND(@IMPORTESIVA,@CANDECIMALES),@CODCONCOMPRA, ROUND(@IMPUESTO, @CANDECIMALES)) " & vbCrLf
        sql = sql & "           SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & "           FETCH NEXT FROM CURSORIVA INTO @CODIVA, @IMPORTESIVA, @IMPUESTO " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       CLOSE CURSORIVA " & vbCrLf
        sql = sql & "       DEALLOCATE CURSORIVA " & vbCrLf
        ' Line numbers restart at 1 for each group. Every fetched account row takes a number,
        ' whichever branch writes it.
        sql = sql & "       SET @CONLINEA = 0 " & vbCrLf
        sql = sql & "       DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & "  " & vbCrLf
        ' Produces one row per merchandise account among the members' detail lines. Each row
        ' carries four amounts, each summed separately for the same account.
        sql = sql & "       SELECT  P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf

        ' Exempt amount: gross cost times quantity of rate-0 lines, before discount. The discount
        ' is reported separately in the next column.
        sql = sql & "       ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf
        sql = sql & "       FROM COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK) " & vbCrLf
        sql = sql & "       WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & "       AND COD.IVA = 0 AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "       AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf

        sql = sql & "  " & vbCrLf

        ' Exempt discount: the line discount percentage of gross cost, times quantity, rounded to
        ' the group scale. For example, cost 50, discount 10 and quantity 3 give 15.
        sql = sql & "       ISNULL((SELECT ROUND( SUM(  (((COD.COSTOBRUTO*ISNULL(COD.[DESC],0))/100 )) * COD.CANTIDADCOMPRA    ) ,@CANDECIMALES)    " & vbCrLf
        sql = sql & "       FROM COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK)  " & vbCrLf
        sql = sql & "       WHERE(COD.CODPRODUCTO = PR.CODPRODUCTO)    " & vbCrLf
        sql = sql & "       AND COD.IVA = 0 AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "       AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS DESCUENTOEXENTA, " & vbCrLf


        sql = sql & "  " & vbCrLf
        ' Taxed amount: discounted cost times quantity, divided by COHEFICIENTE, with the discount
        ' added back. With the earlier example (110, 10, 2, COHEFICIENTE 1.1): 198 / 1.1 = 180,
        ' plus 11 × 2 = 22, gives 202.
        sql = sql & "           ISNULL((SELECT SUM((((COD.COSTOBRUTO - (COD.COSTOBRUTO*ISNULL(COD.[DESC],0))/100  ))* COD.CANTIDADCOMPRA) / I.COHEFICIENTE  + ((COD.COSTOBRUTO*ISNULL(COD.[DESC],0))/100  )* COD.CANTIDADCOMPRA)  " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE COD with (NOLOCK),  IVA I with (NOLOCK), PRODUCTOS PR with (NOLOCK)" & vbCrLf
        sql = sql & "           WHERE COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 " & vbCrLf
        sql = sql & "           AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA, " & vbCrLf
        sql = sql & "  " & vbCrLf

        ' Taxed discount, rounded to the group scale; in the example this is 11 × 2 = 22.
        sql = sql & "           ISNULL((SELECT ROUND( SUM(  ((((COD.COSTOBRUTO*ISNULL(COD.[DESC],0))/100 ))* COD.CANTIDADCOMPRA)    ) ,@CANDECIMALES)  " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE COD with (NOLOCK),  IVA I with (NOLOCK), PRODUCTOS PR  with (NOLOCK) " & vbCrLf
        sql = sql & "           WHERE COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 " & vbCrLf
        sql = sql & "           AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS DESCUENTOGRAVADA   " & vbCrLf
        sql = sql & "  " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE CD with (NOLOCK) " & vbCrLf
        sql = sql & "           INNER JOIN PRODUCTOS P with (NOLOCK) ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & "           WHERE CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & "  " & vbCrLf
        sql = sql & "       OPEN CURSORDETALLE " & vbCrLf
        sql = sql & "       FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE, " & vbCrLf
        sql = sql & "       @DESCUENTOEXENTADETALLE,@IMPORTEGRAVADADETALLE,@DESCUENTOGRAVADADETALLE " & vbCrLf
        sql = sql & "       WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "    " & vbCrLf
        ' A row with a positive exempt or taxed amount is written as a debit (TIPOMOVIMIENTO 0)
        ' and counts toward @TOTALDEBE. Otherwise both amounts are zero or negative, and the row
        ' is written as a credit with its signs flipped. A row whose amounts are both 0 therefore
        ' produces a credit line of zeros.
        sql = sql & "           IF @IMPORTEEXENTADETALLE > 0 OR @IMPORTEGRAVADADETALLE > 0 " & vbCrLf
        sql = sql & "           BEGIN " & vbCrLf
        sql = sql & "               INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & "               IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "               VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf
        sql = sql & "               ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "               SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           END " & vbCrLf
        sql = sql & "           ELSE   /*  AQUI PRODUCTO DESCUENTO QUE AL SER NEGATIVO DEBE IR AL HABER */  " & vbCrLf
        sql = sql & "           BEGIN " & vbCrLf
        sql = sql & "               INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & "               IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "               VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES)*-1, " & vbCrLf
        sql = sql & "               ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES)*-1, 1 ,@COMENTARIOD) " & vbCrLf
        ' The flipped credit counts as already covered. The running total rounds to one decimal
        ' first, then to the group scale. With scale 2, −50.26 becomes −50.3 and is added as 50.3,
        ' while the line stores 50.26; the 0.04 gap ends up in @DIFERENCIA.
        sql = sql & "       SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + ROUND(ROUND(@IMPORTEEXENTADETALLE,1), @CANDECIMALES)*-1 + ROUND(ROUND(@IMPORTEGRAVADADETALLE,1), @CANDECIMALES)*-1 " & vbCrLf
        sql = sql & "            " & vbCrLf
        sql = sql & "            " & vbCrLf
        sql = sql & "           END " & vbCrLf
        sql = sql & "    " & vbCrLf
        ' These totals accumulate in both branches with the original sign, so a negative account
        ' row lowers the exempt, taxed and base totals.
        sql = sql & "           SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALIMPONIBLE = @TOTALIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "          /* SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) */ " & vbCrLf

        ' The discount totals feed the separate discount credit line written after the supplier or
        ' payment lines.
        sql = sql & "           SET  @TOTALDESCUENTOEXE =  @TOTALDESCUENTOEXE +  ROUND(@DESCUENTOEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALDESCUENTOGRA =  @TOTALDESCUENTOGRA +  ROUND(@DESCUENTOGRAVADADETALLE, @CANDECIMALES) " & vbCrLf


        sql = sql & "           /*total haber = totalgravada + iva (no incluye importe exento)*/ " & vbCrLf
        ' In the example, tax 18 plus taxed 202 gives 220 on the supplier side, which equals the
        ' debits 18 + 202.
        sql = sql & "           SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@DESCUENTOEXENTADETALLE,@IMPORTEGRAVADADETALLE,@DESCUENTOGRAVADADETALLE " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & "       DEALLOCATE CURSORDETALLE " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   ELSE /*Si es una compra de importación*/ " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' An import group posts the header tax TIVA as one MAGICIVA row, with IMPORTE 0, under
        ' @CODIVAIMPORT. It is debited, but it is not added to @TOTALHABER, because that total is
        ' set from the header total next.
        sql = sql & "       IF @TIVA > 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "       /*IVA*/ " & vbCrLf
        sql = sql & "           INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & "           VALUES(@CODIVAIMPORT,0,@CODCONCOMPRA, ROUND(@TIVA, @CANDECIMALES)) " & vbCrLf
        sql = sql & "           SET  @TOTALIVA =  @TOTALIVA + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALDEBE = @TOTALDEBE + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf
        sql = sql & "       END " & vbCrLf
        ' For imports, the base and the supplier amount come from the header values (MAX over
        ' members), not from the detail lines.
        sql = sql & "       SET @TOTALIMPONIBLE = @TBASEIMPONIBLE " & vbCrLf
        sql = sql & "       SET @TOTALHABER =  @TCOMPRA " & vbCrLf
        sql = sql & "       SET @CONLINEA = 0 " & vbCrLf
        sql = sql & "       DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        ' ORDEN 1 covers lines with FACTORPROMEDIO > 0. Each is valued as gross cost plus the
        ' factor truncated to five decimals (third ROUND argument 1), times quantity; for example,
        ' a factor of 1.2345678 becomes 1.23456. Amounts are split into rate-0 and taxed per
        ' merchandise account.
        sql = sql & "           SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf
        sql = sql & "           ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK) " & vbCrLf
        sql = sql & "           WHERE COD.CODPRODUCTO = PR.CODPRODUCTO   " & vbCrLf
        sql = sql & "           AND COD.IVA = 0 AND COD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & "           ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK)" & vbCrLf
        sql = sql & "           WHERE COD.CODPRODUCTO = PR.CODPRODUCTO   " & vbCrLf
        sql = sql & "           AND COD.IVA <> 0  AND COD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & "           FROM COMPRASDETALLE CD with (NOLOCK) " & vbCrLf
        sql = sql & "           INNER JOIN PRODUCTOS P with (NOLOCK) ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & "           WHERE CD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & "           AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & "           UNION ALL /*Comprobante del IVA*/ " & vbCrLf
        ' ORDEN 2 covers lines without a factor, taken only from member purchases whose
        ' BASEIMPONIBLE is 0, at plain cost times quantity. ORDER BY ORDEN writes all factor rows
        ' before these.
        sql = sql & "           SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf
        sql = sql & "           ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & "           FROM COMPRAS C with (NOLOCK), COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK) " & vbCrLf
        sql = sql & "           WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf
        sql = sql & "           AND COD.CODPRODUCTO = PR.CODPRODUCTO   " & vbCrLf
        sql = sql & "           AND COD.IVA = 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & "           ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & "           FROM COMPRAS C with (NOLOCK), COMPRASDETALLE COD with (NOLOCK), PRODUCTOS PR with (NOLOCK) " & vbCrLf
        sql = sql & "           WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf
        sql = sql & "           AND COD.CODPRODUCTO = PR.CODPRODUCTO   " & vbCrLf
        sql = sql & "           AND COD.IVA <> 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & "           AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & "           FROM COMPRAS C with (NOLOCK) " & vbCrLf
        sql = sql & "           INNER JOIN COMPRASDETALLE CD with (NOLOCK) ON C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf
        sql = sql & "           INNER JOIN PRODUCTOS P with (NOLOCK) ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & "           WHERE CD.FACTORPROMEDIO = 0 AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & "           AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "           GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & "           ORDER BY ORDEN " & vbCrLf
        sql = sql & "       OPEN CURSORDETALLE " & vbCrLf
        sql = sql & "       FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "       WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        ' Every import row is written as a debit and adds both amounts to @TOTALDEBE. Nothing is
        ' added to @TOTALFORMACOBRO here.
        sql = sql & "           SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "           INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & "           IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "           VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf
        sql = sql & "           ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "           SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & "       DEALLOCATE CURSORDETALLE " & vbCrLf
        ' With a positive base, the excess of the summed taxed amounts over the header total is
        ' credited to the company's CUENTAIMPORTACION; for example, 1200 − 1000 = 200. @TOTALEXE
        ' is zeroed after the lines are written, so the header, the supplier line and the cash
        ' allocation then see no exempt amount.
        sql = sql & "       IF @TBASEIMPONIBLE > 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           /*(Haber)conventas detalle por la diferencia entre el costo total importado y el total de la factura de origen */ " & vbCrLf
        sql = sql & "           SET @CUENTACOMPRADETALLE = (SELECT CUENTAIMPORTACION FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & "           SET @IMPORTEGRAVADADETALLE =   @TOTALGRA - @TCOMPRA " & vbCrLf
        sql = sql & "       SET @TOTALEXE = 0 " & vbCrLf
        sql = sql & "       SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "       INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & "       IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "       VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, 0, " & vbCrLf
        sql = sql & "       ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & "  " & vbCrLf
        sql = sql & " /* FIN si es una compra de importación*/ " & vbCrLf
        sql = sql & "  " & vbCrLf
        sql = sql & " IF @MODALIDADPAGO = 1 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   /*  por el credito */ " & vbCrLf
        sql = sql & "   SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "   INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, " & vbCrLf
        sql = sql & "   IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "   VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERCREDITO, " & vbCrLf
        sql = sql & "   @TOTALEXE - @TOTALDESCUENTOEXE, @TOTALHABER - @TOTALDESCUENTOGRA, 1 ,@COMENTARIOH) " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf


        ' The discount credit line uses the CONPARAMETRO account and is written only when at least
        ' one discount total is positive.
        sql = sql & "   IF @TOTALDESCUENTOEXE > 0 OR @TOTALDESCUENTOGRA > 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "       INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, " & vbCrLf
        sql = sql & "       IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "       VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERDESCUENTO, @TOTALDESCUENTOEXE, @TOTALDESCUENTOGRA, 1 ,@COMENTARIOH) " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   /*  por el contado */ " & vbCrLf
        ' @IMPORTEEXENTADETALLE is reused here as the exempt amount still left to allocate among
        ' the payment lines.
        sql = sql & "   SET @IMPORTEEXENTADETALLE = @TOTALEXE " & vbCrLf
        sql = sql & "   /* FORMA DE PAGO DE LA COMPRA */ " & vbCrLf
        sql = sql & "   DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR "
        sql = sql & vbCrLf
        sql = sql & "   /*/*/*SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE * CFP.COTIZACION1/@COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & "   FROM COMPRASFORMAPAGO CFP with (NOLOCK) " & vbCrLf
        sql = sql & "   INNER JOIN TIPOPAGO TP with (NOLOCK) ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & "   WHERE CFP.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "   GROUP BY TP.CODPLANCUENTA */*/*/" & vbCrLf

        sql = sql & "" & vbCrLf
        sql = sql & "" & vbCrLf
        ' Sums all members' payments per account, converted to the group currency as amount ×
        ' payment rate / group @COTIZACION1. For example, 10 paid at rate 7000 into a group at
        ' rate 1 gives 70000.
        sql = sql & "   SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE * CFP.COTIZACION1/@COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & "   FROM COMPRASFORMAPAGO CFP with (NOLOCK) " & vbCrLf
        sql = sql & "   INNER JOIN TIPOPAGO TP with (NOLOCK) ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & "   INNER JOIN COMPRAS C with (NOLOCK) ON CFP.CODCOMPRA = C.CODCOMPRA " & vbCrLf
        sql = sql & "   INNER JOIN TIPOCOMPROBANTE TC with (NOLOCK) ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf

        sql = sql & "   WHERE CFP.CODCOMPRA IN (SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        ' The first part uses TIPOPAGO.CODPLANCUENTA and the second uses CODPLANCUENTA2. Their
        ' conditions on the listed voucher type codes and payment type code are exact complements.
        ' So, for non-NULL codes, each payment falls into exactly one part.
        sql = sql & "   AND (TC.NUMTIPOCOMPRO = 'EX' OR TC.NUMTIPOCOMPRO = 'EXT' OR TC.NUMTIPOCOMPRO = 'REVER' or TP.NUMTIPOPAGO <> 'EFE') " & vbCrLf
        sql = sql & "   GROUP BY TP.CODPLANCUENTA " & vbCrLf
        sql = sql & "" & vbCrLf
        sql = sql & "   UNION ALL " & vbCrLf
        sql = sql & "" & vbCrLf
        sql = sql & "   SELECT TP.CODPLANCUENTA2 AS CODPLANCUENTA, SUM(CFP.IMPORTE * CFP.COTIZACION1/@COTIZACION1) AS IMPORTE " & vbCrLf
        sql = sql & "   FROM COMPRASFORMAPAGO CFP with (NOLOCK) " & vbCrLf
        sql = sql & "   INNER JOIN TIPOPAGO TP with (NOLOCK) ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & "   INNER JOIN COMPRAS C with (NOLOCK) ON CFP.CODCOMPRA = C.CODCOMPRA " & vbCrLf
        sql = sql & "   INNER JOIN TIPOCOMPROBANTE TC with (NOLOCK) ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf
        sql = sql & "   WHERE CFP.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "   AND TC.NUMTIPOCOMPRO <> 'EX' AND TC.NUMTIPOCOMPRO <> 'EXT' AND TC.NUMTIPOCOMPRO <> 'REVER' and TP.NUMTIPOPAGO = 'EFE' " & vbCrLf
        sql = sql & "   GROUP BY TP.CODPLANCUENTA2 " & vbCrLf

        sql = sql & "" & vbCrLf
        sql = sql & "" & vbCrLf

        sql = sql & "   OPEN CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "   FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "   WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        sql = sql & "       SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        ' The running total for @DIFERENCIA rounds to one decimal first. With scale 0, 1234.46
        ' becomes 1234.5 and then 1235, while the line written below stores 1234.
        sql = sql & "       SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + ROUND(ROUND(@IMPORTEGRAVADADETALLE,1), @CANDECIMALES) " & vbCrLf
        ' Payments use up the exempt amount first, then go to taxed, and every payment line is a
        ' credit. Example: 300 exempt with payments of 200 and 500. The first line is 200 exempt,
        ' leaving 100. The second line is 100 exempt and 400 taxed, leaving 0. Any later payment
        ' goes wholly to taxed.
        sql = sql & "       IF ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES) < = @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, " & vbCrLf
        sql = sql & "           IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "           VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, " & vbCrLf
        sql = sql & "           ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES), 0, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "           SET @IMPORTEEXENTADETALLE =  @IMPORTEEXENTADETALLE - ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       ELSE " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           IF @IMPORTEEXENTADETALLE < ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & "           BEGIN " & vbCrLf
        sql = sql & "               SET @IMPORTEGRAVADADETALLE =  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) - @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & "               INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, " & vbCrLf
        sql = sql & "               IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "               VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, " & vbCrLf
        sql = sql & "               @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & "               SET @IMPORTEEXENTADETALLE = 0 " & vbCrLf
        sql = sql & "           END " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & "   CLOSE CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "   DEALLOCATE CURSORDETALLECONTADO " & vbCrLf
        sql = sql & "  " & vbCrLf

        sql = sql & "   /*  por el descuento */ " & vbCrLf
        sql = sql & "   IF @TOTALDESCUENTOEXE > 0 OR @TOTALDESCUENTOGRA > 0 " & vbCrLf
        sql = sql & "   BEGIN " & vbCrLf
        ' In the cash path the discount also counts as covered, and it is added before its line is
        ' written.
        sql = sql & "       SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + @TOTALDESCUENTOEXE + @TOTALDESCUENTOGRA " & vbCrLf
        sql = sql & "       SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & "       INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, " & vbCrLf
        sql = sql & "       IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & "       VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERDESCUENTO, @TOTALDESCUENTOEXE, " & vbCrLf
        sql = sql & "       @TOTALDESCUENTOGRA, 1 ,@COMENTARIOH) " & vbCrLf
        sql = sql & "   END " & vbCrLf

        ' This is what the payment and discount lines leave uncovered against the debits,
        ' including the rounding gaps. For example, debits of 220 against 219.9 covered give 0.1.
        sql = sql & "   SET @DIFERENCIA = @TOTALDEBE - @TOTALFORMACOBRO " & vbCrLf

        sql = sql & "   if @importacion = 0              " & vbCrLf
        sql = sql & "   begin              " & vbCrLf

        sql = sql & "       /*Update en ConComprasDetalle*/ " & vbCrLf
        ' A domestic group absorbs the difference into the last line written (@CONLINEA): the
        ' discount line, the last payment line or, with neither, the last merchandise row. It goes
        ' to the exempt column while exempt amount remains unallocated, otherwise to taxed. Import
        ' groups and credit purchases get no such adjustment.
        sql = sql & "       IF @IMPORTEEXENTADETALLE > 0 " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           UPDATE CONCOMPRASDETALLE SET IMPORTEEXENTO = IMPORTEEXENTO + @DIFERENCIA " & vbCrLf
        sql = sql & "           WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "       ELSE " & vbCrLf
        sql = sql & "       BEGIN " & vbCrLf
        sql = sql & "           UPDATE CONCOMPRASDETALLE SET IMPORTENETOGRAVADO = IMPORTENETOGRAVADO + @DIFERENCIA " & vbCrLf
        sql = sql & "           WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & "       END " & vbCrLf
        sql = sql & "   END " & vbCrLf
        sql = sql & " end             " & vbCrLf

        ' This applies to any group with a positive header base, domestic or import. The
        ' expression equals @TOTALGRA, so the header's IMPORTEGRABADA becomes the summed taxed
        ' amounts, e.g. 202 instead of 220 in the domestic example.
        sql = sql & " IF @TBASEIMPONIBLE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & "   SET @TOTALHABER =  @TCOMPRA + (@TOTALGRA - @TCOMPRA) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*Update en ConCompras*/ " & vbCrLf
        ' The header gets its final amounts only now, because the totals are built while the lines
        ' are written.
        sql = sql & " UPDATE CONCOMPRAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALHABER, " & vbCrLf
        sql = sql & " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @TOTALIMPONIBLE " & vbCrLf
        sql = sql & " WHERE CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf
        sql = sql & " /*Update en compras*/ " & vbCrLf
        ' Links every member purchase to the new record. This is what the CODCONCOMPRA IS NULL
        ' filter uses to exclude them from later runs.
        sql = sql & " UPDATE COMPRAS SET CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf
        sql = sql & " WHERE CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        ' Advances both sequences for the next group, keeping code and number in step.
        sql = sql & " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA,  @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA, @FECHAPROCESO, @TIMBRADO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORCOMPRAS " & vbCrLf
        sql = sql & " DEALLOCATE CURSORCOMPRAS " & vbCrLf
        ' The batch's only result set: the number of groups posted, read back as CONTADOR.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "

        ' Errors from opening the connection, executing the batch or committing are caught below
        ' and turned into a message.
        Try
            ser = New BD.ABD
            cnn = New System.Data.SqlClient.SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation only works if the database allows it. Every insert and update in
            ' the batch commits or rolls back together. The transaction name is reused by
            ' Rollback.
            myTrans = cnn.BeginTransaction(Data.IsolationLevel.Snapshot, "IntegracionContableCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 lets the batch run for about 83 hours.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Try
                ' The batch should yield one row. If none is read, accessing the column throws;
                ' the exception is rethrown to the outer handler, which rolls back.
                dr.Read()
                contador = CLng(dr("CONTADOR"))
            Catch ex As Exception
                Throw
            Finally
                ' The reader has to be closed before Commit, because the connection cannot run
                ' other commands while a reader is open.
                dr.Close()
            End Try
            ' Separate messages for 0, 1 and several groups. With 0 nothing was written, so the
            ' commit below only ends the transaction.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            ElseIf contador = 1 Then
                mensaje = "Se ha Integrado 1 Comprobante ..."
            Else
                mensaje = "Se han Integrado " & contador & " Comprobantes..."
            End If
            ' The commit happens only after the count has been read, so a failure while reading
            ' leaves nothing posted.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' Shows the full exception text to the user before rolling back.
            MsgBox(ex.ToString)
            Try
                ' Rolls back the named transaction. If myTrans was never created, or the rollback
                ' itself fails, the inner handler absorbs it, and every outcome returns the same
                ' text.
                myTrans.Rollback("IntegracionContableCompras")
            Catch exro As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Closes the connection on every path, including the returns inside the handlers.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
