Imports Microsoft.VisualBasic
Imports System
Imports BD
Imports System.Data
Imports System.Data.SqlClient
Imports SentParametros
Imports GarnoVio.IVenta
Imports SentLibroCompra.ICompra
Imports SentFuncion

Namespace WelriTix
Partial Public Class IntegracionContable
    Public Function DevolucionesDeVentas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesDevolucion As String, ByVal condicionesSuc As String, ByVal condicionesSucursal As String, ByVal Tipo As Byte) As String
        ' Receives the CONTADOR value selected at the end of the batch. In Tipo 1 it is the number
        ' of returns posted; in the other mode it is the number of return dates posted. It stays
        ' at its default of 0 when nothing matched, which selects the 'no vouchers' message
        ' further down.
        Dim cont As Long
        ' dt, like cotizacion1, sql, cmd and the other names not declared in this method, is
        ' declared outside it. The DataTable created here is replaced on the next line by the
        ' table that Moneda_Cotizacion returns.
        dt = New DataTable
        ' Rates are looked up for today's date passed as a short date string, so the lookup
        ' depends on the machine's clock and culture. This call and the parsing below sit outside
        ' the Try block, so an error here reaches the caller as an exception instead of the error
        ' message string.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Only the first row is used. If the lookup returns no row for today, Rows(0) throws
        ' before any SQL is built. The value is handled as text from here on, because the
        ' following lines edit it with Replace.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Thousands separators are removed first: a stored '7.250,50' becomes '7250,50'. The order
        ' matters. If the comma were swapped first, '7.250,50' would become '7.250.50', and
        ' removing dots would then give '725050', a value 100 times too large with no decimal
        ' part.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The decimal comma becomes a dot, giving '7250.50'. The text is pasted unquoted into SET
        ' @COTIZACION1P = ..., and T-SQL only accepts a dot there; a comma would be a syntax error
        ' and the whole batch would fail. The value is written only to the COTIZACION1 column of
        ' each MOVIASIENTO header. Posted amounts use each return's own D.COTIZACION1 instead.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate goes through the same two-step conversion and ends up in @COTIZACION2P,
        ' which fills the COTIZACION2 column of every header, both sales and cost.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        ' Same thousands-separator removal as for the first rate; for example '1.234,5' becomes
        ' '1234,5'.
        cotizacion2 = cotizacion2.Replace(".", "")
        ' '1234,5' becomes '1234.5', a valid literal for the NUMERIC(18,5) variable it is assigned
        ' to in either script.
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' sql is cleared here and then filled with one of the two scripts. After its sales entry,
        ' each script builds a cost entry from lines with COSTOPROMEDIO > 0 (in Tipo 1, only
        ' CONTROLASTOCK = 1 products). For each product it computes
        ' COSTOPROMEDIO*CANTIDADDEVUELTA*D.COTIZACION1, rounds it, sums it per account, debits
        ' CUENTAMERCADERIA and credits CUENTACOSTO, numbering detail lines again from 1. Its
        ' MOVIASIENTO header takes the next CODASIENTO and NUMMOVIMIENTO and is inserted only when
        ' the first positive cost row appears (tracked by @AUX). A return or date with no cost
        ' therefore gets no cost entry.
        sql = ""
        ' Tipo 1 posts one sales entry per return, with the cost centre looked up from the branch
        ' or its CODSUCURSALPERTENECE parent. Any other value posts one entry per return date,
        ' covering every pending return of that date. Both modes record posted returns in
        ' MOVIASIENTOMOVI, which every selection excludes, so a committed return is not picked up
        ' again. The per-date mode holds those links in @MOVI until both entries of the date are
        ' written; inserting them earlier would make the remaining queries for that date find no
        ' returns.
        If (Tipo = 1) Then
            ' Tipo 1 script: the STATIC cursor lists each pending return once, and only if its
            ' client, voucher type and every product carry the required accounts. One product
            ' lacking CUENTAMERCADERIA, CUENTACOSTO or CUENTAVENTA skips the whole return. Debits
            ' go to CONFIGURACION.CUENTAEXENTACONTADO for stock-controlled lines and for non-stock
            ' lines with a negative price, and to each CUENTAVENTA for other non-stock lines, plus
            ' IVA to CONPARAMETRO.IVANCVENTAS. A single credit for the debit total goes to the
            ' voucher-type account. When the linked sale has MODALIDADPAGO 1, it goes to the
            ' client account instead, or to CODPLANCUENTA2 or CODPLANCUENTA3 for BANK1 or BANK6
            ' when those are set.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(20),@CODMONEDA NUMERIC(18) " & vbNewLine & _
               " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbNewLine & _
               " DECLARE @CODCLIENTE NUMERIC(18), @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & vbNewLine & _
               " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine & _
               " DECLARE @PORCENTAJEIVA NUMERIC(18,5), @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbNewLine & _
               " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine & _
               " DECLARE @TOTALDEVOLUCION NUMERIC(18,5), @CODASIENTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @COMENTARIOD VARCHAR(300),@COMENTARIOH VARCHAR(300),@COMENTARIOD2 VARCHAR(300),@COMENTARIOH2 VARCHAR(300), @TIPOTRANSACCION VARCHAR(50) " & vbNewLine & _
               " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CODIVA NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbNewLine & _
               " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbNewLine & _
               " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(300) " & vbNewLine & _
               " DECLARE @CONTADOR NUMERIC(18), @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @TIPOASIENTO INT, @TIPOCLIENTE CHAR(5) " & vbNewLine & _
               " DECLARE @CUENTAHABERCONTADO NUMERIC(25), @CODVENTA NUMERIC(18), @CUENTADEVOLUCION NUMERIC(25) " & vbNewLine & _
               " SET @CONTADOR = 0 " & vbNewLine & _
               " SET @EMPRESA = " & codEmpresa & " " & vbNewLine & _
               " SET @USUARIO = " & codUsuario & " " & vbNewLine & _
               " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbNewLine & _
               " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbNewLine & _
               " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine & _
               " SET @COTIZACION2P =  " & cotizacion2 & " " & vbNewLine & _
               " /*DEVOLUCIONES*/ " & vbNewLine & _
               " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbNewLine & _
               " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbNewLine & _
               " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbNewLine & _
               " MAX(D.CODMONEDA) AS CODMONEDA, " & vbNewLine & _
               " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine & _
               " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & vbNewLine & _
               " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbNewLine & _
               " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbNewLine & _
               " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbNewLine & _
               " MAX(T.CODPLANCUENTA) AS CUENTAHABERCONTADO, " & vbNewLine & _
               " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbNewLine & _
               " 0 AS IMPORTEEXENTA, " & vbNewLine & _
               " 0 AS IMPORTEGRAVADA, " & vbNewLine & _
               " 0 AS IMPORTEIVA, " & vbNewLine & _
               " MAX(D.COTIZACION1) AS COTIZACION1, " & vbNewLine & _
               " MAX(D.COTIZACION2) AS COTIZACION2, " & vbNewLine & _
               " RTRIM(MAX(CL.APELLIDO) + ' ' + RTRIM(MAX(CL.NOMBRE))) + ' ; ' + RTRIM(LTRIM(CL.NUMCLIENTE)) AS CLIENTE, " & vbNewLine & _
               " 0 AS TIPOASIENTO, MAX(RTRIM(TC.NUMTIPOCLIENTE)) AS NUMTIPOCLIENTE " & vbNewLine & _
               " FROM DEVOLUCION D " & vbNewLine & _
               " INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " INNER JOIN CLIENTES CL ON D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " INNER JOIN TIPOCLIENTE TC ON TC.CODTIPOCLIENTE = CL.CODTIPOCLIENTE " & vbNewLine & _
               " WHERE D.CODEMPRESA = @EMPRESA AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL  AND P.CUENTACOSTO IS NOT NULL  AND P.CUENTAVENTA IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND (SELECT COUNT(PP.CODPRODUCTO) FROM PRODUCTOS PP INNER JOIN DEVOLUCIONDETALLE DDD ON DDD.CODPRODUCTO = PP.CODPRODUCTO  " & vbNewLine & _
               " WHERE DDD.CODDEVOLUCION = D.CODDEVOLUCION AND (PP.CUENTAMERCADERIA IS NULL OR PP.CUENTACOSTO IS NULL OR PP.CUENTAVENTA IS NULL)) = 0 " & vbNewLine & _
               " " & condicionesDevolucion & " " & vbNewLine & _
               " GROUP BY D.CODDEVOLUCION, CL.NUMCLIENTE " & vbNewLine & _
               " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & vbNewLine & _
               " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
               " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
               " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbNewLine & _
               " SET @CODMODULO = " & CodModulo & " " & vbNewLine & _
               " SET @CUENTADEVOLUCION = (SELECT MAX(CUENTAEXENTACONTADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
               " OPEN CURSORDEVOLUCION " & vbNewLine & _
               " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbNewLine & _
               " @CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, @CUENTAHABERCONTADO,@CUENTAVENTA, " & vbNewLine & _
               " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, @COTIZACION2, @CLIENTE, @TIPOASIENTO, @TIPOCLIENTE " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = " & vbNewLine & _
               " (SELECT CASE WHEN CODSUCURSALPERTENECE IS NULL THEN CODSUCURSAL " & vbNewLine & _
               " ELSE CODSUCURSALPERTENECE END FROM SUCURSAL  WHERE  CODSUCURSAL = @CODSUCURSAL)) " & vbNewLine & _
               " SET @SUMADEBE = 0 " & vbNewLine & _
               " SET @SUMAHABER = 0 " & vbNewLine & _
               " SET @COMENTARIOD = SUBSTRING('Devolución Nº: '+ @NUMDEVOLUCION  + ' - ' + @CLIENTE,1,300) " & vbNewLine & _
               " SET @COMENTARIOH = SUBSTRING('Devolución Nº: '+ @NUMDEVOLUCION  + ' - ' + @CLIENTE,1,300) " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
               " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbNewLine & _
               " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine & _
               " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbNewLine & _
               " SET @CODDETASIENTO = 0 " & vbNewLine & _
               " /*DEBE IMPORTE*/ " & vbNewLine & _
               "    " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbNewLine & _
               " SELECT  @CUENTADEVOLUCION AS CUENTADEBEVENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), 0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PRO " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PRO.CODPRODUCTO  AND (PRO.CONTROLASTOCK = 1 or ((PRO.CONTROLASTOCK = 0 OR PRO.CONTROLASTOCK IS NULL)  AND DDE.PRECIOBRUTO < 0 ))    AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PRO " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PRO.CODPRODUCTO  AND (PRO.CONTROLASTOCK = 1 or ((PRO.CONTROLASTOCK = 0 OR PRO.CONTROLASTOCK IS NULL)  AND DDE.PRECIOBRUTO < 0 ))    AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA  ), 0) AS IMPORTEGRAVADA " & vbNewLine & _
               " FROM DEVOLUCION D " & vbNewLine & _
               " INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " WHERE  D.CODDEVOLUCION = @CODDEVOLUCION AND (P.CONTROLASTOCK = 1 or ((P.CONTROLASTOCK = 0 OR P.CONTROLASTOCK IS NULL)  AND DD.PRECIOBRUTO < 0 )) " & vbNewLine & _
               " GROUP BY D.CODDEVOLUCION " & vbNewLine & _
               " UNION ALL  SELECT  P.CUENTAVENTA AS CUENTADEBEVENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), 0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PRO " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) AND DDE.CODPRODUCTO = PRO.CODPRODUCTO" & vbNewLine & _
               " AND DDE.IVA = 0 AND PRO.CUENTAVENTA = P.CUENTAVENTA  AND (PRO.CONTROLASTOCK = 0 OR PRO.CONTROLASTOCK IS NULL) ), 0) AS IMPORTEEXENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PRO " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) AND DDE.CODPRODUCTO = PRO.CODPRODUCTO " & vbNewLine & _
               " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA AND PRO.CUENTAVENTA = P.CUENTAVENTA   AND (PRO.CONTROLASTOCK = 0 OR PRO.CONTROLASTOCK IS NULL)), 0) AS IMPORTEGRAVADA " & vbNewLine & _
               " FROM DEVOLUCION D " & vbNewLine & _
               " INNER JOIN DEVOLUCIONDETALLE DD ON D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " WHERE  D.CODDEVOLUCION = @CODDEVOLUCION AND (P.CONTROLASTOCK = 0 OR P.CONTROLASTOCK IS NULL)  AND DD.PRECIOBRUTO >=0   " & vbNewLine & _
               " GROUP BY D.CODDEVOLUCION, P.CUENTAVENTA " & vbNewLine & _
               "    " & vbNewLine & _
               "    " & vbNewLine & _
               "    " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               "    " & vbNewLine & _
               "    INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               "    VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbNewLine & _
               "    " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " /*DEBE IVA*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbNewLine & _
               " SELECT (SELECT LTRIM(RTRIM(IVANCVENTAS)) FROM CONPARAMETRO WHERE CODEMPRESA = @EMPRESA) AS CUENTADEBE, " & vbNewLine & _
               " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),0)) AS IMPUESTO " & vbNewLine & _
               " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I " & vbNewLine & _
               " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbNewLine & _
               " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbNewLine & _
               " AND DI.CODDEVOLUCION = @CODDEVOLUCION " & vbNewLine & _
               " GROUP BY DI.CODDEVOLUCION, I.CUENTADEBE " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbNewLine & _
               " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & vbNewLine & _
               " @IMPORTEDEBE, 0) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " /*HABER EXENTA + GRAVADA + IVA*/ " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @IMPORTEHABER = @SUMADEBE " & vbNewLine & _
               " /*    */ " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               " SET @CODVENTA = ISNULL((SELECT CODVENTA FROM DEVOLUCION WHERE CODDEVOLUCION = @CODDEVOLUCION),0) " & vbNewLine & _
               " SET @TIPOTRANSACCION = ISNULL((SELECT MAX(TIPOTRANSACCION) FROM VENTAS WHERE CODVENTA = @CODVENTA), '') /*SE AGREGA EN FECHA 22062022 - MP*/" & vbNewLine & _
               " IF (SELECT MODALIDADPAGO FROM VENTAS WHERE CODVENTA = @CODVENTA) = 1 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " /*SE AGREGA EN FECHA 22062022 - MP PARA QUE ASIGNE A LA CUENTA CORRESPONDIENTE SEGUN LA VENTA*/ " & vbNewLine & _
               " /*-------------------------------------------------------------------------------------------*/" & vbNewLine & _
               " IF @TIPOTRANSACCION = 'BANK1' BEGIN ----and @FECHADEVOLUCION >= '01/01/2019'" & vbTab & " " & vbNewLine & _
               "    SET @CUENTAHABERVENTA = ISNULL((SELECT CODPLANCUENTA2 FROM CLIENTES WHERE CODCLIENTE=@CODCLIENTE), (SELECT CODPLANCUENTA FROM CLIENTES WHERE CODCLIENTE=@CODCLIENTE))" & vbNewLine & _
               " END" & vbNewLine & _
               " IF  @TIPOTRANSACCION = 'BANK6' BEGIN  ----PARA EL BANCO ITAU 11/03/2021 " & vbNewLine & _
               "     SET @CUENTAHABERVENTA = ISNULL((SELECT CODPLANCUENTA3 FROM CLIENTES WHERE CODCLIENTE=@CODCLIENTE)," & vbNewLine & _
               "     (SELECT CODPLANCUENTA FROM CLIENTES WHERE CODCLIENTE=@CODCLIENTE))" & vbNewLine & _
               " END " & vbNewLine & _
               " /*-------------------------------------------------------------------------------------------*/" & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbNewLine & _
               " END " & vbNewLine & _
               " ELSE " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERCONTADO, @COMENTARIOH, 0, @IMPORTEHABER) " & vbNewLine & _
               " END " & vbNewLine & _
               " /*    */ " & vbNewLine & _
               " /*MOVIASIENTOMOVI*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbNewLine & _
               " DECLARE @AUX INT " & vbNewLine & _
               " SET @AUX = 0 " & vbNewLine & _
               " /*ASIENTO DE COSTOS*/ " & vbNewLine & _
               " SET @CODDETASIENTO = 0 " & vbNewLine & _
               " /*DATOS TABLA2*/ " & vbNewLine & _
               " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbNewLine & _
               " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @TABLA2 TABLE( " & vbNewLine & _
               " CODDEVOLUCION NUMERIC(18), " & vbNewLine & _
               " CUENTADEBE NUMERIC(25), " & vbNewLine & _
               " COSTOPROMEDIO NUMERIC(18,5)) " & vbNewLine & _
               " /*DEBE COSTO PARTE 1*/ " & vbNewLine & _
               " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbNewLine & _
               " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbNewLine & _
               " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbNewLine & _
               " AND DD.COSTOPROMEDIO > 0 AND P.CONTROLASTOCK = 1" & vbNewLine & _
               " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbNewLine & _
               " GROUP BY DD.CODPRODUCTO " & vbNewLine & _
               " OPEN CURSORCOSTOPROMEDIO " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " /*TABLA2*/ " & vbNewLine & _
               " IF @COSTOPROMEDIO > 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " IF @AUX = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
               " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
               " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2,TIPO, TIPASIE) " & vbNewLine & _
               " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine & _
               " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO,1) " & vbNewLine & _
               " /*MOVIASIENTOMOVI*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbNewLine & _
               " SET @AUX = 1 " & vbNewLine & _
               " END " & vbNewLine & _
               " INSERT @TABLA2(CODDEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbNewLine & _
               " END " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORCOSTOPROMEDIO " & vbNewLine & _
               " DEALLOCATE CURSORCOSTOPROMEDIO " & vbNewLine & _
               " /*DEBE COSTO PARTE 2*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbNewLine & _
               " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEDEBE " & vbNewLine & _
               " FROM @TABLA2 " & vbNewLine & _
               " WHERE COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND CODDEVOLUCION = @CODDEVOLUCION " & vbNewLine & _
               " GROUP BY CUENTADEBE " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " /*DATOS TABLA3*/ " & vbNewLine & _
               " DECLARE @TABLA3 TABLE( " & vbNewLine & _
               " CODDEVOLUCION NUMERIC(18), " & vbNewLine & _
               " CUENTAHABER NUMERIC(25), " & vbNewLine & _
               " COSTOPROMEDIO NUMERIC(18,5)) " & vbNewLine & _
               " /*HABER COSTO PARTE 1*/ " & vbNewLine & _
               " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbNewLine & _
               " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbNewLine & _
               " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbNewLine & _
               " AND DD.COSTOPROMEDIO > 0 AND P.CONTROLASTOCK = 1 " & vbNewLine & _
               " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbNewLine & _
               " GROUP BY DD.CODPRODUCTO " & vbNewLine & _
               " OPEN CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " /*TABLA3*/ " & vbNewLine & _
               " IF @COSTOPROMEDIO > 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " INSERT @TABLA3(CODDEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbNewLine & _
               " END " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " /*HABER COSTO PARTE 2*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbNewLine & _
               " SUM(ROUND((COSTOPROMEDIO),0)) AS IMPORTEHABER " & vbNewLine & _
               " FROM @TABLA3 " & vbNewLine & _
               " WHERE COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND CODDEVOLUCION = @CODDEVOLUCION " & vbNewLine & _
               " GROUP BY CUENTAHABER " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbNewLine & _
               " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
               " SET @CONTADOR = @CONTADOR  + 1 " & vbNewLine & _
               " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbNewLine & _
               " @CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA,@CUENTAHABERCONTADO,@CUENTAVENTA, " & vbNewLine & _
               " @IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, @COTIZACION2, @CLIENTE, @TIPOASIENTO, @TIPOCLIENTE " & vbNewLine & _
               " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORDEVOLUCION " & vbNewLine & _
               " DEALLOCATE CURSORDEVOLUCION " & vbNewLine & _
               " SELECT @CONTADOR AS CONTADOR "
        Else
            ' Per-date script: the cursor yields one row per FECHADEVOLUCION of pending returns.
            ' Each inner query repeats those filters plus D.FECHADEVOLUCION = @FECHADEVOLUCION and
            ' condicionesSuc, with condicionesSucursal inside the amount subqueries. Debits are
            ' grouped by voucher-type account, plus IVA to IVANCVENTAS, and credits are grouped by
            ' client account. Debits round per line while credits round the summed exempt and
            ' taxed parts, so the totals can differ. With debits of 199 against credits of 198, 1
            ' is added to the last credit line (@ULTHABER); the reverse case adds to @ULTDEBE. The
            ' cost entry is balanced the same way. Every header uses the CodCentroCosto argument.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18), @CODDEV NUMERIC(18), @CODASI NUMERIC(18) " & vbNewLine & _
               " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbNewLine & _
               " DECLARE @CODCLIENTE NUMERIC(18), @CODCOMPROBANTE NUMERIC(18),@FECHADEVOLUCION DATETIME " & vbNewLine & _
               " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine & _
               " DECLARE @PORCENTAJEIVA NUMERIC(18,5), @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbNewLine & _
               " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine & _
               " DECLARE @TOTALDEVOLUCION NUMERIC(18,5), @CODASIENTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @COMENTARIOD VARCHAR(300),@COMENTARIOH VARCHAR(300),@COMENTARIOD2 VARCHAR(300),@COMENTARIOH2 VARCHAR(300) " & vbNewLine & _
               " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CODIVA NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbNewLine & _
               " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbNewLine & _
               " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbNewLine & _
               " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbNewLine & _
               " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @CONTADOR NUMERIC(18), @ULTDEBE INT, @ULTHABER INT, @ULTDEBECOSTO INT, @ULTHABERCOSTO INT " & vbNewLine & _
               " DECLARE @DIFERENCIA NUMERIC(18,5), @DIFERENCIACOSTO NUMERIC(18,5), @SUMADEBECOSTO NUMERIC(18,5), @SUMAHABERCOSTO NUMERIC(18,5) " & vbNewLine & _
               " SET @CONTADOR = 0 " & vbNewLine & _
               " SET @EMPRESA =  " & codEmpresa & " " & vbNewLine & _
               " SET @USUARIO =   " & codUsuario & " " & vbNewLine & _
               " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine & _
               " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbNewLine & _
               " SET @COTIZACION1P =  " & cotizacion1 & " " & vbNewLine & _
               " SET @COTIZACION2P =  " & cotizacion2 & " " & vbNewLine & _
               " /*DEVOLUCIONES*/ " & vbNewLine & _
               " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbNewLine & _
               " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbNewLine & _
               " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbNewLine & _
               " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine & _
               " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbNewLine & _
               " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbNewLine & _
               " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbNewLine & _
               " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbNewLine & _
               " 0 AS IMPORTEEXENTA, " & vbNewLine & _
               " 0 AS IMPORTEGRAVADA, " & vbNewLine & _
               " 0 AS IMPORTEIVA " & vbNewLine & _
               " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbNewLine & _
               " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " " & condicionesDevolucion & " " & vbNewLine & _
               " GROUP BY D.FECHADEVOLUCION " & vbNewLine & _
               " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & vbNewLine & _
               " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
               " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
               " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbNewLine & _
               " SET @CODMODULO = " & CodModulo & " " & vbNewLine & _
               " OPEN CURSORDEVOLUCION " & vbNewLine & _
               " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODSUCURSAL, @FECHADEVOLUCION, " & vbNewLine & _
               " @CUENTAHABERVENTA, @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine & _
               " SET @DIFERENCIA = 0 " & vbNewLine & _
               " SET @DIFERENCIACOSTO = 0 " & vbNewLine & _
               " SET @SUMADEBE = 0 " & vbNewLine & _
               " SET @SUMAHABER = 0 " & vbNewLine & _
               " SET @SUMADEBECOSTO = 0 " & vbNewLine & _
               " SET @SUMAHABERCOSTO = 0 " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
               " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine & _
               " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine & _
               " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbNewLine & _
               " SET @CODDETASIENTO = 0 " & vbNewLine & _
               " /*DEBE IMPORTE*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbNewLine & _
               " SELECT  T.CODPLANCUENTA AS CUENTADEBEVENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), 0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbNewLine & _
               " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbNewLine & _
               " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbNewLine & _
               " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbNewLine & _
               " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbNewLine & _
               " AND DE.CODEMPRESA = @EMPRESA  AND DE.ESTADO = 0 " & vbNewLine & _
               " AND CLL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND TT.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbNewLine & _
               " " & condicionesSucursal & " " & vbNewLine & _
               " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),0)) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbNewLine & _
               " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbNewLine & _
               " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbNewLine & _
               " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbNewLine & _
               " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbNewLine & _
               " AND DE.CODEMPRESA = @EMPRESA  AND DE.ESTADO = 0 " & vbNewLine & _
               " AND CLL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND TT.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbNewLine & _
               " " & condicionesSucursal & " " & vbNewLine & _
               " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbNewLine & _
               " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P,  TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.FECHADEVOLUCION, T.CODPLANCUENTA " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbNewLine & _
               " SET @COMENTARIOD = 'Devolucines del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @ULTDEBE = @CODDETASIENTO " & vbNewLine & _
               " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbNewLine & _
               " /*DEBE IVA*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbNewLine & _
               " SELECT (SELECT LTRIM(RTRIM(IVANCVENTAS)) FROM CONPARAMETRO WHERE CODEMPRESA = @EMPRESA) AS CUENTADEBE, " & vbNewLine & _
               " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),0)) AS IMPUESTO " & vbNewLine & _
               " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I, TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbNewLine & _
               " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbNewLine & _
               " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbNewLine & _
               " AND DI.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND DI.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND DI.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND DI.CODEMPRESA = @EMPRESA  AND DI.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DI.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND DI.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY DI.FECHADEVOLUCION, CUENTADEBE " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @COMENTARIOD = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbNewLine & _
               " SET @ULTDEBE = @CODDETASIENTO " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbNewLine & _
               " /*HABER EXENTA + GRAVADA*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETHABER CURSOR  FOR " & vbNewLine & _
               " SELECT  CL.CODPLANCUENTA AS CUENTAHABERVENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbNewLine & _
               " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbNewLine & _
               " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbNewLine & _
               " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbNewLine & _
               " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbNewLine & _
               " AND DE.CODEMPRESA = @EMPRESA  AND DE.ESTADO = 0 " & vbNewLine & _
               " AND CLL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND TT.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbNewLine & _
               " " & condicionesSucursal & " " & vbNewLine & _
               " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbNewLine & _
               " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbNewLine & _
               " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbNewLine & _
               " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbNewLine & _
               " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbNewLine & _
               " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & vbNewLine & _
               " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbNewLine & _
               " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbNewLine & _
               " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbNewLine & _
               " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbNewLine & _
               " AND DE.CODEMPRESA = @EMPRESA  AND DE.ESTADO = 0 " & vbNewLine & _
               " AND CLL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND TT.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND PP.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbNewLine & _
               " " & condicionesSucursal & " " & vbNewLine & _
               " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbNewLine & _
               " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.FECHADEVOLUCION, CL.CODPLANCUENTA " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETHABER " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @COMENTARIOH = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @IMPORTEHABER = ROUND(@IMPORTEEXENTA,0) + ROUND(@IMPORTEGRAVADA,0) " & vbNewLine & _
               " SET @SUMAHABER = @SUMAHABER + @IMPORTEHABER " & vbNewLine & _
               " SET @ULTHABER = @CODDETASIENTO " & vbNewLine & _
               " /*MOVIASIENTODET*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETHABER " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETHABER " & vbNewLine & _
               " IF @SUMADEBE > @SUMAHABER " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbNewLine & _
               " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine & _
               " WHERE CODDETASIENTO = @ULTHABER AND CODASIENTO = @CODASIENTO " & vbNewLine & _
               " END " & vbNewLine & _
               " IF @SUMAHABER > @SUMADEBE " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbNewLine & _
               " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine & _
               " WHERE CODDETASIENTO = @ULTDEBE AND CODASIENTO = @CODASIENTO " & vbNewLine & _
               " END " & vbNewLine & _
               " DECLARE @MOVI TABLE(CODDEVOLUCION NUMERIC(18), CODASIENTO NUMERIC(18)) " & vbNewLine & _
               " DELETE FROM @MOVI " & vbNewLine & _
               " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbNewLine & _
               " INSERT INTO @MOVI " & vbNewLine & _
               " SELECT D.CODDEVOLUCION, @CODASIENTO " & vbNewLine & _
               " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbNewLine & _
               " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbNewLine & _
               " ORDER BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbNewLine & _
               " DECLARE @AUX INT " & vbNewLine & _
               " SET @AUX = 0 " & vbNewLine & _
               " /*ASIENTO DE COSTOS*/ " & vbNewLine & _
               " SET @CODDETASIENTO = 0 " & vbNewLine & _
               " /*DATOS TABLA2*/ " & vbNewLine & _
               " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbNewLine & _
               " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbNewLine & _
               " DECLARE @TABLA2 TABLE( " & vbNewLine & _
               " CODDEVOLUCION NUMERIC(18), " & vbNewLine & _
               " FECHADEVOLUCION DATETIME, " & vbNewLine & _
               " CUENTADEBE NUMERIC(25), " & vbNewLine & _
               " COSTOPROMEDIO NUMERIC(18,5)) " & vbNewLine & _
               " /*DEBE COSTO PARTE 1*/ " & vbNewLine & _
               " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbNewLine & _
               " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbNewLine & _
               " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND DD.COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbNewLine & _
               " OPEN CURSORCOSTOPROMEDIO " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " /*TABLA2*/ " & vbNewLine & _
               " IF @COSTOPROMEDIO > 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " IF @AUX = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
               " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
               " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine & _
               " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine & _
               " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbNewLine & _
               " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbNewLine & _
               " INSERT INTO @MOVI SELECT D.CODDEVOLUCION, @CODASIENTO " & vbNewLine & _
               " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbNewLine & _
               " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbNewLine & _
               " ORDER BY D.NUMDEVOLUCION " & vbNewLine & _
               " SET @AUX = 1 " & vbNewLine & _
               " END " & vbNewLine & _
               " INSERT @TABLA2(CODDEVOLUCION, FECHADEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbNewLine & _
               " END " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORCOSTOPROMEDIO " & vbNewLine & _
               " DEALLOCATE CURSORCOSTOPROMEDIO " & vbNewLine & _
               " /*DEBE COSTO PARTE 2*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbNewLine & _
               " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEDEBE " & vbNewLine & _
               " FROM @TABLA2 " & vbNewLine & _
               " WHERE COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " GROUP BY CUENTADEBE " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @COMENTARIOD = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @ULTDEBECOSTO = @CODDETASIENTO " & vbNewLine & _
               " SET @SUMADEBECOSTO = @SUMADEBECOSTO + @IMPORTEDEBE " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbNewLine & _
               " /*DATOS TABLA3*/ " & vbNewLine & _
               " DECLARE @TABLA3 TABLE( " & vbNewLine & _
               " CODDEVOLUCION NUMERIC(18), " & vbNewLine & _
               " FECHADEVOLUCION DATETIME, " & vbNewLine & _
               " CUENTAHABER NUMERIC(25), " & vbNewLine & _
               " COSTOPROMEDIO NUMERIC(18,5)) " & vbNewLine & _
               " /*HABER COSTO PARTE 1*/ " & vbNewLine & _
               " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbNewLine & _
               " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbNewLine & _
               " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbNewLine & _
               " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine & _
               " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
               " AND DD.COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND D.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
               " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
               " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbNewLine & _
               " AND D.CODEMPRESA = @EMPRESA  AND D.ESTADO = 0 " & vbNewLine & _
               " AND CL.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND T.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbNewLine & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbNewLine & _
               " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbNewLine & _
               " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbNewLine & _
               " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " " & condicionesSuc & " " & vbNewLine & _
               " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbNewLine & _
               " OPEN CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " /*TABLA3*/ " & vbNewLine & _
               " IF @COSTOPROMEDIO > 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " INSERT @TABLA3(CODDEVOLUCION, FECHADEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbNewLine & _
               " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbNewLine & _
               " END " & vbNewLine & _
               " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbNewLine & _
               " /*HABER COSTO PARTE 2*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbNewLine & _
               " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbNewLine & _
               " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEHABER " & vbNewLine & _
               " FROM @TABLA3 " & vbNewLine & _
               " WHERE COSTOPROMEDIO > 0 " & vbNewLine & _
               " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbNewLine & _
               " GROUP BY CUENTAHABER " & vbNewLine & _
               " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @COMENTARIOH = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbNewLine & _
               " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
               " SET @ULTHABERCOSTO = @CODDETASIENTO " & vbNewLine & _
               " SET @SUMAHABERCOSTO = @SUMAHABERCOSTO + @IMPORTEHABER " & vbNewLine & _
               " /*MOVIASIENTO*/ " & vbNewLine & _
               " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
               " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbNewLine & _
               " IF @SUMADEBECOSTO > @SUMAHABERCOSTO " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @DIFERENCIACOSTO = @SUMADEBECOSTO - @SUMAHABERCOSTO " & vbNewLine & _
               " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIACOSTO " & vbNewLine & _
               " WHERE CODDETASIENTO = @ULTHABERCOSTO AND CODASIENTO = @CODASIENTO " & vbNewLine & _
               " END " & vbNewLine & _
               " IF @SUMAHABERCOSTO > @SUMADEBECOSTO " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " SET @DIFERENCIACOSTO = @SUMAHABERCOSTO - @SUMADEBECOSTO " & vbNewLine & _
               " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIACOSTO " & vbNewLine & _
               " WHERE CODDETASIENTO = @ULTDEBECOSTO AND CODASIENTO = @CODASIENTO " & vbNewLine & _
               " END " & vbNewLine & _
               " /*MOVIASIENTOMOVI*/ " & vbNewLine & _
               " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbNewLine & _
               " SELECT CODDEVOLUCION, CODASIENTO FROM @MOVI " & vbNewLine & _
               " OPEN CURSORMOVIASIENTOMOVI " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbNewLine & _
               " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
               " BEGIN " & vbNewLine & _
               " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbNewLine & _
               " VALUES(@CODDEV, @CODASI) " & vbNewLine & _
               " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORMOVIASIENTOMOVI " & vbNewLine & _
               " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbNewLine & _
               " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
               " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODSUCURSAL, @FECHADEVOLUCION, " & vbNewLine & _
               " @CUENTAHABERVENTA, @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA " & vbNewLine & _
               " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
               " END " & vbNewLine & _
               " CLOSE CURSORDEVOLUCION " & vbNewLine & _
               " DEALLOCATE CURSORDEVOLUCION " & vbNewLine & _
               " SELECT @CONTADOR AS CONTADOR "
        End If
        ' Everything from creating the database helper through commit runs under this Try. An
        ' exception at any of these steps ends in the error message return, and the Finally closes
        ' the connection on both paths.
        Try
            ' ser holds the BD.ABD helper. The same instance opens the connection here and closes
            ' it in the Finally.
            ser = New BD.ABD
            ' This new SqlConnection is replaced on the next line by the connection that Abrir
            ' returns.
            cnn = New SqlConnection
            ' BeginTransaction on the next line requires an open connection, so this code depends
            ' on Abrir returning the connection already opened.
            cnn = ser.Abrir
            ' Snapshot isolation gives the batch a consistent view of committed data plus its own
            ' writes, and it requires the database to allow snapshot isolation; otherwise the
            ' batch fails and the Catch rolls back. Numbering starts from MAX(CODASIENTO)+1 and
            ' MAX(NUMMOVIMIENTO)+1, read inside this transaction. With a MAX of 500, the first
            ' sales entry is 501, its cost entry is 502 if there is one, and the next return or
            ' date starts at 503 (or 502 when there was no cost entry). The name passed here is
            ' the one Rollback uses below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionDevolucion")
            ' cmd is declared outside this method and reused. It is pointed at this call's
            ' connection before running.
            cmd.Connection = cnn
            ' SqlClient refuses to execute a command on a connection with a pending local
            ' transaction unless the command carries that transaction.
            cmd.Transaction = myTrans
            ' Every posted sales amount is built per detail line as
            ' PRECIOBRUTO*CANTIDADDEVUELTA*D.COTIZACION1 minus DESC percent. Taxed lines are
            ' divided by I.COHEFICIENTE for the net part, and that net is multiplied by IVA/100
            ' for the tax. Example: price 110, quantity 2, rate 1 and DESC 10 give 220-22 = 198.
            ' With COHEFICIENTE 1.1 and IVA 10, the net is 180 and the tax 18, so the debits total
            ' 198. In Tipo 1 the single credit is that 198; in the per-date mode the client credit
            ' uses the undivided 198 directly.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 allows about 83 hours. The batch
            ' walks cursors row by row over every pending return or date, and a timeout would
            ' cancel it partway. The outer Catch would then roll back, leaving no partial entries
            ' behind.
            cmd.CommandTimeout = 300000
            ' ExecuteReader runs the whole batch on the server. The main cursors are STATIC, so
            ' MOVIASIENTOMOVI rows inserted during the loop do not change which returns or dates
            ' they still fetch. Inner cursors are declared and deallocated on every pass because a
            ' cursor name cannot be declared again while it still exists. Table variables declared
            ' inside the loop are not emptied on later passes. That is why the cost sums filter
            ' @TABLA2 and @TABLA3 by CODDEVOLUCION or FECHADEVOLUCION, and why @MOVI is cleared
            ' with DELETE.
            dr = cmd.ExecuteReader
            ' The message returned on success. Every branch of the count check below assigns it
            ' before Commit.
            Dim flag As String = ""
            ' This inner Try guards only the reading of the counter, so its Finally closes the
            ' reader even when reading fails.
            Try
                ' The reader's first result set is the final SELECT @CONTADOR, because no earlier
                ' statement in either script returns rows (the SETs, FETCH INTO and table-variable
                ' inserts produce none). Read moves to its single row. If Read returned False, the
                ' next line would throw and be handled by the Catch below.
                dr.Read()
                ' The NUMERIC(18) value is converted implicitly to Long. It counts sales entries,
                ' one per return in Tipo 1 and one per date otherwise; cost entries are not
                ' counted.
                cont = dr("CONTADOR")
            Catch ex As Exception
                ' Shows the full exception text before rethrowing. The outer Catch shows it again
                ' and rolls back, so a failure while reading produces two message boxes.
                MsgBox(ex.ToString)
                ' Throw without an argument keeps the original stack trace. The reader is closed
                ' by the Finally first, and then control passes to the outer Catch.
                Throw
            Finally
                ' The reader must be closed before Commit, because SqlClient will not run the
                ' commit while a DataReader is still open on the connection. The Finally ensures
                ' this on the success path as well as the failure path.
                dr.Close()
            End Try
            ' Zero means no return passed the filters, so nothing was inserted; the empty
            ' transaction is still committed. In Tipo 1 this also happens when every candidate
            ' return has at least one product without the three accounts.
            If cont = 0 Then
                flag = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is declared outside this method. It only decides whether the
                ' count appears in the message; it does not change what the batch posted.
                If detalleDevolucion = True Then
                    ' In the per-date mode the count is of dates. For example, three returns on a
                    ' single date give 'Se han Integrado 1 Comprobantes...'.
                    flag = "Se han Integrado " & cont & " Comprobantes..."
                Else
                    ' The count is left out of this message. The entries are already written by
                    ' the batch and are committed just below.
                    flag = "Registros Generados..."
                End If
            End If
            ' Commit runs only after the counter has been read and the reader closed. Until then
            ' none of the headers, detail lines or MOVIASIENTOMOVI links are committed, so a
            ' failure before this line leaves the accounting tables as they were once the rollback
            ' runs.
            myTrans.Commit()
            Return flag
        Catch ex As Exception
            ' Any failure lands here, whether it comes from opening the connection, running the
            ' batch, reading the counter or committing. The user sees the exception text before
            ' the rollback is attempted.
            MsgBox(ex.ToString)
            ' The rollback is wrapped on its own because it can fail too, for instance when the
            ' failure came before BeginTransaction on this call or when the server has already
            ' ended the transaction.
            Try
                ' Rolling back by the name given to BeginTransaction undoes every header, detail
                ' line and link the batch wrote, so those returns stay pending and are picked up
                ' by the next run.
                myTrans.Rollback("IntegracionDevolucion")
            Catch ex2 As Exception
                ' The caller gets the same message whether or not the transaction still has a
                ' connection. This branch returns it directly; otherwise execution falls through
                ' to the Return after this inner Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            End Try
            ' The same text is returned for every kind of failure, so the exception details appear
            ' only in the message box shown above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after each Return above, on both the commit path and the rollback path, handing
            ' the connection from Abrir back to the same ser helper for closing.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
