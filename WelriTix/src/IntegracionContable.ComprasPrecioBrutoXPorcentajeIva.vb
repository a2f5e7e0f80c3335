Imports System.Data.SqlClient
Imports GarnoVio
Imports SentLibroCompra
Imports Funcion
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Assembles a T-SQL batch that turns qualifying purchases into CONCOMPRAS headers, MAGICIVA
    ''' rate rows and CONCOMPRASDETALLE lines, and executes it under one snapshot transaction. It
    ''' reads back the number of purchases written and returns a Spanish message for zero, one or
    ''' several. candecimalesimporte sets the rounding precision unless the purchase currency has
    ''' zero DECIMALES in MONEDA. Errors are shown in a message box and reported through a returned
    ''' string rather than an exception.
    ''' </summary>
    Public Function ComprasPrecioBrutoXPorcentajeIva(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String
        ' Holds the CONTADOR value read from the batch's final SELECT; it chooses among the three
        ' result messages.
        Dim cont As Long
        Dim objCompra As New SentLibroCompra.LibroCompra
        ' nroCom is the first NUMCOMPRA value written to CONCOMPRAS in this run. The batch adds 1
        ' per purchase, so a start of 40 with two purchases gives 40 and 41. It is obtained before
        ' the transaction below opens.
        Dim nroCom As Long = objCompra.NuevaCompra(codEmpresa)
        ' Every fragment ends in vbCrLf, so the batch reads one fragment per line when it is
        ' inspected. The arguments and the members cenCosto, tipoIva, sucursal and condiciones are
        ' joined into the text as literals, not parameters. sucursal comes straight after
        ' S.NUMSUCURSAL and therefore must bring its own operator, such as "= 2". condiciones is
        ' appended after the last WHERE test, so it must be empty or begin with AND.
        sql = ""
        ' The outer cursor returns one grouped row per purchase of @EMPRESA. The purchase must
        ' have a NULL ESTADO, a branch that satisfies sucursal, a known TIPOCOMPROBANTE and a
        ' provider that has a CODPLANCUENTA. It also needs at least one line whose product has a
        ' CUENTAMERCADERIA. The COUNT subquery rejects a purchase already present in CONCOMPRAS by
        ' CODCOMPRA, or by the same comprobante type, document number and provider; without it a
        ' rerun would post purchases again. Order is by document date, then comprobante type.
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
              " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
              " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf & _
              " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @PROVEEDOR VARCHAR(80) " & vbCrLf & _
              " DECLARE @TOTALEXE NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @TOTALGRA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @TOTALIMPONIBLE NUMERIC(18,5) " & vbCrLf & _
              " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @NUMCOMPRACON =   " & nroCom & "  " & vbCrLf & _
              " SET @COMENTARIOD = '    comentarioD    ' " & vbCrLf & _
              " SET @COMENTARIOH = '    comentarioH    ' " & vbCrLf & _
              " SET @CENTROCOSTO =   " & Me.cenCosto & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
              " SET @CONLINEA = 0 " & vbCrLf & _
              " SET @TIPOIVA =   " & Me.tipoIva & " " & vbCrLf & _
              " DECLARE CURSOR_COMPRA CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, " & vbCrLf & _
              " MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
              " MAX(C.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " MAX(C.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
              " MAX(C.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
              " MAX(C.CODEMPRESA) AS CODEMPRESA, " & vbCrLf & _
              " MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " & vbCrLf & _
              " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, " & vbCrLf & _
              " MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, " & vbCrLf & _
              " MAX(C.MODALIDADPAGO) AS MODALIDADPAGO, " & vbCrLf & _
              " ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA = 0 " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              " ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA <> 0 " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " ), 0) AS IMPORTEGRAVADA, " & vbCrLf & _
              " ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & vbCrLf & _
              " WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & vbCrLf & _
              " ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)  / I.COHEFICIENTE) * COD.IVA / 100) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " ), 0) AS IMPORTEIVA, " & vbCrLf & _
              " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA  ), 0) AS IMPORTEBASEIMPONIBLE, " & vbCrLf & _
              " MAX(C.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
              " MAX(C.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
              " MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf & _
              " MAX(PR.CODPLANCUENTA) AS CUENTAHABERCREDITO, " & vbCrLf & _
              " MAX(T.CODPLANCUENTA) AS CUENTAHABERCONTADO, " & vbCrLf & _
              " ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " & vbCrLf & _
              " ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO, " & vbCrLf & _
              " RTRIM(MAX(PR.APELLIDO))+ ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR " & vbCrLf & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " AND C.ESTADO IS NULL " & vbCrLf & _
              " AND C.CODEMPRESA =  @EMPRESA " & vbCrLf & _
              " AND S.NUMSUCURSAL  " & sucursal & " " & vbCrLf & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA OR " & vbCrLf & _
              " (CC.CODCOMPROBANTE = C.CODCOMPROBANTE AND CC.NUMCOMPROBANTE = C.NUMCOMPRA  AND CC.CODPROVEEDOR = C.CODPROVEEDOR)) = 0  " & condiciones & " " & vbCrLf & _
              " GROUP BY C.CODCOMPRA " & vbCrLf & _
              " ORDER BY FECCOMPROBANTE, CODCOMPROBANTE " & vbCrLf & _
              " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & vbCrLf & _
              " OPEN CURSOR_COMPRA " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_COMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & vbCrLf & _
              " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@NUMCOMPRA, " & vbCrLf & _
              " @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA, " & vbCrLf & _
              " @IMPORTEGRAVADA,@IMPORTERETENCION,@IMPORTEIVA, " & vbCrLf & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, " & vbCrLf & _
              " @CUENTADEBE,@CUENTAHABERCREDITO,@CUENTAHABERCONTADO, " & vbCrLf & _
              " @CODTIPOGASTODET,@CODCENTRO, @PROVEEDOR " & vbCrLf & _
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
              " SET @COMENTARIOD = SUBSTRING(('Compra s/ Doc.Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @PROVEEDOR ),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING(('Compra s/ Doc.Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @PROVEEDOR ),1,80) " & vbCrLf & _
              " SET @IMPORTEEXENTA = ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA),@CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA = 0 " & vbCrLf & _
              " AND CO.CODCOMPRA = @CODCOMPRA), 0) " & vbCrLf & _
              " SET @IMPORTEGRAVADA = ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA), @CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA <> 0 " & vbCrLf & _
              " AND CO.CODCOMPRA = @CODCOMPRA ), 0) " & vbCrLf & _
              " SET @TOTALFACTURA = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
              " SET @IMPORTEIVA = ISNULL((SELECT SUM(ROUND((((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)  / I.COHEFICIENTE) * COD.IVA / 100),@CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA " & vbCrLf & _
              " AND CO.CODCOMPRA = @CODCOMPRA), 0) " & vbCrLf & _
              " SET @IMPORTEBASEIMPONIBLE = ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE),@CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND CO.CODCOMPRA = @CODCOMPRA " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA  ), 0) " & vbCrLf & _
              " IF @CODTIPOGASTODET = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODTIPOGASTODET = NULL " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @CODCENTRO = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODCENTRO = NULL " & vbCrLf & _
              " END " & vbCrLf & _
              " INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
              " CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
              " CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
              " FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & vbCrLf & _
              " IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) " & vbCrLf & _
              " VALUES( @CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & vbCrLf & _
              " @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & vbCrLf & _
              " @FECHACOMPROBANTE,@TIPOIVA,@IMPORTEEXENTA,@IMPORTERETENCION,@IMPORTEGRAVADA,@IMPORTEIVA, " & vbCrLf & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2,GETDATE(),0,@CODTIPOGASTODET) " & vbCrLf & _
              " SET @TOTALEXE = 0 " & vbCrLf & _
              " SET @TOTALGRA = 0 " & vbCrLf & _
              " SET @TOTALIMPONIBLE = 0 " & vbCrLf & _
              " DECLARE CURSOR_IVA CURSOR STATIC FOR " & vbCrLf & _
              " SELECT " & vbCrLf & _
              " MAX(I.CODIVA) AS CODIVA, " & vbCrLf & _
              " SUM((CD.COSTOBRUTO * CD.CANTIDADCOMPRA)) AS IMPORTE, " & vbCrLf & _
              " SUM(ROUND((((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & vbCrLf & _
              " FROM COMPRAS C, COMPRASDETALLE CD, PRODUCTOS P, IVA I " & vbCrLf & _
              " WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " AND CD.IVA <> 0 AND CD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA " & vbCrLf & _
              " AND C.CODCOMPRA = @CODCOMPRA " & vbCrLf & _
              " GROUP BY C.CODCOMPRA, CD.IVA " & vbCrLf & _
              " OPEN CURSOR_IVA " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
              " VALUES(@CODIVA,@IMPORTESIVA,@CODCONCOMPRA,@IMPUESTO) " & vbCrLf & _
              " SET @TOTALIMPONIBLE = @TOTALIMPONIBLE + @IMPUESTO " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSOR_IVA " & vbCrLf & _
              " DEALLOCATE CURSOR_IVA " & vbCrLf & _
              " SET @CONLINEA = 0 " & vbCrLf & _
              " DECLARE CURSOR_DETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT ISNULL(MAX(P.CUENTAMERCADERIA),0) AS CUENTAMERCADERIA, " & vbCrLf & _
              " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA),@CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA = 0 " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE), @CANDECIMALES)) " & vbCrLf & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA=  @EMPRESA " & vbCrLf & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              " AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P " & vbCrLf & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              " AND C.ESTADO IS NULL " & vbCrLf & _
              " AND C.CODEMPRESA =  @EMPRESA " & vbCrLf & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND C.CODCOMPRA =  @CODCOMPRA " & vbCrLf & _
              " GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA " & vbCrLf & _
              " OPEN CURSOR_DETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES ( @CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, " & vbCrLf & _
              " @IMPORTEGRAVADADETALLE, 0 ,@COMENTARIOD ) " & vbCrLf & _
              " SET  @TOTALEXE =  @TOTALEXE +  @IMPORTEEXENTADETALLE " & vbCrLf & _
              " SET  @TOTALGRA =  @TOTALGRA +  @IMPORTEGRAVADADETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSOR_DETALLE " & vbCrLf & _
              " DEALLOCATE CURSOR_DETALLE " & vbCrLf & _
              " IF @MODALIDADPAGO = 1 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " SET @TOTALGRA = @TOTALGRA +  @TOTALIMPONIBLE " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERCREDITO, @TOTALEXE, @TOTALGRA, 1 ,@COMENTARIOH) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /* FORMA DE PAGO DE LA COMPRA */ " & vbCrLf & _
              " DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE) AS IMPORTE " & vbCrLf & _
              " FROM COMPRAS C " & vbCrLf & _
              " INNER JOIN COMPRASFORMAPAGO CFP ON C.CODCOMPRA = CFP.CODCOMPRA " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " WHERE C.CODCOMPRA =  @CODCOMPRA " & vbCrLf & _
              " GROUP BY TP.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLECONTADO " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " SET @IMPORTEEXENTADETALLE = 0 " & vbCrLf & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES ( @CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, " & vbCrLf & _
              " @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIOD ) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLECONTADO " & vbCrLf & _
              " DEALLOCATE CURSORDETALLECONTADO " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSOR_COMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & vbCrLf & _
              " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@NUMCOMPRA, " & vbCrLf & _
              " @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA, " & vbCrLf & _
              " @IMPORTEGRAVADA,@IMPORTERETENCION,@IMPORTEIVA, " & vbCrLf & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, " & vbCrLf & _
              " @CUENTADEBE,@CUENTAHABERCREDITO,@CUENTAHABERCONTADO, " & vbCrLf & _
              " @CODTIPOGASTODET,@CODCENTRO, @PROVEEDOR " & vbCrLf & _
              " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & vbCrLf & _
              " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSOR_COMPRA " & vbCrLf & _
              " DEALLOCATE CURSOR_COMPRA " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "
        ' Connection, transaction, command and reader all live in class fields. The Finally below
        ' hands the connection back to ser.Cerrar whatever the outcome.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation makes every read in the batch see the data as of the
            ' transaction's start, so concurrent writes from other sessions do not change the
            ' totals mid-run. SQL Server accepts it only when the database allows snapshot
            ' isolation; otherwise the batch fails and the Catch path returns the error string.
            ' The name is reused by Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The timeout is counted in seconds; a value this large lets a batch over many
            ' purchases finish without being cancelled by ADO.NET.
            cmd.CommandTimeout = 300000
            ' ExecuteReader returns only the final SELECT @CONTADOR as rows, because the inserts,
            ' assignments and fetches before it produce no result set.
            dr = cmd.ExecuteReader
            Dim rpta As String = ""
            Try
                dr.Read()
                ' The NUMERIC(18) count arrives as a Decimal and is converted implicitly to Long
                ' on assignment; it is 0 when no purchase qualified.
                cont = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw

            Finally
                ' The reader is closed whether or not the read succeeded. Commit further down
                ' requires it, since the connection cannot accept another operation while a reader
                ' is open.
                dr.Close()
            End Try
            ' Worked example: cont = 0 gives the "nothing to integrate" text, 1 the singular
            ' message and 7 gives "Se han Integrado 7 Comprobantes..."; the transaction is
            ' committed in all three cases.
            If cont = 0 Then
                rpta = "No existen comprobantes para la integración!"
            Else
                If cont = 1 Then
                    rpta = "Se ha Integrado 1 Comprobante ..."
                Else
                    rpta = "Se han Integrado " & cont & " Comprobantes..."
                End If
            End If
            ' Commit happens only after the count has been read and the reader closed. An
            ' exception earlier leaves the transaction for the Catch to roll back, so either all
            ' purchases are posted or none are.
            myTrans.Commit()
            Return rpta
        Catch ex As Exception
            ' Exceptions from opening, running or reading end up here. Their full text is
            ' displayed, then the work is rolled back and the generic error string returned
            ' instead of rethrowing.
            MsgBox(ex.ToString)
            Try
                ' Rollback is skipped when no transaction was started, for instance when opening
                ' the connection failed.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableVentas")
            Catch excp As Exception
                ' If the rollback itself throws while the transaction still holds a connection,
                ' that exception is displayed as well; the same error text is returned on both
                ' paths.
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(excp.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Catch excpTrans As Exception
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after any Return above, so the connection is closed on success and on every
            ' error path.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
