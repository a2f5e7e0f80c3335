Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports SentLibroCompra
Imports GarnoVio
Imports SentAuditoria
Imports SentParametros


Namespace WelriTix
Partial Public Class ProcesoIntegracionContable
    ''' <summary>
    ''' Integrates stock purchases of one company by sending a single T-SQL batch that does all the
    ''' work on the server inside one transaction. It then returns a message with the number of
    ''' entries created. The batch merges split invoices into groups and writes one CONCOMPRAS
    ''' header per group. It then writes the MAGICIVA breakdown, the merchandise debit lines and the
    ''' provider or payment credit lines, and finally marks the purchases as integrated.
    ''' candecimalesimporte is the rounding used for currencies that have decimals.
    ''' </summary>
    Public Function ComprasStock(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
    ByVal candecimalesimporte As Integer, ByVal CondicionesCompras As String) As String
        ' Holds the CONTADOR reported by the batch, which counts groups, so a split invoice merged
        ' from several purchases counts once.
        Dim resultadoComprobantes As Long
        Dim mensaje As String

        Dim libcompra As New LibroCompra
        ' nrocompra seeds @NUMCOMPRACON, the value stored in CONCOMPRAS.NUMCOMPRA, which the batch
        ' increments once per group.
        Dim nrocompra As Int64 = libcompra.NuevaCompra(codEmpresa)

        ' Candidates have ESTADO and CODCONCOMPRA null, a provider account, and no CONCOMPRAS row.
        ' Every product on them must have a merchandise account, and every payment type must have
        ' an account. CondicionesCompras is spliced in as written after FECHA becomes
        ' C.FECHACOMPRA. A branch that belongs to another branch (CODSUCURSALPERTENECE) is
        ' replaced by that parent branch.
        sql = ""
        ' CURSORGRUPO fills @TABLA in date, provider and number order. A number containing "/" is
        ' matched by its prefix against an earlier head row (CODCOMPRA = INCLUYE) with the same
        ' provider and date. When a match is found, the row is stored with the head's CODCOMPRA
        ' and its own code in INCLUYE, and it takes branch, gasto, centre and comprobante from the
        ' head. For example, 0001/1 and 0001/2 from one provider on one day form a single group
        ' headed by 0001/1.
        sql = " DECLARE @CODCOMPRA NUMERIC(18),@NUMCOMPRA VARCHAR(25),@CODMONEDA NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
              " DECLARE @CODPROVEEDOR NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & vbCrLf & _
              " DECLARE @CUENTAHABERCREDITO NUMERIC(18), @CUENTAHABERCONTADO NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODTIPOGASTODET NUMERIC(18),@CODCENTRO NUMERIC(18) " & vbCrLf & _
              " DECLARE @CUENTACOMPRA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @ANULADO INTEGER,@COTIZACION1 NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @COTIZACION2 NUMERIC(18,5), @TIPOIVA INTEGER " & vbCrLf & _
              " DECLARE @MODALIDADPAGO INTEGER " & vbCrLf & _
              " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
              " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
              " DECLARE @TOTALFACTURA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @CODCONCOMPRA NUMERIC(18) " & vbCrLf & _
              " DECLARE @NUMCOMPRACON NUMERIC(18) " & vbCrLf & _
              " DECLARE @COMENTARIOD VARCHAR(250),@COMENTARIOH VARCHAR(250) " & vbCrLf & _
              " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf & _
              " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @TOTALIVA NUMERIC(18,5), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIMPONIBLE NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @TOTALDEBE NUMERIC(18,5), @TOTALHABER NUMERIC(18,5), @TOTALFORMACOBRO NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @CODIVAIMPORT NUMERIC(9), @DIVIDO INT " & vbCrLf & _
              " DECLARE @CODIGO NUMERIC(18), @NUMERO VARCHAR(20), @ORDEN INT, @TIVA NUMERIC(18,5), @TBASEIMPONIBLE NUMERIC(18,5), @TCOMPRA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @FECHA DATETIME, @CODPRO NUMERIC(18), @NUMPRO VARCHAR(30), @MODALIDAD INT, @PROVEEDOR VARCHAR(80) " & vbCrLf & _
              " DECLARE @MONEDA NUMERIC(9), @COT1 NUMERIC(18,5), @COT2 NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @TIPOGASTO NUMERIC(9), @CENTRO NUMERIC(9), @HABERCREDITO NUMERIC(25), @CODSUC NUMERIC(9), @COMPROBANTE NUMERIC(9) " & vbCrLf & _
              " DECLARE @CODCOMPRAMAYOR NUMERIC(18), @POS INT, @SUCURSALMAYOR NUMERIC(9), @GASTOMAYOR NUMERIC(9), @CENTROMAYOR NUMERIC(9) " & vbCrLf & _
              " DECLARE @COMPROBANTEMAYOR  NUMERIC(9), @IMPORTACION INT " & vbCrLf & _
              " DECLARE @TABLA TABLE(CODCOMPRA NUMERIC(18), NUMCOMPRA VARCHAR(20), INCLUYE NUMERIC(18), " & vbCrLf & _
              " FECHACOMPRA DATETIME,CODPROVEEDOR NUMERIC(18),NUMPROVEEDOR VARCHAR(30), NOMBREPROVEEDOR VARCHAR(80), " & vbCrLf & _
              " MODALIDAD INT, CODMONEDA NUMERIC(9), COTIZACION1 NUMERIC(18,5), COTIZACION2 NUMERIC(18,5), " & vbCrLf & _
              " CODTIPOGASTO NUMERIC(9), CODCENTRO NUMERIC(9), CUENTAHABERCREDITO NUMERIC(25), CODSUCURSAL NUMERIC(9), " & vbCrLf & _
              " CODCOMPROBANTE NUMERIC(9), IMPORTACION INT, TIVA NUMERIC(18,5), TBASEIMPONIBLE NUMERIC(18,5), TCOMPRA NUMERIC(18,5)) " & vbCrLf & _
              " DECLARE @NROTIMBRADO VARCHAR(25),  @CODIVAEXENTO NUMERIC(9), @VARMODALIDADPAGO INTEGER, @OBSERVACION VARCHAR(180) " & vbCrLf & _
              "  DECLARE @TIPOPAGO VARCHAR (50), @COMENTARIO VARCHAR (200) " & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =   " & codUsuario & " " & vbCrLf & _
              " SET @NUMCOMPRACON =    " & nrocompra & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
              " SET @CONLINEA = 0 " & vbCrLf & _
              " SET @CODIVAEXENTO = ISNULL((SELECT MAX(CODIVA) FROM IVA WHERE PORCENTAJEIVA = 0 AND COHEFICIENTE = 1 AND CODEMPRESA = @EMPRESA),0) " & vbCrLf & _
              " /*Para agrupar los comprobantes que fueron divididos*/ " & vbCrLf & _
              " DECLARE CURSORGRUPO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT C.CODCOMPRA AS CODCOMPRA, " & vbCrLf & _
              " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, " & vbCrLf & _
              " CAST(C.FECHACOMPRA AS DATETIME) AS FECHA, " & vbCrLf & _
              " C.CODPROVEEDOR AS CODPROVEEDOR, " & vbCrLf & _
              " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " & vbCrLf & _
              " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & vbCrLf & _
              " C.MODALIDADPAGO AS MODALIDADPAGO, " & vbCrLf & _
              " C.CODMONEDA AS CODMONEDA, " & vbCrLf & _
              " C.COTIZACION1 AS COTIZACION1, " & vbCrLf & _
              " C.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
              " ISNULL(C.CODTIPOGASTODET, 0) AS CODTIPOGASTODET, " & vbCrLf & _
              " ISNULL(C.CODCENTRO, 0) AS CODCENTRO, " & vbCrLf & _
              " PR.CODPLANCUENTA AS CUENTAHABERCREDITO, " & vbCrLf & _
              " CASE WHEN S.CODSUCURSALPERTENECE IS NOT NULL THEN S.CODSUCURSALPERTENECE " & vbCrLf & _
              " ELSE C.CODSUCURSAL END AS CODSUCURSAL, " & vbCrLf & _
              " C.CODCOMPROBANTE AS CODCOMPROBANTE, C.IMPORTACION AS IMPORTACION, " & vbCrLf & _
              " C.TOTALIVA AS TOTALIVA, C.BASEIMPONIBLE AS BASEIMPONIBLE, C.TOTALCOMPRA AS TOTALCOMPRA " & vbCrLf & _
              " FROM COMPRAS C " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE T  ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.CODEMPRESA =  @EMPRESA  " & vbCrLf & _
              " AND C.ESTADO IS NULL AND C.CODCONCOMPRA IS NULL " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(CD.CODPRODUCTO) FROM COMPRASDETALLE CD INNER JOIN PRODUCTOS P ON " & vbCrLf & _
              " CD.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND CD.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(CP.CODTIPOPAGO) FROM COMPRASFORMAPAGO CP INNER JOIN TIPOPAGO TP ON " & vbCrLf & _
              " CP.CODTIPOPAGO = TP.CODTIPOPAGO WHERE TP.CODPLANCUENTA IS NULL AND CP.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
              " " & CondicionesCompras.Replace("FECHA", "C.FECHACOMPRA") & " " & vbCrLf & _
              " ORDER BY FECHA, NUMPROVEEDOR, NUMCOMPRA " & vbCrLf & _
              " OPEN CURSORGRUPO " & vbCrLf & _
              " FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf & _
              " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf & _
              " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @POS = (SELECT CHARINDEX('/',@NUMERO)) " & vbCrLf & _
              " IF @POS > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf & _
              " WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf & _
              " THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf & _
              " ELSE NUMCOMPRA END) =  SUBSTRING(@NUMERO,1,CHARINDEX('/',@NUMERO)-1) " & vbCrLf & _
              " AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf & _
              " AND CODCOMPRA = INCLUYE ),0) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODCOMPRAMAYOR = ISNULL((SELECT CODCOMPRA FROM @TABLA " & vbCrLf & _
              " WHERE (CASE WHEN NUMCOMPRA LIKE '%/%' " & vbCrLf & _
              " THEN SUBSTRING(NUMCOMPRA,1,CHARINDEX('/',NUMCOMPRA)-1) " & vbCrLf & _
              " ELSE NUMCOMPRA END) = @NUMERO " & vbCrLf & _
              " AND CODPROVEEDOR = @CODPRO AND FECHACOMPRA  = @FECHA " & vbCrLf & _
              " AND CODCOMPRA = INCLUYE),0) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @CODCOMPRAMAYOR > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @SUCURSALMAYOR = (SELECT CODSUCURSAL FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf & _
              " SET @GASTOMAYOR = (SELECT CODTIPOGASTO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf & _
              " SET @CENTROMAYOR = (SELECT CODCENTRO FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf & _
              " SET @COMPROBANTEMAYOR = (SELECT CODCOMPROBANTE FROM @TABLA WHERE CODCOMPRA = INCLUYE AND CODCOMPRA = @CODCOMPRAMAYOR) " & vbCrLf & _
              " INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf & _
              " MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf & _
              " CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA) " & vbCrLf & _
              " VALUES(@CODCOMPRAMAYOR, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf & _
              " @MODALIDAD, @MONEDA, @COT1, @COT2, @GASTOMAYOR, @CENTROMAYOR, @HABERCREDITO, @SUCURSALMAYOR, " & vbCrLf & _
              " @COMPROBANTEMAYOR, @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO @TABLA(CODCOMPRA, NUMCOMPRA, INCLUYE, FECHACOMPRA, CODPROVEEDOR, NUMPROVEEDOR, NOMBREPROVEEDOR, " & vbCrLf & _
              " MODALIDAD, CODMONEDA, COTIZACION1, COTIZACION2, CODTIPOGASTO, CODCENTRO, CUENTAHABERCREDITO, CODSUCURSAL, " & vbCrLf & _
              " CODCOMPROBANTE, IMPORTACION, TIVA, TBASEIMPONIBLE, TCOMPRA) " & vbCrLf & _
              " VALUES(@CODIGO, @NUMERO, @CODIGO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf & _
              " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf & _
              " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA) " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORGRUPO INTO @CODIGO, @NUMERO, @FECHA, @CODPRO, @NUMPRO, @PROVEEDOR, " & vbCrLf & _
              " @MODALIDAD, @MONEDA, @COT1, @COT2, @TIPOGASTO, @CENTRO, @HABERCREDITO, @CODSUC, @COMPROBANTE, " & vbCrLf & _
              " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORGRUPO " & vbCrLf & _
              " DEALLOCATE CURSORGRUPO " & vbCrLf & _
              " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf & _
              " SELECT CODCOMPRA, MAX(NUMCOMPRA) AS NUMCOMPRA, MAX(FECHACOMPRA) AS FECHACOMPROBANTE, " & vbCrLf & _
              " MAX(CODPROVEEDOR), MAX(NOMBREPROVEEDOR), MAX(MODALIDAD), " & vbCrLf & _
              " MAX(CODMONEDA), MAX(COTIZACION1), MAX(COTIZACION2), MAX(CODTIPOGASTO), " & vbCrLf & _
              " MAX(CODCENTRO), MAX(CUENTAHABERCREDITO), MAX(CODSUCURSAL), MAX(CODCOMPROBANTE), " & vbCrLf & _
              " CASE WHEN MAX(IMPORTACION) = 1 THEN 2 ELSE 0 END  AS IMPORTACION, " & vbCrLf & _
              " MAX(TIVA) AS TOTALIVA, MAX(TBASEIMPONIBLE) AS BASEIMPONIBLE, MAX(TCOMPRA) AS TOTALCOMPRA " & vbCrLf & _
              " FROM @TABLA " & vbCrLf & _
              " GROUP BY CODCOMPRA " & vbCrLf & _
              " ORDER BY FECHACOMPROBANTE, NUMCOMPRA " & vbCrLf & _
              " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & vbCrLf & _
              " SET @CODIVAIMPORT = (SELECT MAX(CODIVA) FROM IVA WHERE NUMIVA = '10' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " OPEN CURSORCOMPRAS " & vbCrLf & _
              " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA,  @FECHACOMPROBANTE, " & vbCrLf & _
              " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf & _
              " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf & _
              " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
              " IF @DECIMALES = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CANDECIMALES = 0 " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf & _
              " END " & vbCrLf & _
              " /*Para sacar la / de los comprobantes divididos*/ " & vbCrLf & _
              " SET @DIVIDO = CHARINDEX('/',@NUMCOMPRA) " & vbCrLf & _
              " IF @IMPORTACION = 0 AND @DIVIDO > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @NUMCOMPRA = SUBSTRING(@NUMCOMPRA,1,CHARINDEX('/',@NUMCOMPRA)-1) " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @OBSERVACION = RTRIM(ISNULL((SELECT RTRIM(OBSERVACION) FROM COMPRAS WHERE CODCOMPRA = @CODCOMPRA),'')) " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR + ' -' + @OBSERVACION),1,180) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING(('Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' '+ @PROVEEDOR + ' -' + @OBSERVACION),1,180) " & vbCrLf & _
              " SET @IMPORTEEXENTA = 0 " & vbCrLf & _
              " SET @IMPORTEGRAVADA = 0 " & vbCrLf & _
              " SET @TOTALFACTURA = 0 " & vbCrLf & _
              " SET @IMPORTEIVA = 0 " & vbCrLf & _
              " SET @IMPORTEBASEIMPONIBLE = 0 " & vbCrLf & _
              " SET @TOTALFORMACOBRO = 0 " & vbCrLf & _
              " SET @DIFERENCIA = 0 " & vbCrLf & _
              " IF @CODTIPOGASTODET = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODTIPOGASTODET = NULL " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @CODCENTRO = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODCENTRO = NULL " & vbCrLf & _
              " END " & vbCrLf & _
              " /*Modalidad de Pago*/ " & vbCrLf & _
              " IF @MODALIDADPAGO  = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @VARMODALIDADPAGO = 10 " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @VARMODALIDADPAGO = 20 " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @NROTIMBRADO = ISNULL((SELECT RTRIM(NROTIMBRADO) FROM COMPRAS WHERE CODCOMPRA = @CODCOMPRA),0) " & vbCrLf & _
              " INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
              " CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
              " CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
              " FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & vbCrLf & _
              " IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET,  NROTIMBRADO, TIPODOCUMENTO, MODALIDADPAGO, " & vbCrLf & _
              " IMPORTEEXPORTACIONTIPO, IMPORTEGRAVADATIPO, IMPORTEAJUSTETIPO, IMPORTECREDITOTIPO, TIPOOPERACION ) " & vbCrLf & _
              " VALUES(@CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & vbCrLf & _
              " @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & vbCrLf & _
              " @FECHACOMPROBANTE,0,0,0,0,0,0,@COTIZACION1,@COTIZACION2,GETDATE(),@IMPORTACION,@CODTIPOGASTODET, @NROTIMBRADO, 1, @VARMODALIDADPAGO, " & vbCrLf & _
              " 0, 0, 0, 0,0) " & vbCrLf & _
              " SET @TOTALEXE = 0 " & vbCrLf & _
              " SET @TOTALGRA = 0 " & vbCrLf & _
              " SET @TOTALIVA = 0 " & vbCrLf & _
              " SET @TOTALIMPONIBLE = 0 " & vbCrLf & _
              " SET @TOTALDEBE = 0 " & vbCrLf & _
              " SET @TOTALHABER = 0 " & vbCrLf & _
              " IF @IMPORTACION = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " DECLARE CURSORIVA CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(I.CODIVA) AS CODIVA, " & vbCrLf & _
              " SUM((CD.COSTOBRUTO * CD.CANTIDADCOMPRA)) AS IMPORTE, " & vbCrLf & _
              " SUM((((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100)) AS IMPUESTO " & vbCrLf & _
              " FROM COMPRASDETALLE CD, PRODUCTOS P, IVA I " & vbCrLf & _
              " WHERE CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " AND CD.IVA <> 0 AND CD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA =  @EMPRESA " & vbCrLf & _
              " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " GROUP BY CD.IVA " & vbCrLf & _
              " OPEN CURSORIVA " & vbCrLf & _
              " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
              " VALUES(@CODIVA,ROUND(@IMPORTESIVA,@CANDECIMALES),@CODCONCOMPRA, ROUND(@IMPUESTO, @CANDECIMALES)) " & vbCrLf & _
              " /*Detalle de Tipo de Operacion*/ " & vbCrLf & _
              " /* INSERT INTO DETTIPOOPERACION(TIPOOPERACION, CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
              " VALUES(2,@CODIVA,ROUND(@IMPORTESIVA,@CANDECIMALES),@CODCONCOMPRA, ROUND(@IMPUESTO, @CANDECIMALES)) */ " & vbCrLf & _
              " SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf & _
              " FETCH NEXT FROM CURSORIVA INTO @CODIVA, @IMPORTESIVA, @IMPUESTO " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORIVA " & vbCrLf & _
              " DEALLOCATE CURSORIVA " & vbCrLf & _
              " SET @CONLINEA = 0 " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf & _
              " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf & _
              " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA = 0 AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              " ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE)) " & vbCrLf & _
              " FROM COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf & _
              " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf & _
              " FROM COMPRASDETALLE CD " & vbCrLf & _
              " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " WHERE CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf & _
              " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf & _
              " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALIMPONIBLE = @TOTALIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " /*total haber = totalgravada + iva (no incluye importe exento)*/ " & vbCrLf & _
              " SET  @TOTALHABER = @TOTALHABER + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE /*Si es una compra de importación*/ " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF @TIVA > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*IVA*/ " & vbCrLf & _
              " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
              " VALUES(@CODIVAIMPORT,0,@CODCONCOMPRA, ROUND(@TIVA, @CANDECIMALES)) " & vbCrLf & _
              " SET  @TOTALIVA =  @TOTALIVA + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@TIVA, @CANDECIMALES) " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @TOTALIMPONIBLE = @TBASEIMPONIBLE " & vbCrLf & _
              " SET @TOTALHABER =  @TCOMPRA " & vbCrLf & _
              " SET @CONLINEA = 0 " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf & _
              " ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf & _
              " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA = 0 AND COD.FACTORPROMEDIO > 0 " & vbCrLf & _
              " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              " ISNULL((SELECT SUM(((COD.COSTOBRUTO + ROUND(COD.FACTORPROMEDIO,5,1)) * COD.CANTIDADCOMPRA)) " & vbCrLf & _
              " FROM COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA <> 0  AND COD.FACTORPROMEDIO > 0 " & vbCrLf & _
              " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf & _
              " FROM COMPRASDETALLE CD " & vbCrLf & _
              " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " WHERE CD.FACTORPROMEDIO > 0 " & vbCrLf & _
              " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
              " UNION ALL /*Comprobante del IVA*/ " & vbCrLf & _
              " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf & _
              " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf & _
              " FROM COMPRAS C, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA = 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf & _
              " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)) " & vbCrLf & _
              " FROM COMPRAS C, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE C.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.FACTORPROMEDIO = 0  AND C.BASEIMPONIBLE = 0 " & vbCrLf & _
              " AND COD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = P.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA " & vbCrLf & _
              " FROM COMPRAS C " & vbCrLf & _
              " INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
              " INNER JOIN PRODUCTOS P  ON CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " WHERE CD.FACTORPROMEDIO = 0 AND C.BASEIMPONIBLE = 0 " & vbCrLf & _
              " AND CD.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
              " ORDER BY ORDEN " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf & _
              " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 0 ,@COMENTARIOD) " & vbCrLf & _
              " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " SET  @TOTALDEBE = @TOTALDEBE + ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " IF @TBASEIMPONIBLE > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*(Haber)conventas detalle por la diferencia entre el costo total importado y el total de la factura de origen */ " & vbCrLf & _
              " SET @CUENTACOMPRADETALLE = (SELECT CUENTAIMPORTACION FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @IMPORTEGRAVADADETALLE =   @TOTALGRA - @TCOMPRA " & vbCrLf & _
              " SET @TOTALEXE = 0 " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, " & vbCrLf & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, 0, " & vbCrLf & _
              " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOD) " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @MODALIDADPAGO = 1 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERCREDITO, @TOTALEXE, @TOTALHABER, 1 ,@COMENTARIOD) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @IMPORTEEXENTADETALLE = @TOTALEXE " & vbCrLf & _
              " /* FORMA DE PAGO DE LA COMPRA */ " & vbCrLf & _
              " DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE * CFP.COTIZACION1/@COTIZACION1) AS IMPORTE, " & vbCrLf & _
              " MAX(LTRIM(RTRIM(TP.NUMTIPOPAGO))) AS TIPOPAGO  FROM COMPRASFORMAPAGO CFP " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " WHERE CFP.CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " GROUP BY TP.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLECONTADO " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE, @TIPOPAGO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /* COMENTARIO SEGUN LA FORMA DE PAGO DE LA COMPRA */ " & _
              " DECLARE @CHENRO VARCHAR(100) " & vbCrLf & _
              " DECLARE @RETEN VARCHAR(100) " & vbCrLf & _
              " SET @RETEN =  (SELECT LTRIM(RTRIM(MAX(R.NUMRETEN))) FROM PAGORETENCION R " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA FR ON FR.CODRETEN = R.CODRETEN " & vbCrLf & _
              " WHERE FR.CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " SET @CHENRO = (SELECT LTRIM(RTRIM(MAX(D.NUMBOLETA))) FROM COMPRASCHEQUESEMITIDOS CCH " & _
              " INNER JOIN DEBITOS D ON D.CODDEBITO = CCH.CODDEBITO  " & _
              " WHERE CCH.CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              " IF @TIPOPAGO = 'RET' " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIO = 'Ret.Nº:' + @RETEN + ' ' + @COMENTARIOH  " & vbCrLf & _
              " End " & vbCrLf & _
                 "Else " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF @TIPOPAGO = 'CHE' " & vbCrLf & _
              " BEGIN  " & vbCrLf & _
              " SET @COMENTARIO = 'Ch.Nº:' + @CHENRO + ' ' + @COMENTARIOH " & vbCrLf & _
              " End " & vbCrLf & _
              " Else " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIO = @COMENTARIOD   " & vbCrLf & _
              " End " & vbCrLf & _
              " End " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " SET @TOTALFORMACOBRO = @TOTALFORMACOBRO + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " IF ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES) < = @IMPORTEEXENTADETALLE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, ROUND(@IMPORTEGRAVADADETALLE,@CANDECIMALES), 0, 1 ,@COMENTARIO) " & vbCrLf & _
              " SET @IMPORTEEXENTADETALLE =  @IMPORTEEXENTADETALLE - ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF @IMPORTEEXENTADETALLE < ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @IMPORTEGRAVADADETALLE =  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) - @IMPORTEEXENTADETALLE " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIO) " & vbCrLf & _
              " SET @IMPORTEEXENTADETALLE = 0 " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE, @TIPOPAGO " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLECONTADO " & vbCrLf & _
              " DEALLOCATE CURSORDETALLECONTADO " & vbCrLf & _
              " SET @DIFERENCIA = @TOTALDEBE - @TOTALFORMACOBRO " & vbCrLf & _
              " /*Update en ConComprasDetalle*/ " & vbCrLf & _
              " IF @IMPORTEEXENTADETALLE > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " UPDATE CONCOMPRASDETALLE SET IMPORTEEXENTO = IMPORTEEXENTO + @DIFERENCIA " & vbCrLf & _
              " WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " UPDATE CONCOMPRASDETALLE SET IMPORTENETOGRAVADO = IMPORTENETOGRAVADO + @DIFERENCIA " & vbCrLf & _
              " WHERE CODCONCOMPRA = @CODCONCOMPRA AND CONLINEA = @CONLINEA " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TBASEIMPONIBLE > 0  " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @TOTALHABER =  @TCOMPRA + (@TOTALGRA - @TCOMPRA) " & vbCrLf & _
              " END " & vbCrLf & _
              " /*Update en ConCompras*/ " & vbCrLf & _
              " UPDATE CONCOMPRAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALHABER, " & vbCrLf & _
              " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @TOTALIMPONIBLE /*, IMPORTEGRAVADATIPO = (@TOTALEXE + @TOTALHABER) */" & vbCrLf & _
              " WHERE CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf & _
              " /*Update en compras*/ " & vbCrLf & _
              " UPDATE COMPRAS SET CODCONCOMPRA = @CODCONCOMPRA " & vbCrLf & _
              " WHERE CODCOMPRA IN(SELECT INCLUYE FROM @TABLA WHERE CODCOMPRA = @CODCOMPRA) " & vbCrLf & _
              "/*Importe exenta en Dettipooperacion*/" & vbCrLf & _
              " /*IF @TOTALEXE <> 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO DETTIPOOPERACION(TIPOOPERACION, CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
              " VALUES(2,@CODIVAEXENTO,@TOTALEXE,@CODCONCOMPRA,0) " & vbCrLf & _
              " END */" & vbCrLf & _
              " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & vbCrLf & _
              " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA,  @FECHACOMPROBANTE, " & vbCrLf & _
              " @CODPROVEEDOR, @PROVEEDOR, @MODALIDADPAGO, @CODMONEDA, @COTIZACION1,@COTIZACION2, " & vbCrLf & _
              " @CODTIPOGASTODET, @CODCENTRO, @CUENTAHABERCREDITO, @CODSUCURSAL, @CODCOMPROBANTE, " & vbCrLf & _
              " @IMPORTACION, @TIVA, @TBASEIMPONIBLE, @TCOMPRA " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORCOMPRAS " & vbCrLf & _
              " DEALLOCATE CURSORCOMPRAS " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Every insert and update in the batch runs in this named transaction, so a rollback
            ' leaves CONCOMPRAS, MAGICIVA, CONCOMPRASDETALLE and COMPRAS as they were.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' CURSORCOMPRAS yields one row per head, taking MAX over its members, and IMPORTACION
            ' becomes 2 when any member has 1. For each group, rounding is 0 decimals for
            ' currencies without decimals and candecimalesimporte otherwise. The "/" suffix is
            ' stripped from non-import numbers, and the comment "Nº: number provider -observation"
            ' is cut to 180 characters. The header is inserted with zero amounts and NULL
            ' accounts. ACCION is set to IMPORTACION, and MODALIDADPAGO is 10 when the purchase
            ' value is 0 and 20 otherwise. @CODCONCOMPRA starts at MAX+1 and grows per group.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds. A group with MODALIDADPAGO 1 gets one credit line on
            ' the provider account with the exempt and haber totals. Any other group is settled
            ' from the COMPRASFORMAPAGO rows of all its members, with one credit line per payment
            ' account. Each amount is converted as IMPORTE × payment COTIZACION1 / invoice
            ' COTIZACION1, so 700000 at rate 1 on an invoice at 7000 gives 100. RET lines carry
            ' "Ret.Nº:" plus the retention number, and CHE lines carry "Ch.Nº:" plus the check
            ' number.
            cmd.CommandTimeout = 300000
            ' For non-import groups, CURSORIVA sums all members' lines per IVA rate. IMPORTE is
            ' cost × quantity, and IMPUESTO is (cost × quantity / COHEFICIENTE) × rate / 100. Cost
            ' 110, quantity 2, rate 10 and coefficient 1.1 give 220 and 20. Each rounded row goes
            ' to MAGICIVA and adds to the IVA, debe and haber totals. CURSORDETALLE then writes
            ' one debit line per merchandise account with the exempt sum and the net taxed sum
            ' (220 / 1.1 = 200). Debe gets both sums, while haber gets only the taxed one.
            dr = cmd.ExecuteReader
            ' Payment lines absorb the exempt total first. A payment no larger than the remaining
            ' exempt amount goes wholly to IMPORTEEXENTO. A larger payment takes what remains of
            ' the exempt amount and puts the rest in IMPORTENETOGRAVADO. With exempt 50 and
            ' payments of 30 then 100, the lines are 30/0 and 20/80. Any gap between the debe
            ' total and the summed payments, such as a rounding 0.01, is then added to the last
            ' line. It goes in the exempt column if exempt amount remains, and in the taxed column
            ' otherwise.
            mensaje = ""
            ' When TBASEIMPONIBLE > 0, the haber total is set to TCOMPRA + (taxed total −
            ' TCOMPRA), which equals the taxed total. This applies to both kinds of group. It runs
            ' after the credit lines are written, so it changes only the header's IMPORTEGRABADA.
            Try
                ' For import groups, a positive TIVA becomes one MAGICIVA row on the IVA code
                ' found by NUMIVA '10', with IMPORTE 0. Debit lines come first from detail lines
                ' with FACTORPROMEDIO > 0, valued at (cost + FACTORPROMEDIO truncated to 5
                ' decimals) × quantity. They then come from lines with FACTORPROMEDIO 0 on
                ' purchases whose BASEIMPONIBLE is 0, valued at cost × quantity. When
                ' TBASEIMPONIBLE > 0, a credit line on CONFIGURACION.CUENTAIMPORTACION holds the
                ' taxed total minus TCOMPRA (1500 − 1200 = 300), and the exempt total is reset to
                ' 0.
                dr.Read()
                ' CONTADOR comes from the batch's final SELECT and is incremented once for each
                ' row fetched from CURSORCOMPRAS.
                resultadoComprobantes = dr("CONTADOR") 'Guarda la cantidad de compras integradas
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed here, before Commit, because the transaction cannot be
                ' committed while a reader is still open on its connection.
                dr.Close()
            End Try
            ' Zero means the candidate query matched nothing. Since every insert and update sits
            ' inside the cursor loops, the committed transaction then changes no rows.
            If resultadoComprobantes = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            ElseIf resultadoComprobantes = 1 Then
                mensaje = "Se ha Integrado 1 Comprobante ..."
            Else
                mensaje = "Se han Integrado " & resultadoComprobantes & " Comprobantes..."
            End If
            ' Commit makes the header totals and each member's COMPRAS.CODCONCOMPRA permanent.
            ' Purchases with CODCONCOMPRA set no longer pass the candidate filter, so a later run
            ' does not integrate them again.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' The exception text is shown to the user before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' Rollback uses the name given to BeginTransaction. Whether or not it succeeds,
                ' the caller receives the same generic error message.
                myTrans.Rollback("IntegracionContableCompras")
            Catch exSql As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If

            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The Finally closes the connection on every path, including the Return statements
            ' above.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
