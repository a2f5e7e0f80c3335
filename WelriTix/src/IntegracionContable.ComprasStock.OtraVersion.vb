Imports System.Data
Imports System.Data.SqlClient
Imports BD.ABD
Imports BD.Funciones
Imports WelriTix.Parametros
Imports GarnoVio

Namespace WelriTix
Partial Public Class IntegracionContable
''' <summary>
''' Turns pending stock purchases into accounting purchase entries, using one T-SQL batch that is
''' built as a string and run inside a single transaction. The batch first groups purchases whose
''' numbers differ only by a '/suffix' under a leader purchase. For each group it writes a
''' CONCOMPRAS header, MAGICIVA tax rows and CONCOMPRASDETALLE lines, then stamps the member COMPRAS
''' rows with the new header code so a later run skips them. Local purchases are split by VAT rate
''' and merchandise account, while import purchases use header totals plus a cost-factor adjustment
''' line. The counterpart goes either to the provider account or across the payment forms, and the
''' returned text reports how many groups were posted.
''' </summary>
Public Function ComprasStock(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CondicionesCompras As String) As String

        ' Receives the CONTADOR value from the batch's final SELECT, which is the number of groups
        ' posted; it picks the message returned to the caller.
        Dim contador As Long

        Dim libroCompra As New GalleTor.LibroCompra
        'Para obtener el número de Compra
        Dim comprabd As Long

        ' The number returned here seeds @NUMCOMPRACON, which the batch stores as NUMCOMPRA of the
        ' first header and raises by one per group, so headers posted in one run get consecutive
        ' numbers.
        comprabd = libroCompra.NuevaCompra(codEmpresa)

        sql = ""

        ' Everything from here to the final SELECT is one batch sent as a single command, so the
        ' variables declared below stay alive across all the cursors and loops that follow.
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
        sql = sql & " DECLARE @COMENTARIOD VARCHAR(250),@COMENTARIOH VARCHAR(250) " & vbCrLf
        sql = sql & " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf
        sql = sql & " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TOTALIVA NUMERIC(18,5), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIMPONIBLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TOTALDEBE NUMERIC(18,5), @TOTALHABER NUMERIC(18,5), @TOTALFORMACOBRO NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CODIVAIMPORT NUMERIC(9), @DIVIDO INT " & vbCrLf
        sql = sql & " DECLARE @CODIGO NUMERIC(18), @NUMERO VARCHAR(20), @ORDEN INT, @TIVA NUMERIC(18,5), @TBASEIMPONIBLE NUMERIC(18,5), @TCOMPRA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @FECHA DATETIME, @CODPRO NUMERIC(18), @NUMPRO VARCHAR(30), @MODALIDAD INT, @PROVEEDOR VARCHAR(80) " & vbCrLf
        sql = sql & " DECLARE @MONEDA NUMERIC(9), @COT1 NUMERIC(18,5), @COT2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TIPOGASTO NUMERIC(9), @CENTRO NUMERIC(9), @HABERCREDITO NUMERIC(25), @CODSUC NUMERIC(9), @COMPROBANTE NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CODCOMPRAMAYOR NUMERIC(18), @POS INT, @SUCURSALMAYOR NUMERIC(9), @GASTOMAYOR NUMERIC(9), @CENTROMAYOR NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @COMPROBANTEMAYOR  NUMERIC(9), @IMPORTACION INT " & vbCrLf
        ' @TABLA maps each source purchase (INCLUYE) to the leader of its group (CODCOMPRA); a
        ' leader row is the one where CODCOMPRA = INCLUYE, and the later per-group queries use
        ' "INCLUYE FROM @TABLA WHERE CODCOMPRA = leader" to reach every member.
        sql = sql & " DECLARE @TABLA TABLE(CODCOMPRA NUMERIC(18), NUMCOMPRA VARCHAR(20), INCLUYE NUMERIC(18), " & vbCrLf
        sql = sql & " FECHACOMPRA DATETIME,CODPROVEEDOR NUMERIC(18),NUMPROVEEDOR VARCHAR(30), NOMBREPROVEEDOR VARCHAR(80), " & vbCrLf
        sql = sql & " MODALIDAD INT, CODMONEDA NUMERIC(9), COTIZACION1 NUMERIC(18,5), COTIZACION2 NUMERIC(18,5), " & vbCrLf
        sql = sql & " CODTIPOGASTO NUMERIC(9), CODCENTRO NUMERIC(9), CUENTAHABERCREDITO NUMERIC(25), CODSUCURSAL NUMERIC(9), " & vbCrLf
        sql = sql & " CODCOMPROBANTE NUMERIC(9), IMPORTACION INT, TIVA NUMERIC(18,5), TBASEIMPONIBLE NUMERIC(18,5), TCOMPRA NUMERIC(18,5)) " & vbCrLf
        sql = sql & " DECLARE @NROTIMBRADO VARCHAR(25),  @CODIVAEXENTO NUMERIC(9), @VARMODALIDADPAGO INTEGER, @OBSERVACION VARCHAR(180) " & vbCrLf
        sql = sql & "  DECLARE @TIPOPAGO VARCHAR (50), @COMENTARIO VARCHAR (200) "
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        ' The caller's numeric arguments are pasted into the text as literals, so they become
        ' constants of the batch rather than command parameters.
        sql = sql & " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO =   " & codUsuario & " " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON =    " & comprabd & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        sql = sql & " SET @CODIVAEXENTO = ISNULL((SELECT MAX(CODIVA) FROM IVA WHERE PORCENTAJEIVA = 0 AND COHEFICIENTE = 1 AND CODEMPRESA = @EMPRESA),0) " & vbCrLf
        sql = sql & " /*Para agrupar los comprobantes que fueron divididos*/ " & vbCrLf
        ' STATIC cursor over the purchases still to post: no ESTADO, no CODCONCOMPRA and no
        ' CONCOMPRAS row, a provider with a ledger account, every product with a CUENTAMERCADERIA
        ' and every payment type with a ledger account; a purchase that fails any one of these
        ' counts is left out entirely.
        sql = sql & " DECLARE CURSORGRUPO CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT C.CODCOMPRA AS CODCOMPRA, " & vbCrLf
        sql = sql & " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, " & vbCrLf
        sql = sql & " CAST(C.FECHACOMPRA AS DATETIME) AS FECHA, " & vbCrLf
        sql = sql & " C.CODPROVEEDOR AS CODPROVEEDOR, " & vbCrLf
        sql = sql & " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " & vbCrLf
        sql = sql & " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & vbCrLf
        sql = sql & " C.MODALIDADPAGO AS MODALIDADPAGO, " & vbCrLf
        sql = sql & " C.CODMONEDA AS CODMONEDA, " & vbCrLf
        sql = sql & " C.COTIZACION1 AS COTIZACION1, " & vbCrLf
        sql = sql & " C.COTIZACION2 AS COTIZACION2, " & vbCrLf
        sql = sql & " ISNULL(C.CODTIPOGASTODET, 0) AS CODTIPOGASTODET, " & vbCrLf
        sql = sql & " ISNULL(C.CODCENTRO, 0) AS CODCENTRO, " & vbCrLf
        sql = sql & " PR.CODPLANCUENTA AS CUENTAHABERCREDITO, " & vbCrLf
        ' When the branch belongs to a parent branch, the purchase is booked under the parent;
        ' otherwise its own branch is used.
        sql = sql & " CASE WHEN S.CODSUCURSALPERTENECE IS NOT NULL THEN S.CODSUCURSALPERTENECE " & vbCrLf
        sql = sql & " ELSE C.CODSUCURSAL END AS CODSUCURSAL, " & vbCrLf
        sql = sql & " C.CODCOMPROBANTE AS CODCOMPROBANTE, C.IMPORTACION AS IMPORTACION, " & vbCrLf
        sql = sql & " C.TOTALIVA AS TOTALIVA, C.BASEIMPONIBLE AS BASEIMPONIBLE, C.TOTALCOMPRA AS TOTALCOMPRA " & vbCrLf
        sql = sql & " FROM COMPRAS C " & vbCrLf
        sql = sql & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
        sql = sql & " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf
        sql = sql & " INNER JOIN TIPOCOMPROBANTE T  ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf
        sql = sql & " WHERE C.CODEMPRESA =  @EMPRESA  " & vbCrLf
        sql = sql & " AND C.ESTADO IS NULL AND C.CODCONCOMPRA IS NULL " & vbCrLf
        sql = sql & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CD.CODPRODUCTO) FROM COMPRASDETALLE CD INNER JOIN PRODUCTOS P ON " & vbCrLf
        sql = sql & " CD.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND CD.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CP.CODTIPOPAGO) FROM COMPRASFORMAPAGO CP INNER JOIN TIPOPAGO TP ON " & vbCrLf
        sql = sql & " CP.CODTIPOPAGO = TP.CODTIPOPAGO WHERE TP.CODPLANCUENTA IS NULL AND CP.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf
        ' CondicionesCompras is appended verbatim after the fixed conditions and before ORDER BY,
        ' so it must be empty or start with AND (or another clause that continues a WHERE).
        sql = sql & " " & CondicionesCompras & " " & vbCrLf
        ' This order makes the plain number sort ahead of its split parts for the same date and
        ' provider; for example "123" comes before "123/1", so the leader is already in @TABLA
        ' when the parts are read.
        sql = sql & " ORDER BY FECHA, NUMPROVEEDOR, NUMCOMPRA " & vbCrLf
        sql = sql & " OPEN CURSORGRUPO " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' @POS marks a split number. For "123/2" it is 4, and the lookup compares the base "123"
        ' with each leader's number, cut at its own '/' when it has one.
        sql = sql & " SET @POS = (SELECT CHARINDEX('/',@NUMERO)) " & vbCrLf
        sql = sql & " IF @POS > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf
        sql = sql & " WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf
        sql = sql & " THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf
        sql = sql & " ELSE NUMCOMPRA END) =  SUBSTRING(@NUMERO,1,CHARINDEX('/',@NUMERO)-1) " & vbCrLf
        sql = sql & " AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf
        ' Only leader rows (CODCOMPRA = INCLUYE) of the same provider and date can be matched;
        ' with no match the result is 0. For example, with only "123/1" and "123/2" present,
        ' "123/1" finds nothing and becomes the leader, and "123/2" then joins it because "123/1"
        ' cuts to "123".
        sql = sql & " AND CODCOMPRA = INCLUYE ),0) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' A number without '/' matches a leader whose number, cut at '/', equals it, so a plain
        ' "123" can join a group that a split part "123/1" started earlier in the cursor order.
        sql = sql & " SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf
        sql = sql & " WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf
        sql = sql & " THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf
        sql = sql & " ELSE NUMCOMPRA END) = @NUMERO " & vbCrLf
        sql = sql & " AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf
        sql = sql & " AND CODCOMPRA = INCLUYE),0) " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' A member takes the leader's branch, expense type, cost center and voucher type, so these
        ' values are the same across the group and the MAX in CURSORCOMPRAS returns the leader's
        ' values; the other columns keep the member's own values.
        sql = sql & " IF @CODCOMPRAMAYOR > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @SUCURSALMAYOR = (SELECT CODSUCURSAL FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & " SET @GASTOMAYOR = (SELECT CODTIPOGASTO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & " SET @CENTROMAYOR = (SELECT CODCENTRO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & " SET @COMPROBANTEMAYOR = (SELECT CODCOMPROBANTE FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf
        sql = sql & " INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf
        sql = sql & " MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf
        sql = sql & " CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA) " & vbCrLf
        sql = sql & " VALUES(@CODCOMPRAMAYOR, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & " @MODALIDAD, @MONEDA, @COT1, @COT2, @GASTOMAYOR, @CENTROMAYOR, @HABERCREDITO, @SUCURSALMAYOR, " & vbCrLf
        sql = sql & " @COMPROBANTEMAYOR, @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' With no leader found, the purchase starts its own group, pointing to itself in both
        ' CODCOMPRA and INCLUYE.
        sql = sql & " INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf
        sql = sql & " MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf
        sql = sql & " CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA) " & vbCrLf
        sql = sql & " VALUES(@CODIGO, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf
        sql = sql & " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORGRUPO " & vbCrLf
        sql = sql & " DEALLOCATE CURSORGRUPO " & vbCrLf
        ' One row per group. Each column is the MAX over its members, so TIVA, TBASEIMPONIBLE and
        ' TCOMPRA are the largest single member's values, not sums, and an IMPORTACION of 1 on any
        ' member becomes 2, otherwise 0.
        sql = sql & " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT CODCOMPRA, MAX(NUMCOMPRA) AS NUMCOMPRA, MAX(FECHACOMPRA) AS FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " MAX(CODPROVEEDOR), MAX(NOMBREPROVEEDOR), MAX(MODALIDAD), " & vbCrLf
        sql = sql & " MAX(CODMONEDA), MAX(COTIZACION1), MAX(COTIZACION2), MAX(CODTIPOGASTO), " & vbCrLf
        sql = sql & " MAX(CODCENTRO), MAX(CUENTAHABERCREDITO), MAX(CODSUCURSAL), MAX(CODCOMPROBANTE), " & vbCrLf
        sql = sql & " CASE WHEN MAX(IMPORTACION) = 1 THEN 2 ELSE 0 END  AS IMPORTACION, " & vbCrLf
        sql = sql & " MAX(TIVA) AS TOTALIVA, MAX(TBASEIMPONIBLE) AS BASEIMPONIBLE, MAX(TCOMPRA) AS TOTALCOMPRA " & vbCrLf
        sql = sql & " FROM @TABLA " & vbCrLf
        sql = sql & " GROUP BY CODCOMPRA " & vbCrLf
        sql = sql & " ORDER BY FECHACOMPROBANTE, NUMCOMPRA " & vbCrLf
        ' The header codes are taken as the current maximum plus one and then raised by one per
        ' group at the end of the loop.
        sql = sql & " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & vbCrLf
        ' The import VAT code is the highest CODIVA whose NUMIVA is the literal '10' for the
        ' company; it stays NULL when no such row exists.
        sql = sql & " SET @CODIVAIMPORT = (SELECT MAX(CODIVA) FROM IVA WHERE NUMIVA = '10' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " OPEN CURSORCOMPRAS " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, "
        sql = sql & " @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Counted at the start of each group, so @CONTADOR equals the number of headers inserted.
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE "
        sql = sql & " CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        ' A currency with zero decimals forces rounding to whole units; any other value of
        ' DECIMALES uses the caller's candecimalesimporte, e.g. 2.
        sql = sql & " IF @DECIMALES = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*Para sacar la / de los comprobantes divididos*/ " & vbCrLf
        sql = sql & " SET @DIVIDO = CHARINDEX('/',@NUMCOMPRA) " & vbCrLf
        ' The suffix is dropped only for local purchases, e.g. "123/2" becomes "123"; import
        ' groups keep the full number in NUMCOMPROBANTE and in the comments.
        sql = sql & " IF @IMPORTACION = 0 AND @DIVIDO > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @NUMCOMPRA = SUBSTRING(@NUMCOMPRA,1,CHARINDEX('/',@NUMCOMPRA)-1) " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The observation is read from the leader purchase only and defaults to an empty string,
        ' so a missing observation leaves the comment as "Nº: number provider -".
        sql = sql & " SET @OBSERVACION = RTRIM(ISNULL((SELECT RTRIM(OBSERVACION) FROM COMPRAS WHERE CODCOMPRA = @CODCOMPRA),'')) " & vbCrLf
        ' Both comments are cut to their first 180 characters; the debit and credit comments are
        ' built from the same text.
        sql = sql & " SET @COMENTARIOD = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR + ' -' + @OBSERVACION),1,180) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR + ' -' + @OBSERVACION),1,180) " & vbCrLf
        sql = sql & " SET @IMPORTEEXENTA = 0 " & vbCrLf
        sql = sql & " SET @IMPORTEGRAVADA = 0 " & vbCrLf
        sql = sql & " SET @TOTALFACTURA = 0 " & vbCrLf
        sql = sql & " SET @IMPORTEIVA = 0 " & vbCrLf
        sql = sql & " SET @IMPORTEBASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & " SET @TOTALFORMACOBRO = 0 " & vbCrLf
        sql = sql & " SET @DIFERENCIA = 0 " & vbCrLf
        ' The grouping query replaced NULL with 0, so 0 is turned back into NULL here before it is
        ' stored on the header.
        sql = sql & " IF @CODTIPOGASTODET = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODTIPOGASTODET = NULL " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " IF @CODCENTRO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODCENTRO = NULL " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*Modalidad de Pago*/ " & vbCrLf
        ' MODALIDADPAGO 0 is stored as 10 and any other value as 20. The branch further down still
        ' tests the original @MODALIDADPAGO against 1.
        sql = sql & " IF @MODALIDADPAGO  = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @VARMODALIDADPAGO = 10 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @VARMODALIDADPAGO = 20 " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' The stamp number comes from the leader purchase and falls back to 0 when none is stored.
        sql = sql & " SET @NROTIMBRADO = ISNULL((SELECT RTRIM(NROTIMBRADO) FROM COMPRAS WHERE CODCOMPRA = @CODCOMPRA),0) " & vbCrLf
        ' The header is inserted with zero amounts and its final totals are written by the UPDATE
        ' near the end of the loop, after the detail lines have been summed. NUMCOMPRA receives
        ' the running @NUMCOMPRACON, NUMCOMPROBANTE the purchase number, and ACCION the mapped
        ' @IMPORTACION (0 or 2).
        sql = sql & " INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf
        sql = sql & " CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf
        sql = sql & " CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf
        sql = sql & " FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & vbCrLf
        sql = sql & " IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET,  NROTIMBRADO, TIPODOCUMENTO, MODALIDADPAGO, " & vbCrLf
        sql = sql & " IMPORTEEXPORTACIONTIPO, IMPORTEGRAVADATIPO, IMPORTEAJUSTETIPO, IMPORTECREDITOTIPO, TIPOOPERACION ) " & vbCrLf
        sql = sql & " VALUES(@CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & vbCrLf
        sql = sql & " @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & vbCrLf
        sql = sql & " @FECHACOMPROBANTE,0,0,0,0,0,0,@COTIZACION1,@COTIZACION2,GETDATE(),@IMPORTACION,@CODTIPOGASTODET, @NROTIMBRADO, 1, @VARMODALIDADPAGO, " & vbCrLf
        sql = sql & " 0, 0, 0, 0,0) " & vbCrLf
        ' Totals are reset for each group; they are summed from rounded values so that the header
        ' agrees with the rounded detail lines.
        sql = sql & " SET @TOTALEXE = 0 " & vbCrLf
        sql = sql & " SET @TOTALGRA = 0 " & vbCrLf
        sql = sql & " SET @TOTALIVA = 0 " & vbCrLf
        sql = sql & " SET @TOTALIMPONIBLE = 0 " & vbCrLf
        sql = sql & " SET @TOTALDEBE = 0 " & vbCrLf
        sql = sql & " SET @TOTALHABER = 0 " & vbCrLf
        sql = sql & " IF @IMPORTACION = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' One row per VAT rate across all group members. IMPORTE is the gross cost × quantity, and
        ' IMPUESTO removes the rate's coefficient before applying it: cost 110 × qty 2 with
        ' COHEFICIENTE 1.1 and IVA 10 gives 220 / 1.1 × 10 / 100 = 20.
        sql = sql & " DECLARE CURSORIVA CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT MAX(I.CODIVA) AS CODIVA, " & vbCrLf
        sql = sql & " SUM((CD.COSTOBRUTO * CD.CANTIDADCOMPRA)) AS IMPORTE, " & vbCrLf
        sql = sql & " SUM((((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100)) AS IMPUESTO " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE CD, PRODUCTOS P, IVA I " & vbCrLf
        sql = sql & " WHERE CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & " AND CD.IVA <> 0 AND CD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA =  @EMPRESA " & vbCrLf
        sql = sql & " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " GROUP BY CD.IVA " & vbCrLf
        sql = sql & " OPEN CURSORIVA " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' One MAGICIVA row per rate under the current header, with the amount and the tax rounded
        ' to the currency's decimals.
        sql = sql & " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & " VALUES(@CODIVA,ROUND(@IMPORTESIVA,@CANDECIMALES),@CODCONCOMPRA, ROUND(@IMPUESTO, @CANDECIMALES)) " & vbCrLf
        sql = sql & " /*Detalle de Tipo de Operacion*/ " & vbCrLf
        sql = sql & " /* INSERT INTO DETTIPOOPERACION(TIPOOPERACION, CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & " VALUES(2,@CODIVA,ROUND(@IMPORTESIVA,@CANDECIMALES),@CODCONCOMPRA, ROUND(@IMPUESTO, @CANDECIMALES)) */ " & vbCrLf
        ' The rounded tax adds to the header's VAT total and to both the debit and credit running
        ' totals.
        sql = sql & " SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORIVA INTO @CODIVA, @IMPORTESIVA, @IMPUESTO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORIVA " & vbCrLf
        sql = sql & " DEALLOCATE CURSORIVA " & vbCrLf
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        ' One line per merchandise account: the exempt amount is the gross of the zero-VAT lines
        ' and the taxed amount is the net of the VAT lines, e.g. gross 220 at 10% with coefficient
        ' 1.1 gives 200.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf
        sql = sql & " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA = 0 AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE)) " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf
        sql = sql & " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE CD " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Line numbers restart at 1 for each header and keep rising through the counterpart lines
        ' written below.
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf
        sql = sql & " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALIMPONIBLE = @TOTALIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        ' Debit adds both the exempt and the net taxed amounts, while credit adds only the net
        ' taxed amount; the exempt part reaches the counterpart through @TOTALEXE.
        sql = sql & " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " /*total haber = totalgravada + iva (no incluye importe exento)*/ " & vbCrLf
        sql = sql & " SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Import groups take the tax, the taxable base and the credit total from the purchase
        ' header rather than from the detail lines.
        sql = sql & " ELSE /*Si es una compra de importación*/ " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " IF @TIVA > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " /*IVA*/ " & vbCrLf
        ' A single tax row under the import VAT code, with a zero amount and the header's VAT as
        ' the tax, written only when that VAT is positive.
        sql = sql & " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & " VALUES(@CODIVAIMPORT,0,@CODCONCOMPRA, ROUND(@TIVA, @CANDECIMALES)) " & vbCrLf
        sql = sql & " SET  @TOTALIVA =  @TOTALIVA + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " SET @TOTALIMPONIBLE = @TBASEIMPONIBLE " & vbCrLf
        sql = sql & " SET @TOTALHABER =  @TCOMPRA " & vbCrLf
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        ' Part 1 (ORDEN 1) covers lines with a positive FACTORPROMEDIO, valued at (cost + factor
        ' truncated to 5 decimals) × quantity; e.g. cost 10, factor 2.1234567, qty 3 gives (10 +
        ' 2.12345) × 3 = 37.03035. Part 2 covers zero-factor lines of members whose BASEIMPONIBLE
        ' is 0, at plain cost × quantity; ORDEN writes part 1 first.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf
        sql = sql & " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA = 0 AND COD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf
        sql = sql & " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA <> 0  AND COD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & " FROM COMPRASDETALLE CD " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE CD.FACTORPROMEDIO > 0 " & vbCrLf
        sql = sql & " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & " UNION ALL /*Comprobante del IVA*/ " & vbCrLf
        sql = sql & " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & " FROM COMPRAS C, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf
        sql = sql & " WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf
        sql = sql & " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA = 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf
        sql = sql & " FROM COMPRAS C, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf
        sql = sql & " WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf
        sql = sql & " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " AND COD.IVA <> 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & " FROM COMPRAS C " & vbCrLf
        sql = sql & " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE CD.FACTORPROMEDIO = 0 AND C.BASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " GROUP BY P.CUENTAMERCADERIA " & vbCrLf
        sql = sql & " ORDER BY ORDEN " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf
        sql = sql & " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        ' When the header has a taxable base, a credit line (TIPOMOVIMIENTO 1) to the configured
        ' import account carries the taxed total minus the purchase total, e.g. 1200 − 1000 = 200.
        ' @TOTALEXE is cleared so that neither the counterpart nor the header carries an exempt
        ' amount.
        sql = sql & " IF @TBASEIMPONIBLE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " /*(Haber)conventas detalle por la diferencia entre el costo total importado y el total de la factura de origen */ " & vbCrLf
        sql = sql & " SET @CUENTACOMPRADETALLE = (SELECT CUENTAIMPORTACION FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @IMPORTEGRAVADADETALLE =   @TOTALGRA - @TCOMPRA " & vbCrLf
        sql = sql & " SET @TOTALEXE = 0 " & vbCrLf
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, 0, " & vbCrLf
        sql = sql & " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' Value 1 sends the whole counterpart to the provider's account as one credit line, with
        ' the exempt total and the credit total at this point; for imports that credit total is
        ' still @TCOMPRA.
        sql = sql & " IF @MODALIDADPAGO = 1 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERCREDITO, @TOTALEXE, @TOTALHABER, 1 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' For every other value the counterpart is spread over the payment forms, and
        ' @IMPORTEEXENTADETALLE becomes the exempt balance still to be assigned to payment lines.
        sql = sql & " SET @IMPORTEEXENTADETALLE = @TOTALEXE " & vbCrLf
        sql = sql & " /* FORMA DE PAGO DE LA COMPRA */ " & vbCrLf
        sql = sql & " DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR " & vbCrLf
        ' One row per ledger account of the payment types. Each payment is converted with its own
        ' rate divided by the purchase's COTIZACION1, and TIPOPAGO is the highest code among the
        ' types grouped under that account.
        sql = sql & " SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE * CFP.COTIZACION1/@COTIZACION1) AS IMPORTE, " & vbCrLf
        sql = sql & " MAX(LTRIM(RTRIM(TP.NUMTIPOPAGO))) AS TIPOPAGO  FROM COMPRASFORMAPAGO CFP " & vbCrLf
        sql = sql & " INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf
        sql = sql & " WHERE CFP.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " GROUP BY TP.CODPLANCUENTA " & vbCrLf
        sql = sql & " OPEN CURSORDETALLECONTADO " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE, @TIPOPAGO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " /* COMENTARIO SEGUN LA FORMA DE PAGO DE LA COMPRA */ "
        sql = sql & " DECLARE @CHENRO VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @RETEN VARCHAR(100) " & vbCrLf
        ' The retention and cheque numbers are looked up for the leader purchase only, taking the
        ' highest one; with none found the variable is NULL, and under the default
        ' null-concatenation setting so is the comment built from it.
        sql = sql & " SET @RETEN =  (SELECT LTRIM(RTRIM(MAX(R.NUMRETEN))) FROM PAGORETENCION R " & vbCrLf
        sql = sql & " INNER JOIN PAGORETENFACTURA FR ON FR.CODRETEN = R.CODRETEN " & vbCrLf
        sql = sql & " WHERE FR.CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & " SET @CHENRO = (SELECT LTRIM(RTRIM(MAX(D.NUMBOLETA))) FROM COMPRASCHEQUESEMITIDOS CCH "
        sql = sql & " INNER JOIN DEBITOS D ON D.CODDEBITO = CCH.CODDEBITO  "
        sql = sql & " WHERE CCH.CODCOMPRA = @CODCOMPRA) " & vbCrLf
        ' A payment code 'RET' gets the retention number in front of the credit comment, 'CHE'
        ' gets the cheque number, and any other code uses the debit comment unchanged.
        sql = sql & " IF @TIPOPAGO = 'RET' " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIO = 'Ret.Nº:' + @RETEN + ' ' + @COMENTARIOH  " & vbCrLf
        sql = sql & " End " & vbCrLf
        sql = sql & "Else " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " IF @TIPOPAGO = 'CHE' " & vbCrLf
        sql = sql & " BEGIN  " & vbCrLf
        sql = sql & " SET @COMENTARIO = 'Ch.Nº:' + @CHENRO + ' ' + @COMENTARIOH " & vbCrLf
        sql = sql & " End " & vbCrLf
        sql = sql & " Else " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @COMENTARIO = @COMENTARIOD   " & vbCrLf
        sql = sql & " End " & vbCrLf
        sql = sql & " End " & vbCrLf

        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        ' Every payment adds its rounded amount to @TOTALFORMACOBRO before the split below, which
        ' is later compared with the debit total.
        sql = sql & " SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        ' The exempt balance is used up first. With an exempt total of 300 and payments of 200 and
        ' 500, the first line is 200 exempt, leaving 100, and the second is 100 exempt plus 400
        ' taxed, leaving 0. Because the two conditions are complementary, each payment writes
        ' exactly one line.
        sql = sql & " IF ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES) < = @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES), 0, 1 ,@COMENTARIO) " & vbCrLf
        sql = sql & " SET @IMPORTEEXENTADETALLE =  @IMPORTEEXENTADETALLE - ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " IF @IMPORTEEXENTADETALLE < ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @IMPORTEGRAVADADETALLE =  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) - @IMPORTEEXENTADETALLE " & vbCrLf
        sql = sql & " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        sql = sql & " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIO) " & vbCrLf
        sql = sql & " SET @IMPORTEEXENTADETALLE = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE, @TIPOPAGO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLECONTADO " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLECONTADO " & vbCrLf
        ' Whatever the rounded payments leave unmatched against the debit total, e.g. 1000.04 −
        ' 1000 = 0.04, is added to the last line written. It goes to the exempt column when some
        ' exempt balance is left, and otherwise to the taxed column.
        sql = sql & " SET @DIFERENCIA = @TOTALDEBE - @TOTALFORMACOBRO " & vbCrLf
        sql = sql & " /*Update en ConComprasDetalle*/ " & vbCrLf
        sql = sql & " IF @IMPORTEEXENTADETALLE > 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " UPDATE CONCOMPRASDETALLE SET IMPORTEEXENTO = IMPORTEEXENTO + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " UPDATE CONCOMPRASDETALLE SET IMPORTENETOGRAVADO = IMPORTENETOGRAVADO + @DIFERENCIA " & vbCrLf
        sql = sql & " WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " END " & vbCrLf
        ' TCOMPRA + (TOTALGRA − TCOMPRA) equals @TOTALGRA, e.g. 1000 + 200 = 1200. It runs after
        ' the counterpart lines, so only the header's IMPORTEGRABADA gets this value.
        sql = sql & " IF @TBASEIMPONIBLE > 0  " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @TOTALHABER =  @TCOMPRA + (@TOTALGRA - @TCOMPRA) " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*Update en ConCompras*/ " & vbCrLf
        ' The header stored earlier with zeros now gets the group's exempt, credit, VAT and
        ' taxable totals.
        sql = sql & " UPDATE CONCOMPRAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALHABER, " & vbCrLf
        sql = sql & " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @TOTALIMPONIBLE /*, IMPORTEGRAVADATIPO = (@TOTALEXE + @TOTALHABER) */" & vbCrLf
        sql = sql & " WHERE CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf
        sql = sql & " /*Update en compras*/ " & vbCrLf
        ' Stamping every member with the header code keeps them out of later runs, because the
        ' grouping query requires CODCONCOMPRA IS NULL.
        sql = sql & " UPDATE COMPRAS SET CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf
        sql = sql & " WHERE CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf
        sql = sql & "/*Importe exenta en Dettipooperacion*/" & vbCrLf
        sql = sql & " /*IF @TOTALEXE <> 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " INSERT INTO DETTIPOOPERACION(TIPOOPERACION, CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf
        sql = sql & " VALUES(2,@CODIVAEXENTO,@TOTALEXE,@CODCONCOMPRA,0) " & vbCrLf
        sql = sql & " END */" & vbCrLf
        ' Both counters move on only after the group is finished, so the next header gets the next
        ' code and the next number.
        sql = sql & " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & vbCrLf
        sql = sql & " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, "
        sql = sql & " @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf
        sql = sql & " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORCOMPRAS " & vbCrLf
        sql = sql & " DEALLOCATE CURSORCOMPRAS " & vbCrLf
        ' This count is read back by the caller; if no purchase qualified, the loop never runs and
        ' it stays 0.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "



        Try

            '''''''''''Inicio de Transaccion'''''''''''
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' The whole batch runs in one named ReadCommitted transaction, so if any statement
            ' fails the headers, tax rows, detail lines and COMPRAS stamps of the run are undone
            ' together.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCompras")

            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so the batch may run for about 83 hours before the
            ' client gives up.
            cmd.CommandTimeout = 300000

            dr = cmd.ExecuteReader

            Dim Cadena As String = ""

            Try
                ' Only the first row of the first result set is read, which is the CONTADOR row.
                dr.Read()
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed here, whether the read worked or not, because the
                ' transaction on the same connection cannot be committed while a reader is still
                ' open on it.
                dr.Close()
            End Try
            ' The message depends on the count, e.g. 3 gives "Se han Integrado 3 Comprobantes...".
            If contador = 0 Then
                Cadena = "No existen comprobantes para la integración!"
            ElseIf contador = 1 Then
                Cadena = "Se ha Integrado 1 Comprobante ..."
            Else
                Cadena = "Se han Integrado " & contador & " Comprobantes..."
            End If

            myTrans.Commit()

            Return Cadena
        Catch ex As Exception
            ' On failure the exception text is shown to the user and the rollback is attempted by
            ' the transaction's name.
            MsgBox(ex.ToString)

            Try
                myTrans.Rollback("IntegracionContableCompras")

            Catch exSQL As Exception
                ' Whether the rollback succeeds or fails, the same error message is returned to
                ' the caller.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on both success and failure, so the connection is handed back to Cerrar after a
            ' commit, a rollback or an error.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
