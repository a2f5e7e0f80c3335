Imports System.Data.SqlClient
Imports BD

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Devoluciones de Compras"

    ''' <summary>
    ''' Builds and runs one T-SQL batch that turns purchase returns (DEVOLUCIONCOMPRA) with no
    ''' MOVIASIENTOMOVI link into accounting entries, inside one transaction, and returns a user
    ''' message. Tipo 1 makes one entry per return; every other Tipo value makes one entry per
    ''' return date. A return is taken only if its provider has a plan account and every product on
    ''' it has CUENTAMERCADERIA. condicionesDevolucion is pasted verbatim after the AND clauses of
    ''' every return-selecting cursor. It must therefore be empty or start with AND, and it may use
    ''' only the aliases D, S and P.
    ''' </summary>
    Public Function DevolucionesDeCompras(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesDevolucion As String, ByVal condicionesSuc As String, ByVal condicionesSucursal As String, ByVal Tipo As Byte) As String
        dt = New DataTable
        ' Today's quote for the principal currency is fetched before the Try, so a failed lookup
        ' or an empty table (Rows(0) throws) reaches the caller before any connection is opened.
        ' Tipo 1 loads these quotes into @COTIZACION1P/2P but writes each return's own quotes to
        ' its header. Only the per-date script puts them on MOVIASIENTO.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")
        ' Receives CONTADOR from the script: the number of returns the main cursor fetched, in
        ' either branch.
        Dim ContadorLong As Long
        ' CStr takes the quote's text, which is then made into a T-SQL literal. Dots are removed
        ' first and then the comma becomes a point, so "7.350,25" becomes "7350,25" and then
        ' "7350.25". Reversing the two Replace calls would erase the decimal point.
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same normalisation for the second quote, which becomes @COTIZACION2P.
        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' Both scripts finish with SELECT @CONTADOR and skip any return already linked in
        ' MOVIASIENTOMOVI, so a committed run is not repeated by the next one. Tipo 1 links each
        ' return right after its header. After each new header, the per-date script links every
        ' return that passes the same selection filters and has FECHADEVOLUCION equal to the
        ' entry's date. CURSORMOVIASIENTOMOVI is declared in two places, and each DEALLOCATE frees
        ' the name before it is declared again. The @CONTADOR > 0 guard keeps that second pass
        ' from running when no return was read.
        sql = ""
        ' Tipo 1 makes one entry per return, dated FECHADEVOLUCION, using the return's own
        ' sucursal, currency and COTIZACION1/2. Amounts stay in that currency. @CODASIENTO and
        ' @NUMMOVIMIENTO start at MAX + 1 over all of MOVIASIENTO (1 when empty) and rise once per
        ' return. Returns come in FECHADEVOLUCION, CODCOMPROBANTE order. @CANDECIMALES is 0 when
        ' the return's currency has DECIMALES = 0, else candecimalesimporte, and each detail row
        ' is rounded to it before summing. The comment is cut to 80 characters. Unlike the
        ' per-date script, Tipo 1 also requires the comprobante type to have a plan account.
        If Tipo = 1 Then
            ' The single debe line (GROUP BY DC.CODDEVOLUCION) carries the gross total: exempt
            ' rows (IVA = 0) plus taxed rows whose rate exists in IVA for the company. It is
            ' posted to the comprobante type's plan account or, when CODPAGANZAS <> 0, to the
            ' provider's. The haber lines split that total: one per CUENTAMERCADERIA net of tax,
            ' then (ORDER BY TIPO) one per IVA rate on I.CUENTAHABER. Take a taxed row of
            ' COSTOBRUTO 110, quantity 1, IVA 10 and COHEFICIENTE 1.1: its tax is 110 / 1.1 × 10 /
            ' 100 = 10. That gives debe 110, merchandise haber 100 and IVA haber 10.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(20),@CODMONEDA NUMERIC(18) " & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                  " DECLARE @CODPROVEEDOR NUMERIC(18) " & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & _
                  " DECLARE @IMPORTEEXENTA NUMERIC(18,5) " & _
                  " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                  " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & _
                  " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
                  " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
                  " DECLARE @IMPORTESIVA NUMERIC(18,5) " & _
                  " DECLARE @IMPUESTO NUMERIC(18,5) " & _
                  " DECLARE @CODIVA NUMERIC(18) " & _
                  " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                  " DECLARE @CODMODULO NUMERIC(18) " & _
                  " DECLARE @CODDETASIENTO NUMERIC(18), @CODPAGANZAS NUMERIC(18) " & _
                  " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @IMPORTEDESCUENTO NUMERIC(18,5) " & _
                  " DECLARE @CONTADOR NUMERIC(18), @PROVEEDOR VARCHAR(80), @TIPOASIENTO INT, @CUENTADETDEBE NUMERIC(25) " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =  " & codEmpresa & " " & _
                  " SET @USUARIO =  " & codUsuario & " " & _
                  " SET @CENTROCOSTO =   " & CodCentroCosto & " " & _
                  " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & _
                  " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & " " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                  " /*DEVOLUCIONES*/ " & _
                  " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & _
                  " SELECT D.CODDEVOLUCION AS CODDEVOLUCION, " & _
                  " RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, " & _
                  " D.CODMONEDA AS CODMONEDA, " & _
                  " D.CODSUCURSAL AS CODSUCURSAL, " & _
                  " D.CODUSUARIO AS CODUSUARIO, " & _
                  " D.CODEMPRESA AS CODEMPRESA , " & _
                  " D.CODPROVEEDOR AS CODPROVEEDOR, " & _
                  " D.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
                  " D.FECHADEVOLUCION AS FECHADEVOLUCION, " & _
                  " P.CODPLANCUENTA AS CUENTADEBE, " & _
                  " D.TOTALEXENTA AS IMPORTEEXENTA, " & _
                  " D.TOTALGRAVADA AS IMPORTEGRAVADA, " & _
                  " D.TOTALIVA AS IMPORTEIVA, " & _
                  " D.TOTALDESCUENTO AS IMPORTEDESCUENTO, " & _
                  " D.COTIZACION1 AS COTIZACION1, " & _
                  " D.COTIZACION2 AS COTIZACION2, " & _
                  " RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE) AS PROVEEDOR, " & _
                  " ISNULL((SELECT MAX(PA.CODPAGANZAS) FROM PAGANZAS PA WHERE PA.NUMCOMPROBANTE = D.NUMDEVOLUCION " & _
                  " AND PA.CODCOMPROBANTE = D.CODCOMPROBANTE AND PA.CODPROVEEDOR = D.CODPROVEEDOR),0) AS CODPAGANZAS " & _
                  " FROM DEVOLUCIONCOMPRA D " & _
                  " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = D.CODSUCURSAL " & _
                  " INNER JOIN PROVEEDOR P ON P.CODPROVEEDOR  = D.CODPROVEEDOR " & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                  " WHERE D.CODEMPRESA = @EMPRESA " & _
                  " AND P.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND (SELECT COUNT(PP.CODPRODUCTO) FROM DEVOLUCIONCOMPRADETALLE DD INNER JOIN PRODUCTOS PP ON DD.CODPRODUCTO = PP.CODPRODUCTO " & _
                  " WHERE DD.CODDEVOLUCION = D.CODDEVOLUCION AND PP.CUENTAMERCADERIA IS NULL) = 0 " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) = 0 " & _
                  " " & condicionesDevolucion & " " & _
                  " ORDER BY FECHADEVOLUCION, CODCOMPROBANTE " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CODMODULO = " & CodModulo & " " & _
                  " OPEN CURSORDEVOLUCION " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@CODCOMPROBANTE, @FECHADEVOLUCION, @CUENTADETDEBE, " & _
                  " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, @IMPORTEDESCUENTO, @COTIZACION1, @COTIZACION2, @PROVEEDOR, @CODPAGANZAS " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @CONTADOR = @CONTADOR + 1 " & _
                  " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
                  " SET @CANDECIMALES = CASE WHEN @DECIMALES = 0 THEN 0 ELSE @CANDECIMALESIMPORTE END " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " SET @COMENTARIOD = SUBSTRING('Devolución de Compra Nº: '+ @NUMDEVOLUCION + ' ' + @PROVEEDOR, 1, 80) " & _
                  " SET @COMENTARIOH = SUBSTRING('Devolución de Compra Nº: '+ @NUMDEVOLUCION + ' ' + @PROVEEDOR, 1, 80) " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHADEVOLUCION,@COTIZACION1,@COTIZACION2) " & _
                  " /*MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCIONCOMPRA, CODASIENTO) " & _
                  " VALUES(@CODDEVOLUCION, @CODASIENTO) " & _
                  " /* Cursor Detalle DEBE */ " & _
                  " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & _
                  " SELECT  MAX(TC.CODPLANCUENTA) AS  CUENTADEBE, " & _
                  " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA),@CANDECIMALES)) " & _
                  " FROM DEVOLUCIONCOMPRADETALLE COD " & _
                  " WHERE COD.CODDEVOLUCION = (DC.CODDEVOLUCION)AND COD.IVA = 0), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA)), @CANDECIMALES)) " & _
                  " FROM DEVOLUCIONCOMPRADETALLE COD, IVA I " & _
                  " WHERE COD.CODDEVOLUCION = (DC.CODDEVOLUCION) " & _
                  " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCIONCOMPRADETALLE DD " & _
                  " INNER JOIN DEVOLUCIONCOMPRA DC ON DC.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = DC.CODCOMPROBANTE " & _
                  " WHERE  DC.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY DC.CODDEVOLUCION " & _
                  " OPEN CURSORDETALLEDEBE " & _
                  " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " IF @CODPAGANZAS <> 0  " & _
                  " BEGIN " & _
                  " SET @CUENTADEBE = @CUENTADETDEBE " & _
                  " END " & _
                  " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " /*MOVIASIENTODET*/ " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORDETALLEDEBE " & _
                  " DEALLOCATE CURSORDETALLEDEBE " & _
                  " DECLARE @TIPO INT " & _
                  " /* Cursor Detalle HABER */ " & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                  " SELECT 1 AS TIPO, MAX(CS.CUENTAMERCADERIA) AS CUENTAMERCADERIA, " & _
                  " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA),@CANDECIMALES)) " & _
                  " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU " & _
                  " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                  " AND COD.IVA = 0 " & _
                  " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA)), @CANDECIMALES)) " & _
                  " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU, IVA I " & _
                  " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                  " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA " & _
                  " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) - " & _
                  " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA) / I.COHEFICIENTE * COD.IVA /100), @CANDECIMALES)) " & _
                  " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU, IVA I " & _
                  " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                  " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA " & _
                  " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCIONCOMPRADETALLE CD, PRODUCTOS CS " & _
                  " WHERE CD.CODPRODUCTO = CS.CODPRODUCTO " & _
                  " AND CD.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY CS.CUENTAMERCADERIA " & _
                  " UNION ALL " & _
                  " SELECT 2 AS TIPO, " & _
                  " MAX(I.CUENTAHABER) AS CUENTAMERCADERIA, " & _
                  " 0 AS IMPORTEEXENTA, " & _
                  " SUM(ROUND((((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA) / I.COHEFICIENTE) * COD.IVA / 100),@CANDECIMALES)) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCIONCOMPRA C, DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS P, IVA I " & _
                  " WHERE C.CODDEVOLUCION = COD.CODDEVOLUCION " & _
                  " AND COD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND COD.IVA <> 0 " & _
                  " AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA =  @EMPRESA " & _
                  " AND C.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY COD.CODDEVOLUCION, COD.IVA " & _
                  " ORDER BY TIPO " & _
                  " OPEN CURSORDETALLE " & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @CUENTAHABER, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " /*MOVIASIENTODET*/ " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @CUENTAHABER, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORDETALLE " & _
                  " DEALLOCATE CURSORDETALLE " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTADETDEBE, " & _
                  " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, @IMPORTEDESCUENTO, @COTIZACION1, @COTIZACION2, @PROVEEDOR, @CODPAGANZAS " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " END " & _
                  " CLOSE CURSORDEVOLUCION " & _
                  " DEALLOCATE CURSORDEVOLUCION " & _
                  " SELECT @CONTADOR AS CONTADOR "
        Else
            ' Other Tipo values work in two passes. First, each return's debe row (provider plan
            ' account, gross) and haber rows (net per CUENTAMERCADERIA, tax per IVA rate) go into
            ' @TABLA as TIPOMOVIMIENTO 1 and 2. Each detail row is multiplied by the return's
            ' COTIZACION1 before rounding. Then @TABLA is summed by date and account, debe before
            ' haber within a date. Each new date opens an entry numbered from MAX + 1, dated that
            ' day, with CodSucursal, the principal currency and its quotes. @PRIMERO handles the
            ' first row and sets @FECHADEV, so the date-change block skips that row.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
                " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                " DECLARE @CODPROVEEDOR NUMERIC(18) " & _
                " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & _
                " DECLARE @IMPORTEEXENTA NUMERIC(18,5) " & _
                " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
                " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & _
                " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
                " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
                " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & _
                " DECLARE @CODASIENTO NUMERIC(18) " & _
                " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
                " DECLARE @IMPORTESIVA NUMERIC(18,5) " & _
                " DECLARE @IMPUESTO NUMERIC(18,5) " & _
                " DECLARE @CODIVA NUMERIC(18) " & _
                " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & _
                " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                " DECLARE @CODMODULO NUMERIC(18) " & _
                " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @IMPORTEDESCUENTO NUMERIC(18,5) " & _
                " DECLARE @CONTADOR NUMERIC(18) " & _
                " DECLARE @SUCURSAL NUMERIC(9) " & _
                " DECLARE @TABLA TABLE ( " & _
                " DEVOLUCION NUMERIC(18), " & _
                " FECHA DATETIME, " & _
                " CUENTA NUMERIC(18), " & _
                " IMPORTE NUMERIC(18,5), " & _
                " TIPOMOVIMIENTO INT) " & _
                " SET @CONTADOR = 0 " & _
                " SET @EMPRESA = " & codEmpresa & " " & _
                " SET @USUARIO = " & codUsuario & " " & _
                " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & _
                " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & _
                " SET @COTIZACION1P = " & cotizacion1 & " " & _
                " SET @COTIZACION2P = " & cotizacion2 & " " & _
                " SET @SUCURSAL = " & CodSucursal & " " & _
                " /*DEVOLUCIONES*/ " & _
                " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & _
                " SELECT D.CODDEVOLUCION AS CODDEVOLUCION, " & _
                " RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, " & _
                " D.CODMONEDA AS CODMONEDA, " & _
                " D.CODSUCURSAL AS CODSUCURSAL, " & _
                " D.CODUSUARIO AS CODUSUARIO, " & _
                " D.CODEMPRESA AS CODEMPRESA , " & _
                " D.CODPROVEEDOR AS CODPROVEEDOR, " & _
                " D.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
                " D.FECHADEVOLUCION AS FECHADEVOLUCION, " & _
                " P.CODPLANCUENTA AS CUENTADEBE, " & _
                " D.TOTALEXENTA AS IMPORTEEXENTA, " & _
                " D.TOTALGRAVADA AS IMPORTEGRAVADA, " & _
                " D.TOTALIVA AS IMPORTEIVA, " & _
                " D.TOTALDESCUENTO AS IMPORTEDESCUENTO, " & _
                " D.COTIZACION1 AS COTIZACION1, " & _
                " D.COTIZACION2 AS COTIZACION2 " & _
                " FROM DEVOLUCIONCOMPRA D, SUCURSAL S, PROVEEDOR P " & _
                " WHERE D.CODPROVEEDOR = P.CODPROVEEDOR " & _
                " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                " AND D.CODEMPRESA = @EMPRESA " & _
                " AND P.CODPLANCUENTA IS NOT NULL " & _
                " AND (SELECT COUNT(PP.CODPRODUCTO) FROM DEVOLUCIONCOMPRADETALLE DD INNER JOIN PRODUCTOS PP ON DD.CODPRODUCTO = PP.CODPRODUCTO " & _
                " WHERE DD.CODDEVOLUCION = D.CODDEVOLUCION AND PP.CUENTAMERCADERIA IS NULL) = 0 " & _
                " AND (SELECT COUNT(M.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) = 0 " & _
                " " & condicionesDevolucion & " " & _
                " ORDER BY FECHADEVOLUCION, CODCOMPROBANTE " & _
                " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & _
                " SET @CODMODULO = " & CodModulo & "  " & _
                " OPEN CURSORDEVOLUCION " & _
                " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@CODCOMPROBANTE, @FECHADEVOLUCION, @CUENTADEBE, " & _
                " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, @IMPORTEDESCUENTO, @COTIZACION1, @COTIZACION2 " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " SET @CONTADOR = @CONTADOR + 1 " & _
                " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
                " IF @DECIMALES = 0 " & _
                " BEGIN " & _
                " SET @CANDECIMALES = 0 " & _
                " END " & _
                " ELSE " & _
                " BEGIN " & _
                " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & _
                " END " & _
                " SET @CODDETASIENTO = 0 " & _
                " SET @COMENTARIOD = 'Devolución de Compra del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                " /* Cursor Detalle DEBE */ " & _
                " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & _
                " SELECT  MAX(PR.CODPLANCUENTA) AS  CUENTADEBE, " & _
                " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1),@CANDECIMALES)) " & _
                " FROM DEVOLUCIONCOMPRADETALLE COD " & _
                " WHERE COD.CODDEVOLUCION = (DC.CODDEVOLUCION)AND COD.IVA = 0), 0) AS IMPORTEEXENTA, " & _
                " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1)), @CANDECIMALES)) " & _
                " FROM DEVOLUCIONCOMPRADETALLE COD, IVA I " & _
                " WHERE COD.CODDEVOLUCION = (DC.CODDEVOLUCION) " & _
                " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA), 0) AS IMPORTEGRAVADA " & _
                " FROM DEVOLUCIONCOMPRADETALLE DD, DEVOLUCIONCOMPRA DC, PROVEEDOR PR " & _
                " WHERE DD.CODDEVOLUCION = DC.CODDEVOLUCION " & _
                " AND DC.CODPROVEEDOR = PR.CODPROVEEDOR " & _
                " AND DC.CODDEVOLUCION = @CODDEVOLUCION " & _
                " GROUP BY DC.CODDEVOLUCION " & _
                " OPEN CURSORDETALLEDEBE " & _
                " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                " INSERT INTO @TABLA( DEVOLUCION, FECHA, CUENTA, IMPORTE, TIPOMOVIMIENTO) " & _
                " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTADEBE, @IMPORTEDEBE, 1) " & _
                " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                " END " & _
                " CLOSE CURSORDETALLEDEBE " & _
                " DEALLOCATE CURSORDETALLEDEBE " & _
                " DECLARE @TIPO INT " & _
                " /* Cursor Detalle HABER */ " & _
                " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                " SELECT 1 AS TIPO, MAX(CS.CUENTAMERCADERIA) AS CUENTAMERCADERIA, " & _
                " ISNULL((SELECT SUM(ROUND((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1),@CANDECIMALES)) " & _
                " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU " & _
                " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                " AND COD.IVA = 0 " & _
                " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " & _
                " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1)), @CANDECIMALES)) " & _
                " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU, IVA I " & _
                " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA " & _
                " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) - " & _
                " ISNULL((SELECT SUM(ROUND(((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1) / I.COHEFICIENTE * COD.IVA /100), @CANDECIMALES)) " & _
                " FROM DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS CU, IVA I " & _
                " WHERE COD.CODDEVOLUCION = MAX(CD.CODDEVOLUCION) AND COD.CODPRODUCTO = CU.CODPRODUCTO " & _
                " AND COD.IVA <> 0 AND COD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA =  @EMPRESA " & _
                " AND CU.CUENTAMERCADERIA = MAX(CS.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " & _
                " FROM DEVOLUCIONCOMPRADETALLE CD, PRODUCTOS CS " & _
                " WHERE CD.CODPRODUCTO = CS.CODPRODUCTO " & _
                " AND CD.CODDEVOLUCION = @CODDEVOLUCION " & _
                " GROUP BY CS.CUENTAMERCADERIA " & _
                " UNION ALL " & _
                " SELECT 2 AS TIPO, " & _
                " MAX(I.CUENTAHABER)  AS CUENTAMERCADERIA, " & _
                " 0 AS IMPORTEEXENTA, " & _
                " SUM(ROUND((((COD.COSTOBRUTO * COD.CANTIDADDEVUELTA * @COTIZACION1) / I.COHEFICIENTE) * COD.IVA / 100),@CANDECIMALES)) AS IMPORTEGRAVADA " & _
                " FROM DEVOLUCIONCOMPRA C, DEVOLUCIONCOMPRADETALLE COD, PRODUCTOS P, IVA I " & _
                " WHERE C.CODDEVOLUCION = COD.CODDEVOLUCION " & _
                " AND COD.CODPRODUCTO = P.CODPRODUCTO " & _
                " AND COD.IVA <> 0 " & _
                " AND COD.IVA = I.PORCENTAJEIVA and I.CODEMPRESA =  @EMPRESA " & _
                " AND C.CODDEVOLUCION = @CODDEVOLUCION " & _
                " GROUP BY COD.CODDEVOLUCION, COD.IVA " & _
                " ORDER BY TIPO " & _
                " OPEN CURSORDETALLE " & _
                " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @CUENTAHABER, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                " INSERT INTO @TABLA( DEVOLUCION, FECHA, CUENTA, IMPORTE, TIPOMOVIMIENTO) " & _
                " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTAHABER, @IMPORTEHABER, 2) " & _
                " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @CUENTAHABER, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                " END " & _
                " CLOSE CURSORDETALLE " & _
                " DEALLOCATE CURSORDETALLE " & _
                " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                " @CODUSUARIO,@CODEMPRESA,@CODPROVEEDOR,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTADEBE, " & _
                " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA, @IMPORTEDESCUENTO, @COTIZACION1, @COTIZACION2 " & _
                " END " & _
                " CLOSE CURSORDEVOLUCION " & _
                " DEALLOCATE CURSORDEVOLUCION " & _
                " IF @CONTADOR > 0 " & _
                " BEGIN " & _
                " DECLARE @ORDEN INT " & _
                " DECLARE @FECHA DATETIME " & _
                " DECLARE @FECHADEV DATETIME " & _
                " DECLARE @PRIMERO INT " & _
                " DECLARE @CUENTA NUMERIC(25) " & _
                " DECLARE @IMPORTE NUMERIC(18,5) " & _
                " SET @PRIMERO = 0 " & _
                " /* Cursor por fecha */ " & _
                " DECLARE CURSORDETALLEFECHA CURSOR STATIC FOR " & _
                " SELECT 1 AS ORDEN, CUENTA AS CUENTA, SUM(IMPORTE) AS IMPORTE, FECHA " & _
                " FROM @TABLA " & _
                " WHERE TIPOMOVIMIENTO = 1 " & _
                " GROUP BY FECHA, CUENTA " & _
                " UNION ALL " & _
                " SELECT 2 AS ORDEN, CUENTA AS CUENTA, SUM(IMPORTE) AS IMPORTE, FECHA " & _
                " FROM @TABLA " & _
                " WHERE TIPOMOVIMIENTO = 2 " & _
                " GROUP BY FECHA, CUENTA " & _
                " ORDER BY FECHA,ORDEN " & _
                " OPEN CURSORDETALLEFECHA " & _
                " FETCH NEXT FROM CURSORDETALLEFECHA INTO @ORDEN, @CUENTA, @IMPORTE, @FECHA " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " IF @PRIMERO = 0 " & _
                " BEGIN " & _
                " SET @PRIMERO = @PRIMERO + 1 " & _
                " SET @FECHADEV = @FECHA " & _
                " SET @COMENTARIOH = 'Devolución de Compra del ' + CONVERT(VARCHAR(10),@FECHADEV,103) " & _
                " /*MOVIASIENTO*/ " & _
                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEV,@COTIZACION1P,@COTIZACION2P) " & _
                " DECLARE @CODIGO NUMERIC(18) " & _
                " /*MOVIASIENTOMOVI*/ " & _
                " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                " SELECT DISTINCT D.CODDEVOLUCION  AS CODDEVOLUCION " & _
                " FROM DEVOLUCIONCOMPRA D, SUCURSAL S, PROVEEDOR P " & _
                " WHERE D.CODPROVEEDOR = P.CODPROVEEDOR " & _
                " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                " AND D.CODEMPRESA = @EMPRESA " & _
                " AND P.CODPLANCUENTA IS NOT NULL " & _
                " AND (SELECT COUNT(PP.CODPRODUCTO) FROM DEVOLUCIONCOMPRADETALLE DD INNER JOIN PRODUCTOS PP ON DD.CODPRODUCTO = PP.CODPRODUCTO " & _
                " WHERE DD.CODDEVOLUCION = D.CODDEVOLUCION AND PP.CUENTAMERCADERIA IS NULL) = 0 " & _
                " AND (SELECT COUNT(M.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) = 0 " & _
                " AND D.FECHADEVOLUCION = @FECHADEV " & _
                " " & condicionesDevolucion & " " & _
                " ORDER BY CODDEVOLUCION " & _
                " OPEN CURSORMOVIASIENTOMOVI  " & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODIGO " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " /*MOVIASIENTOMOVI*/ " & _
                " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCIONCOMPRA, CODASIENTO) " & _
                " VALUES(@CODIGO, @CODASIENTO) " & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODIGO " & _
                " END " & _
                " CLOSE CURSORMOVIASIENTOMOVI " & _
                " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                " END " & _
                " IF @FECHADEV <> @FECHA " & _
                " BEGIN " & _
                " /*MOVIASIENTO*/ " & _
                " SET @CODASIENTO = @CODASIENTO + 1 " & _
                " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                " SET @CODDETASIENTO = 0 " & _
                " SET @FECHADEV = @FECHA " & _
                " SET @COMENTARIOH = 'Devolución de Compra del ' + CONVERT(VARCHAR(10),@FECHADEV,103) " & _
                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEV,@COTIZACION1P,@COTIZACION2P) " & _
                " /*MOVIASIENTOMOVI*/ " & _
                " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                " SELECT DISTINCT D.CODDEVOLUCION  AS CODDEVOLUCION " & _
                " FROM DEVOLUCIONCOMPRA D, SUCURSAL S, PROVEEDOR P " & _
                " WHERE D.CODPROVEEDOR = P.CODPROVEEDOR " & _
                " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                " AND D.CODEMPRESA = @EMPRESA " & _
                " AND P.CODPLANCUENTA IS NOT NULL " & _
                " AND (SELECT COUNT(PP.CODPRODUCTO) FROM DEVOLUCIONCOMPRADETALLE DD INNER JOIN PRODUCTOS PP ON DD.CODPRODUCTO = PP.CODPRODUCTO " & _
                " WHERE DD.CODDEVOLUCION = D.CODDEVOLUCION AND PP.CUENTAMERCADERIA IS NULL) = 0 " & _
                " AND (SELECT COUNT(M.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) = 0 " & _
                " AND D.FECHADEVOLUCION = @FECHADEV " & _
                " " & condicionesDevolucion & " " & _
                " ORDER BY CODDEVOLUCION " & _
                " OPEN CURSORMOVIASIENTOMOVI  " & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODIGO " & _
                " WHILE @@FETCH_STATUS = 0 " & _
                " BEGIN " & _
                " /*MOVIASIENTOMOVI*/ " & _
                " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCIONCOMPRA, CODASIENTO) " & _
                " VALUES(@CODIGO, @CODASIENTO) " & _
                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODIGO " & _
                " END " & _
                " CLOSE CURSORMOVIASIENTOMOVI " & _
                " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                " END " & _
                " IF @ORDEN = 1 " & _
                " BEGIN " & _
                " /*MOVIASIENTODET*/ " & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH, @IMPORTE, 0) " & _
                " END " & _
                " ELSE " & _
                " BEGIN " & _
                " /*MOVIASIENTODET*/ " & _
                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH, 0, @IMPORTE) " & _
                " END " & _
                " FETCH NEXT FROM CURSORDETALLEFECHA INTO  " & _
                " @ORDEN, @CUENTA, @IMPORTE, @FECHA " & _
                " END " & _
                " CLOSE CURSORDETALLEFECHA " & _
                " DEALLOCATE CURSORDETALLEFECHA " & _
                " END " & _
                " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Holds the text returned at the end; only a failed rollback with a live transaction
        ' returns earlier.
        Dim mensaje As String
        Try
            ' A new BD.ABD is created per call. Its Abrir supplies the connection the transaction
            ' is begun on, and Cerrar(cnn) in the outer Finally is called on every exit, including
            ' the early Return.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' All inserts of the run share one ReadCommitted transaction named
            ' "IntegracionDevolCompra". Rolling back by that name discards headers, detail lines
            ' and MOVIASIENTOMOVI links together, so the returns stay selectable for the next run.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionDevolCompra")
            ' cmd must be enlisted in the transaction, because SqlClient refuses to execute a
            ' command on a connection with a pending transaction otherwise.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The timeout is in seconds; 300000 lets the nested cursors run for over 83 hours.
            cmd.CommandTimeout = 300000
            ' The final SELECT @CONTADOR is the only statement that sends rows. The SELECT
            ' @DECIMALES = ... inside the loop is an assignment and returns nothing to the client.
            dr = cmd.ExecuteReader()
            Dim msj As String = ""
            Try
                dr.Read()
                ' The count is read from that single row, and CLng converts the NUMERIC(18) value
                ' to Long.
                ContadorLong = CLng(dr.Item("CONTADOR"))
            Catch ex As Exception
                ' Rethrows to the outer Catch, which rolls back; the Finally below runs first.
                Throw
            Finally
                ' The reader must be closed before Commit or Rollback can use the connection it
                ' runs on.
                dr.Close()
            End Try
            ' Zero means no return passed the filters; the script then inserted nothing, and
            ' Commit still runs.
            If ContadorLong = 0 Then
                msj = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a class flag: the message with the count when set, the
                ' generic one otherwise.
                If detalleDevolucion Then
                    msj = "Se han Integrado " & ContadorLong & " Comprobantes..."
                Else
                    msj = "Registros Generados..."
                End If
            End If
            ' Commit comes after the message is built. If Commit throws, msj is dropped and the
            ' Catch sets the error text after trying the rollback.
            myTrans.Commit()
            mensaje = msj
        Catch ex As Exception
            ' Shows the full exception text to the user before anything is undone.
            MsgBox(ex.ToString)
            Try
                ' Rolls back using the name given at BeginTransaction.
                myTrans.Rollback("IntegracionDevolCompra")
            Catch excR As Exception
                ' Reached only when Rollback itself throws. With the transaction and its
                ' connection still set, the error text is returned straight away, and the Finally
                ' still calls Cerrar.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Every other failure path ends here, so callers receive either one of the success
            ' texts or this one.
            mensaje = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on success, on failure and on the early Return alike.
            ser.Cerrar(cnn)
        End Try
        Return mensaje
    End Function

#End Region
End Class
End Namespace
