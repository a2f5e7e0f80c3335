Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one T-SQL batch that writes accounting records for pending purchases and runs it in a
    ''' single transaction. For each purchase the batch writes a CONCOMPRAS header, one MAGICIVA row
    ''' per IVA rate and several CONCOMPRASDETALLE lines. The method turns the number of purchases
    ''' processed into a Spanish status message. candecimalesimporte is the rounding precision for
    ''' currencies whose MONEDA.DECIMALES is not zero. Failures come back as a message box plus an
    ''' error string, not as an exception.
    ''' </summary>
    Public Function ComprasPrecioBrutoXPorcentajeIva(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String


        ' Receives CONTADOR, the count selected at the very end of the batch; it alone picks the
        ' message that is returned.
        Dim cant As Long
        Dim s As SentLibroCompra.LibroCompra = New SentLibroCompra.LibroCompra
        Dim NumCompraCon As Long
        ' The value from NuevaCompra seeds @NUMCOMPRACON, which the batch raises by 1 after every
        ' processed purchase. With a seed of 500 and three purchases, the headers get NUMCOMPRA
        ' 500, 501 and 502. It is read before the transaction below begins.
        NumCompraCon = s.NuevaCompra(codEmpresa)

        ' The arguments and the members cenCosto, tipoIva, sucursal and condiciones are
        ' concatenated into the text rather than passed as parameters. sucursal is placed right
        ' after S.NUMSUCURSAL, so it must carry its own comparison, for example "= 3" or "IN
        ' (1,2)". condiciones follows the last WHERE condition, so it must be empty or begin with
        ' AND.
        sql = ""
        ' CURSOR_COMPRA yields one row per purchase of company @EMPRESA. The purchase must have a
        ' NULL ESTADO, a branch matching sucursal, a matching TIPOCOMPROBANTE, a provider with a
        ' CODPLANCUENTA and at least one line whose product has a CUENTAMERCADERIA. A purchase is
        ' skipped when CONCOMPRAS already holds its CODCOMPRA, or the same comprobante type,
        ' document number and provider; that test keeps a purchase from being integrated twice.
        ' Rows come ordered by document date, then comprobante type.
        sql = " DECLARE @CODCOMPRA NUMERIC(18),@NUMCOMPRA VARCHAR(25),@CODMONEDA NUMERIC(18) " & _
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
              " DECLARE @CODPROVEEDOR NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & _
              " DECLARE @CUENTAHABERCREDITO NUMERIC(18), @CUENTAHABERCONTADO NUMERIC(18) " & _
              " DECLARE @CODTIPOGASTODET NUMERIC(18),@CODCENTRO NUMERIC(18) " & _
              " DECLARE @CUENTACOMPRA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & _
              " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
              " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " & _
              " DECLARE @ANULADO INTEGER,@COTIZACION1 NUMERIC(18,5) " & _
              " DECLARE @COTIZACION2 NUMERIC(18,5), @TIPOIVA INTEGER " & _
              " DECLARE @MODALIDADPAGO INTEGER " & _
              " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & _
              " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
              " DECLARE @CONTADOR NUMERIC(18) " & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
              " DECLARE @TOTALFACTURA NUMERIC(18,5) " & _
              " DECLARE @CODCONCOMPRA NUMERIC(18) " & _
              " DECLARE @NUMCOMPRACON NUMERIC(18) " & _
              " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
              " DECLARE @IMPORTESIVA NUMERIC(18,5) " & _
              " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18),@CUENTAHABER NUMERIC(18) " & _
              " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & _
              " DECLARE @CUENTACOMPRADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5)," & _
              " @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & _
              " DECLARE @PROVEEDOR VARCHAR(80) " & _
              " DECLARE @TOTALEXE NUMERIC(18,5) " & _
              " DECLARE @TOTALGRA NUMERIC(18,5) " & _
              " DECLARE @TOTALIMPONIBLE NUMERIC(18,5) " & _
              " SET @EMPRESA =  " & codEmpresa & " " & _
              " SET @USUARIO =  " & codUsuario & " " & _
              " SET @CONTADOR = 0 " & _
              " SET @NUMCOMPRACON =   " & NumCompraCon & "  " & _
              " SET @COMENTARIOD = '    comentarioD    ' " & _
              " SET @COMENTARIOH = '    comentarioH    ' " & _
              " SET @CENTROCOSTO =   " & cenCosto & " " & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & _
              " SET @CONLINEA = 0 " & _
              " SET @TIPOIVA =   " & tipoIva & " " & _
              " DECLARE CURSOR_COMPRA CURSOR STATIC FOR " & _
              " SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, " & _
              " MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
              " MAX(C.CODSUCURSAL) AS CODSUCURSAL, " & _
              " MAX(C.CODMONEDA) AS CODMONEDA, " & _
              " MAX(C.CODUSUARIO) AS CODUSUARIO, " & _
              " MAX(C.CODEMPRESA) AS CODEMPRESA, " & _
              " MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " & _
              " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, " & _
              " MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, " & _
              " MAX(C.MODALIDADPAGO) AS MODALIDADPAGO, " & _
              " ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA = 0 " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " ), 0) AS IMPORTEEXENTA, " & _
              " ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA <> 0 " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " ), 0) AS IMPORTEGRAVADA, " & _
              " ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & _
              " WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & _
              " ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & _
              " / I.COHEFICIENTE) * COD.IVA / 100) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " ), 0) AS IMPORTEIVA, " & _
              " ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " ), 0) AS IMPORTEBASEIMPONIBLE, " & _
              " MAX(C.COTIZACION1) AS COTIZACION1, " & _
              " MAX(C.COTIZACION2) AS COTIZACION2, " & _
              " MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & _
              " MAX(PR.CODPLANCUENTA) AS CUENTAHABERCREDITO, " & _
              " MAX(T.CODPLANCUENTA) AS CUENTAHABERCONTADO, " & _
              " ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " & _
              " ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO, " & _
              " RTRIM(MAX(PR.APELLIDO))+ ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR " & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P, " & _
              "TIPOCOMPROBANTE T " & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND C.CODCOMPRA = CD.CODCOMPRA " & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
              " AND C.ESTADO IS NULL " & _
              " AND C.CODEMPRESA = " & _
              " @EMPRESA " & _
              " AND S.NUMSUCURSAL  " & sucursal & " " & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & _
              " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
              " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA OR " & _
              " (CC.CODCOMPROBANTE = C.CODCOMPROBANTE AND CC.NUMCOMPROBANTE = C.NUMCOMPRA " & _
              " AND CC.CODPROVEEDOR = C.CODPROVEEDOR)) = 0 " & _
              " " & condiciones & " " & _
              " GROUP BY C.CODCOMPRA " & _
              " ORDER BY FECCOMPROBANTE, CODCOMPROBANTE " & _
              " SET @CODCONCOMPRA = (SELECT ISNULL(MAX(CODCONCOMPRA),0) + 1 FROM CONCOMPRAS) " & _
              " OPEN CURSOR_COMPRA " & _
              " FETCH NEXT FROM CURSOR_COMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & _
              " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@NUMCOMPRA, " & _
              " @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA, " & _
              " @IMPORTEGRAVADA,@IMPORTERETENCION,@IMPORTEIVA, " & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, " & _
              " @CUENTADEBE,@CUENTAHABERCREDITO,@CUENTAHABERCONTADO, " & _
              " @CODTIPOGASTODET,@CODCENTRO, @PROVEEDOR " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " SET @CONTADOR = @CONTADOR + 1 " & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE " & _
              " CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
              " IF @DECIMALES = 0 " & _
              " BEGIN " & _
              " SET @CANDECIMALES = 0 " & _
              " END " & _
              " ELSE " & _
              " BEGIN " & _
              " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & _
              " END " & _
              " SET @COMENTARIOD = SUBSTRING(('Compra s/ Doc.Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @PROVEEDOR ),1,80) " & _
              " SET @COMENTARIOH = SUBSTRING(('Compra s/ Doc.Nº: '+ CAST(@NUMCOMPRA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @PROVEEDOR ),1,80) " & _
              " SET @IMPORTEEXENTA = ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA),@CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA = 0 " & _
              " AND CO.CODCOMPRA = @CODCOMPRA), 0) " & _
              " SET @IMPORTEGRAVADA = ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA), @CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA <> 0 " & _
              " AND CO.CODCOMPRA = @CODCOMPRA ), 0) " & _
              " SET @TOTALFACTURA = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
              " SET @IMPORTEIVA = ISNULL((SELECT SUM(ROUND((((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & _
              " / I.COHEFICIENTE) * COD.IVA / 100),@CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " AND CO.CODCOMPRA = @CODCOMPRA), 0) " & _
              " SET @IMPORTEBASEIMPONIBLE = ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE),@CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, IVA I " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND CO.CODCOMPRA = @CODCOMPRA " & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " ), 0) " & _
              " IF @CODTIPOGASTODET = 0 " & _
              " BEGIN " & _
              " SET @CODTIPOGASTODET = NULL " & _
              " END " & _
              " IF @CODCENTRO = 0 " & _
              " BEGIN " & _
              " SET @CODCENTRO = NULL " & _
              " END " & _
              " INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & _
              " CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & _
              " CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & _
              " FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA,IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
              " IMPORTEBASEIMPO,COTIZACION1,COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) " & _
              " VALUES( @CODCONCOMPRA,@CODCOMPRA,@NUMCOMPRACON,@CODCOMPROBANTE,@CODSUCURSAL,@CODCENTRO,NULL, " & _
              " @CODMONEDA,@USUARIO,@EMPRESA,@CODPROVEEDOR,NULL,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMCOMPRA, " & _
              " @FECHACOMPROBANTE,@TIPOIVA,@IMPORTEEXENTA,@IMPORTERETENCION,@IMPORTEGRAVADA,@IMPORTEIVA, " & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2,GETDATE(),0,@CODTIPOGASTODET) " & _
              " SET @TOTALEXE = 0 " & _
              " SET @TOTALGRA = 0 " & _
              " SET @TOTALIMPONIBLE = 0 " & _
              " DECLARE CURSOR_IVA CURSOR STATIC FOR " & _
              " SELECT  MAX(I.CODIVA) AS CODIVA, " & _
              " SUM((CD.COSTOBRUTO * CD.CANTIDADCOMPRA)) AS IMPORTE, " & _
              " SUM(ROUND((((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & _
              " FROM COMPRAS C, COMPRASDETALLE CD, PRODUCTOS P, IVA I " & _
              " WHERE C.CODCOMPRA = CD.CODCOMPRA " & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
              " AND CD.IVA <> 0 AND CD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " AND C.CODCOMPRA = @CODCOMPRA " & _
              " GROUP BY C.CODCOMPRA, CD.IVA " & _
              " OPEN CURSOR_IVA " & _
              " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & _
              " VALUES(@CODIVA,@IMPORTESIVA,@CODCONCOMPRA,@IMPUESTO) " & _
              " SET @TOTALIMPONIBLE = @TOTALIMPONIBLE + @IMPUESTO " & _
              " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & _
              " END " & _
              " CLOSE CURSOR_IVA " & _
              " DEALLOCATE CURSOR_IVA " & _
              " SET @CONLINEA = 0 " & _
              " DECLARE CURSOR_DETALLE CURSOR STATIC FOR " & _
              " SELECT ISNULL(MAX(P.CUENTAMERCADERIA),0) AS CUENTAMERCADERIA, " & _
              " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADCOMPRA),@CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & _
              " AND COD.IVA = 0 " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " & _
              " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE), @CANDECIMALES)) " & _
              " FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & _
              " WHERE CO.CODCOMPRA = COD.CODCOMPRA " & _
              " AND COD.CODPRODUCTO = PR.CODPRODUCTO " & _
              " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA= " & _
              " @EMPRESA " & _
              " AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
              " AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P " & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND C.CODCOMPRA = CD.CODCOMPRA " & _
              " AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
              " AND C.ESTADO IS NULL " & _
              " AND C.CODEMPRESA = " & _
              " @EMPRESA " & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & _
              " AND C.CODCOMPRA = " & _
              " @CODCOMPRA " & _
              " GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA " & _
              " OPEN CURSOR_DETALLE " & _
              " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " SET @CONLINEA = @CONLINEA + 1 " & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & _
              " VALUES ( @CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, " & _
              " @IMPORTEGRAVADADETALLE, 0 ," & _
              "@COMENTARIOD ) " & _
              " SET  @TOTALEXE =  @TOTALEXE +  @IMPORTEEXENTADETALLE " & _
              " SET  @TOTALGRA =  @TOTALGRA +  @IMPORTEGRAVADADETALLE " & _
              " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTACOMPRADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & _
              " END " & _
              " CLOSE CURSOR_DETALLE " & _
              " DEALLOCATE CURSOR_DETALLE " & _
              " IF @MODALIDADPAGO = 1 " & _
              " BEGIN " & _
              " SET @CONLINEA = @CONLINEA + 1 " & _
              " SET @TOTALGRA = @TOTALGRA +  @TOTALIMPONIBLE " & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO,IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & _
              " VALUES (@CODCONCOMPRA,@CONLINEA, @CUENTAHABERCREDITO, @TOTALEXE, @TOTALGRA, 1 ,@COMENTARIOH) " & _
              " END " & _
              " ELSE " & _
              " BEGIN " & _
              " /* FORMA DE PAGO DE LA COMPRA */ " & _
              " DECLARE CURSORDETALLECONTADO CURSOR STATIC FOR " & _
              " SELECT TP.CODPLANCUENTA AS CODPLANCUENTA, SUM(CFP.IMPORTE) AS IMPORTE " & _
              " FROM COMPRAS C " & _
              " INNER JOIN COMPRASFORMAPAGO CFP ON C.CODCOMPRA = CFP.CODCOMPRA " & _
              " INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & _
              " WHERE C.CODCOMPRA = " & _
              " @CODCOMPRA " & _
              " GROUP BY TP.CODPLANCUENTA " & _
              " OPEN CURSORDETALLECONTADO " & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " SET @CONLINEA = @CONLINEA + 1 " & _
              " SET @IMPORTEEXENTADETALLE = 0 " & _
              " INSERT INTO CONCOMPRASDETALLE(CODCONCOMPRA, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & _
              " VALUES ( @CODCONCOMPRA, @CONLINEA, @CUENTACOMPRADETALLE, @IMPORTEEXENTADETALLE, " & _
              " @IMPORTEGRAVADADETALLE, 1 ," & _
              "@COMENTARIOD ) " & _
              " FETCH NEXT FROM CURSORDETALLECONTADO INTO @CUENTACOMPRADETALLE, @IMPORTEGRAVADADETALLE " & _
              " END " & _
              " CLOSE CURSORDETALLECONTADO " & _
              " DEALLOCATE CURSORDETALLECONTADO " & _
              " END " & _
              " FETCH NEXT FROM CURSOR_COMPRA INTO @CODCOMPRA,@CODCOMPROBANTE,@CODSUCURSAL,@CODMONEDA, " & _
              " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@NUMCOMPRA, " & _
              " @FECHACOMPROBANTE,@MODALIDADPAGO,@IMPORTEEXENTA, " & _
              " @IMPORTEGRAVADA,@IMPORTERETENCION,@IMPORTEIVA, " & _
              " @IMPORTEBASEIMPONIBLE,@COTIZACION1,@COTIZACION2, " & _
              " @CUENTADEBE,@CUENTAHABERCREDITO,@CUENTAHABERCONTADO, " & _
              " @CODTIPOGASTODET,@CODCENTRO, @PROVEEDOR " & _
              " SET @CODCONCOMPRA = @CODCONCOMPRA + 1 " & _
              " SET @NUMCOMPRACON = @NUMCOMPRACON + 1 " & _
              " END " & _
              " CLOSE CURSOR_COMPRA " & _
              " DEALLOCATE CURSOR_COMPRA " & _
              " SELECT @CONTADOR AS CONTADOR "
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            ' All purchases run under this ReadCommitted transaction, so a Rollback in the Catch
            ' below undoes every header and line written so far. The name given here is the one
            ' Rollback uses.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds; the large value keeps ADO.NET from cancelling a long
            ' batch over many purchases.
            cmd.CommandTimeout = 300000

            ' The batch's only result set is the final SELECT @CONTADOR; the INSERTs and cursor
            ' fetches return no rows, so the first Read lands on the count.
            dr = cmd.ExecuteReader
            Dim result As String = ""
            Try
                dr.Read()
                ' CONTADOR is NUMERIC(18) and arrives as a Decimal, which CLng converts; it is 0
                ' when no purchase qualified.
                cant = CLng(dr.Item("CONTADOR"))
            Catch ex As Exception
                Throw

            Finally
                ' The reader is closed even when the read fails and the exception is rethrown. It
                ' has to be closed before Commit, because the connection cannot run another
                ' operation while it stays open.
                dr.Close()
            End Try

            ' Worked example: a CONTADOR of 3 gives "Se han Integrado 3 Comprobantes...", 1 uses
            ' the singular message and 0 reports nothing to integrate; Commit runs in all three
            ' cases.
            If cant = 0 Then
                result = "No existen comprobantes para la integración!"
            ElseIf cant = 1 Then
                result = "Se ha Integrado 1 Comprobante ..."
            Else
                result = "Se han Integrado " & cant & " Comprobantes..."
            End If

            myTrans.Commit()
            Return result
        Catch ex As Exception
            ' Any exception from opening, executing or reading ends here. Its text is shown, the
            ' transaction is rolled back by name and the error string is returned.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableVentas")
            Catch ex2 As Exception
                ' If Rollback itself fails while the transaction still has a connection, that
                ' second exception is also shown; the same error string is returned either way.
                If Not myTrans.Connection Is Nothing Then
                    MsgBox(ex2.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Catch ex3 As Exception
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The connection is closed on every path, after the return value has been chosen.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
