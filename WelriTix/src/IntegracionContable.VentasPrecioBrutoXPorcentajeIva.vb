Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts every qualifying sale of the company as a CONVENTAS entry with CONVENTASDETALLE lines
    ''' and MAGICIVA tax rows by running one generated T-SQL batch, then reports how many sales were
    ''' posted. Amounts are recomputed from each detail's gross price, quantity and discount
    ''' percent, rounded to candecimalesimporte places, or to 0 places when the sale's currency has
    ''' DECIMALES = 0. Credit lines (TIPOMOVIMIENTO 1) come first, one per product sales account,
    ''' numbered from 1. One debit line (TIPOMOVIMIENTO 0) follows, on the document type's account
    ''' when MODALIDADPAGO is 0 and otherwise on the client's.
    ''' </summary>
    Public Function VentasPrecioBrutoXPorcentajeIva(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String

        ' Sales count taken from the batch's closing SELECT @CONTADOR; it picks the message that
        ' is returned.
        Dim cont As Long
        ' [lib] serves only to fetch the starting sale number. CODCONVENTAS, by contrast, is
        ' derived inside the script as MAX(CODCONVENTAS)+1 and raised by 1 after each sale's
        ' fetch.
        Dim [lib] As New GarnoVio.LibroVenta
        ' numCon seeds @NUMVENTACON, the value stored in CONVENTAS.NUMVENTA for the first posted
        ' sale. The loop adds 1 per sale, so sales taken in date and document-number order get
        ' consecutive values starting from it.
        Dim numCon As Long = [lib].NuevaVenta(codEmpresa)
        ' The cursor keeps sales of @EMPRESA whose client and document type both have an account,
        ' that have at least one detail, whose details all reference products with a CUENTAVENTA,
        ' whose ESTADO is not 5 and that have no CONVENTAS row yet. That last test is what stops a
        ' rerun from posting a sale twice. Me.sucursal is spliced right after S.NUMSUCURSAL, so
        ' its text must carry the comparison. Me.condiciones goes before GROUP BY, so it must be
        ' empty or start with AND. The joins repeat a sale once per detail, hence GROUP BY
        ' V.CODVENTA with MAX on every column.
        sql = ""
        ' Per sale, the exempt total sums rounded discounted gross amounts of lines with IVA 0,
        ' and the taxed total does the same for IVA <> 0. Base and tax first divide each taxed
        ' line by COHEFICIENTE of the company's IVA row for that rate, so lines whose rate has no
        ' IVA row drop out of base, tax and MAGICIVA. Example: 2 units at 5500, 0 discount, IVA 10
        ' and COHEFICIENTE 1.1 give 11000 gross, 10000 base and 1000 tax. The debit line carries
        ' the exempt total and the MAGICIVA taxes plus the net taxed credits, 11000 here. ANULADO
        ' is 1 only when ESTADO is 1.
        sql = " DECLARE @CODVENTA NUMERIC(18),@NUMVENTA CHAR(20),@CODMONEDA NUMERIC(18) " & vbCrLf & _
        " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
        " DECLARE @CODCLIENTE NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & vbCrLf & _
        " DECLARE @CUENTADEBECREDITO NUMERIC(18), @CUENTADEBECONTADO NUMERIC(18) " & vbCrLf & _
        " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf & _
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
        " DECLARE @CODCONVENTA NUMERIC(18) " & vbCrLf & _
        " DECLARE @NUMVENTACON NUMERIC(18) " & vbCrLf & _
        " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
        " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf & _
        " DECLARE @IMPUESTO NUMERIC(18,5),@CUENTADEBE NUMERIC(18) " & vbCrLf & _
        " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf & _
        " DECLARE @CUENTAVENTADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf & _
        " DECLARE @CLIENTE VARCHAR(80) " & vbCrLf & _
        " DECLARE @TOTALEXE NUMERIC(18,5) " & vbCrLf & _
        " DECLARE @TOTALGRA NUMERIC(18,5) " & vbCrLf & _
        " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf & _
        " SET @USUARIO =   " & codUsuario & " " & vbCrLf & _
        " SET @CONTADOR = 0 " & vbCrLf & _
        " SET @NUMVENTACON =  " & numCon & " " & vbCrLf & _
        " SET @CENTROCOSTO =    " & Me.cenCosto & " " & vbCrLf & _
        " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
        " SET @CONLINEA = 0 " & vbCrLf & _
        " DECLARE CURSOR_VENTA CURSOR STATIC FOR " & vbCrLf & _
        " SELECT MAX(V.CODVENTA) AS CODVENTA, " & vbCrLf & _
        " MAX(V.NUMVENTA) AS NUMCOMPROBANTE, " & vbCrLf & _
        " MAX(V.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
        " MAX(V.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
        " MAX(V.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
        " MAX(V.CODEMPRESA) AS CODEMPRESA , " & vbCrLf & _
        " MAX(V.CODCLIENTE) AS CODCLIENTE, " & vbCrLf & _
        " MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
        " MAX(V.FECHAVENTA) AS FECCOMPROBANTE, " & vbCrLf & _
        " MAX(CL.CODPLANCUENTA) AS CUENTADEBECREDITO, " & vbCrLf & _
        " MAX(T.CODPLANCUENTA) AS CUENTADEBECONTADO, " & vbCrLf & _
        " MAX(P.CUENTAVENTA) AS CUENTAHABER, " & vbCrLf & _
        " 0 AS IMPORTEEXENTA, " & vbCrLf & _
        " 0 AS IMPORTEGRAVADA, " & vbCrLf & _
        " 0 AS IMPORTEIVA, " & vbCrLf & _
        " 0 AS IMPORTEBASEIMPONIBLE, " & vbCrLf & _
        " 0 AS IMPORTERETENCION, " & vbCrLf & _
        " CASE " & vbCrLf & _
        " WHEN MAX(V.ESTADO) <> 1 THEN 0 " & vbCrLf & _
        " ELSE 1 " & vbCrLf & _
        " END AS ANULADO, " & vbCrLf & _
        " MAX(V.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
        " MAX(V.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
        " ISNULL(MAX(V.TIPOVENTA), 0) AS TIPOIVA, " & vbCrLf & _
        " MAX(V.MODALIDADPAGO) AS MODALIDADPAGO, " & vbCrLf & _
        " RTRIM(MAX(CL.APELLIDO))+ ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE " & vbCrLf & _
        " FROM VENTAS V, SUCURSAL S, CLIENTES CL, VENTASDETALLE VD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
        " WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
        " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
        " AND V.CODVENTA = VD.CODVENTA " & vbCrLf & _
        " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
        " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
        " AND V.CODEMPRESA = @EMPRESA " & vbCrLf & _
        " AND S.NUMSUCURSAL  " & Me.sucursal & " " & vbCrLf & _
        " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & vbCrLf & _
        " VD.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAVENTA IS NULL AND VD.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
        " AND V.ESTADO <> 5 AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) <> 0 " & vbCrLf & _
        " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA ) = 0  " & Me.condiciones & " " & vbCrLf & _
        " GROUP BY V.CODVENTA " & vbCrLf & _
        " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE " & vbCrLf & _
        " SET @CODCONVENTA = (SELECT ISNULL(MAX(CODCONVENTAS),0) + 1 FROM CONVENTAS) " & vbCrLf & _
        " OPEN CURSOR_VENTA " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_VENTA INTO @CODVENTA,@NUMVENTA,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
        " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, " & vbCrLf & _
        " @FECHACOMPROBANTE,@CUENTADEBECREDITO,@CUENTADEBECONTADO, " & vbCrLf & _
        " @CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, " & vbCrLf & _
        " @IMPORTEBASEIMPONIBLE,@IMPORTERETENCION,@ANULADO, " & vbCrLf & _
        " @COTIZACION1,@COTIZACION2,@TIPOIVA,@MODALIDADPAGO,@CLIENTE " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @COMENTARIOD = SUBSTRING(('Venta s/ Doc.Nº: '+ CAST(@NUMVENTA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @CLIENTE),1,80) " & vbCrLf & _
        " SET @COMENTARIOH = SUBSTRING(('Venta s/ Doc.Nº: '+ CAST(@NUMVENTA AS VARCHAR(20)) + ' del ' + CONVERT(VARCHAR(10),@FECHACOMPROBANTE,103) + ' '+ @CLIENTE),1,80) " & vbCrLf & _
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
        " SET @IMPORTEEXENTA = ISNULL((SELECT SUM(ROUND(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VE.CODVENTA = @CODVENTA " & vbCrLf & _
        " AND VED.IVA = 0 ), 0) " & vbCrLf & _
        " SET @IMPORTEGRAVADA = ISNULL((SELECT SUM(ROUND(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VE.CODVENTA = @CODVENTA " & vbCrLf & _
        " AND VED.IVA <> 0 ), 0) " & vbCrLf & _
        " SET @TOTALFACTURA = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
        " SET @IMPORTEIVA = ISNULL((SELECT SUM(ROUND(((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE) * VED.IVA / 100),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED, IVA I " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VE.CODVENTA = @CODVENTA " & vbCrLf & _
        " AND VED.IVA <> 0 AND VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA  ), 0) " & vbCrLf & _
        " SET @IMPORTEBASEIMPONIBLE = ISNULL((SELECT SUM(ROUND((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED, IVA I " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VE.CODVENTA = @CODVENTA " & vbCrLf & _
        " AND VED.IVA <> 0 AND VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA  ), 0) " & vbCrLf & _
        " INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
        " CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & vbCrLf & _
        " NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf & _
        " IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf & _
        " CODCENTRO, DESDETICKET, HASTATICKET, " & vbCrLf & _
        " ANULADO, ACCION) " & vbCrLf & _
        " VALUES(@CODCONVENTA,@CODVENTA,@NUMVENTACON,@USUARIO,@EMPRESA,@CODCOMPROBANTE,@CODSUCURSAL, " & vbCrLf & _
        " @CODMONEDA,@CODCLIENTE,NULL,NULL,@COMENTARIOD,@COMENTARIOH,@NUMVENTA,@FECHACOMPROBANTE, " & vbCrLf & _
        " @TIPOIVA,@IMPORTEEXENTA,@IMPORTERETENCION,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & vbCrLf & _
        " @COTIZACION2,GETDATE(),@IMPORTEBASEIMPONIBLE,@CENTROCOSTO,0,0,@ANULADO,0) " & vbCrLf & _
        " SET @TOTALEXE = 0 " & vbCrLf & _
        " SET @TOTALGRA = 0 " & vbCrLf & _
        " DECLARE CURSOR_IVA CURSOR FOR " & vbCrLf & _
        " SELECT " & vbCrLf & _
        " MAX(I.CODIVA) AS CODIVA, " & vbCrLf & _
        " SUM((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(ROUND((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100),@CANDECIMALES))) AS IMPORTE, " & vbCrLf & _
        " SUM(ROUND(((((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100)) / I.COHEFICIENTE) * VD.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & vbCrLf & _
        " FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P, IVA I " & vbCrLf & _
        " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
        " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
        " AND VD.IVA <> 0 AND VD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA= @EMPRESA " & vbCrLf & _
        " AND V.CODVENTA = @CODVENTA " & vbCrLf & _
        " GROUP BY V.CODVENTA, VD.IVA " & vbCrLf & _
        " OPEN CURSOR_IVA " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & vbCrLf & _
        " VALUES(@CODIVA,@IMPORTESIVA,@CODCONVENTA,@IMPUESTO) " & vbCrLf & _
        " SET  @TOTALGRA =  @TOTALGRA + @IMPUESTO " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_IVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSOR_IVA " & vbCrLf & _
        " DEALLOCATE CURSOR_IVA " & vbCrLf & _
        " SET @CONLINEA = 0 " & vbCrLf & _
        " DECLARE CURSOR_DETALLE CURSOR FOR " & vbCrLf & _
        " SELECT " & vbCrLf & _
        " MAX(P.CUENTAVENTA) AS CUENTAVENTA, " & vbCrLf & _
        " ISNULL((SELECT SUM(ROUND(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
        " AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf & _
        " AND VE.CODVENTA = MAX(V.CODVENTA) " & vbCrLf & _
        " AND VED.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
        " ISNULL((SELECT SUM(ROUND((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))  / I.COHEFICIENTE),@CANDECIMALES)) " & vbCrLf & _
        " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I " & vbCrLf & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
        " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
        " AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf & _
        " AND VE.CODVENTA = MAX(V.CODVENTA) " & vbCrLf & _
        " AND VED.IVA <> 0 AND VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA=  @EMPRESA  ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
        " FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
        " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
        " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
        " AND V.CODVENTA =  @CODVENTA " & vbCrLf & _
        " GROUP BY V.CODVENTA, P.CUENTAVENTA " & vbCrLf & _
        " OPEN CURSOR_DETALLE " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTAVENTADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
        " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf & _
        " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
        " VALUES ( @CODCONVENTA, @CONLINEA, @CUENTAVENTADETALLE, @IMPORTEEXENTADETALLE, " & vbCrLf & _
        " @IMPORTEGRAVADADETALLE, 1 ,@COMENTARIOH ) " & vbCrLf & _
        " SET  @TOTALEXE =  @TOTALEXE +  @IMPORTEEXENTADETALLE " & vbCrLf & _
        " SET  @TOTALGRA =  @TOTALGRA +  @IMPORTEGRAVADADETALLE " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_DETALLE INTO @CUENTAVENTADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSOR_DETALLE " & vbCrLf & _
        " DEALLOCATE CURSOR_DETALLE " & vbCrLf & _
        " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
        " IF @MODALIDADPAGO = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CUENTADEBE = @CUENTADEBECONTADO " & vbCrLf & _
        " END " & vbCrLf & _
        " ELSE " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CUENTADEBE = @CUENTADEBECREDITO " & vbCrLf & _
        " END " & vbCrLf & _
        " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf & _
        " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
        " VALUES (@CODCONVENTA,@CONLINEA, @CUENTADEBE, @TOTALEXE,@TOTALGRA , 0 ,@COMENTARIOD) " & vbCrLf & _
        " FETCH NEXT FROM CURSOR_VENTA INTO @CODVENTA,@NUMVENTA,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
        " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, " & vbCrLf & _
        " @FECHACOMPROBANTE,@CUENTADEBECREDITO,@CUENTADEBECONTADO, " & vbCrLf & _
        " @CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, " & vbCrLf & _
        " @IMPORTEBASEIMPONIBLE,@IMPORTERETENCION,@ANULADO, " & vbCrLf & _
        " @COTIZACION1,@COTIZACION2,@TIPOIVA,@MODALIDADPAGO,@CLIENTE " & vbCrLf & _
        " SET @CODCONVENTA = @CODCONVENTA + 1 " & vbCrLf & _
        " SET @NUMVENTACON = @NUMVENTACON + 1 " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSOR_VENTA " & vbCrLf & _
        " DEALLOCATE CURSOR_VENTA " & vbCrLf & _
        " SELECT @CONTADOR AS CONTADOR "
        ' ser, cnn, myTrans, cmd and dr are class members shared with the other integration
        ' methods. The whole script runs as one command inside one transaction, so every insert
        ' for every sale commits or rolls back together.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation only works on a database that allows it. The transaction name is
            ' the one passed to Rollback below, so both strings must stay equal.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so long cursor loops over many sales are not cut off.
            cmd.CommandTimeout = 300000
            ' The batch's only result set is the final SELECT of @CONTADOR, produced after every
            ' insert has run.
            dr = cmd.ExecuteReader
            ' Built before the count is read so the branches below only choose its text.
            Dim Retorno As String = ""
            Try
                dr.Read()
                ' Read is not checked. If no row came back, accessing CONTADOR throws and the
                ' outer Catch rolls everything back.
                cont = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrown unchanged so the outer handler performs the rollback.
                Throw
            Finally
                ' Closing the reader on success and failure frees the connection for the Commit or
                ' Rollback that follows.
                dr.Close()
            End Try
            ' 0 means the cursor found no qualifying sale; nothing was inserted, yet the empty
            ' transaction is still committed.
            If cont = 0 Then
                Retorno = "No existen comprobantes para la integración!"
            ElseIf cont = 1 Then
                ' Singular wording for exactly one posted sale.
                Retorno = "Se ha Integrado 1 Comprobante ..."
            Else
                Retorno = "Se han Integrado " & cont & " Comprobantes..."
            End If
            ' Commit happens only after the count is read, so a failure while reading undoes every
            ' insert.
            myTrans.Commit()
            Return Retorno
        Catch ex As Exception
            ' Any failure from opening the connection to commit is shown in full in a message box,
            ' which blocks until the user closes it, before the rollback.
            MsgBox(ex.ToString)
            Try
                ' Rollback uses the name given to BeginTransaction. If it fails, for example
                ' because the transaction already ended, the exception is caught just below.
                myTrans.Rollback("IntegracionContableVentas")
            Catch excp As Exception
                ' Whether or not the failed rollback left the transaction attached to a
                ' connection, the caller gets the same error text.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Reached after a successful rollback, or after a failed one on a detached
            ' transaction.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, after the return value has been computed, so the connection is
            ' released either way.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
