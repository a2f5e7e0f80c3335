Imports System.Data.SqlClient
Imports BD
Imports Funcion.Funcion
Imports Funcion.MetodoGeneral
Imports GarnoVio
Imports SentAuditoria
Imports SentLibroCompra
Imports SentParametros

Namespace WelriTix
    Partial Public Class IntegracionContable

        ''' <summary>
        ''' Posts pending sales returns as journal entries by building one T-SQL batch as text and
        ''' running it in a single transaction, then returns a message for the user. Each group gets
        ''' a sales entry. When a returned line has a positive COSTOPROMEDIO, the group also gets a
        ''' cost entry that debits merchandise accounts and credits cost accounts; the amount is
        ''' average cost times returned quantity times the return's rate, rounded per product and
        ''' summed per account. condicionesDevolucion and condicionesSuc are pasted verbatim into
        ''' WHERE clauses, so each must be empty or start with AND.
        ''' </summary>
        Public Function DevolucionesDeVentas(ByVal codEmpresa As Int64, ByVal codUsuario As Int64, ByVal CodModulo As Int64, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Int64, ByVal CodSucursal As Int64, ByVal CodCentroCosto As Int64, ByVal condicionesDevolucion As String, ByVal condicionesSuc As String, ByVal condicionesSucursal As String, ByVal Tipo As Byte) As String
            ' Receives the @CONTADOR value the batch selects at its end. In the Tipo 1 branch it
            ' is the number of returns posted; in the other branch it is the number of distinct
            ' return dates posted. Zero means the main cursor found nothing pending.
            Dim contador As Int64
            ' dt is used only for the rate lookup; after the two rate values are taken from it,
            ' nothing below reads it again.
            dt = New DataTable
            ' Passes the current date as a culture-formatted short date string and uses only the
            ' first row of the result. If the table comes back empty, Rows(0) throws here. That
            ' happens before the Try further down, so the exception goes straight to the caller
            ' instead of becoming the error message string. These current rates, not each return's
            ' own COTIZACION1, are what every entry header created by the batch stores.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' Cotizacion1venta is handled as text from here on because it is spliced into the SQL
            ' as the numeric literal assigned to @COTIZACION1P.
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' Removes the dot used as a thousands separator before the comma is turned into a
            ' decimal point; in the opposite order the new decimal point would be stripped too.
            ' Example: "1.234,50" becomes "1234,50" here and "1234.50" on the next line, which
            ' T-SQL accepts as a NUMERIC(18,5) literal.
            cotizacion1 = cotizacion1.Replace(".", "")
            ' After this step the value uses a dot as its decimal separator, which is the only
            ' form a T-SQL numeric literal accepts, whatever the client culture is.
            cotizacion1 = cotizacion1.Replace(",", ".")
            ' The second selling rate goes through the same two replacements and becomes
            ' @COTIZACION2P, which is written to the COTIZACION2 column of every MOVIASIENTO
            ' header the batch inserts.
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            ' Both batches read @CODASIENTO and @NUMMOVIMIENTO once as MAX+1 over MOVIASIENTO and
            ' then advance them in memory. A cost entry takes the next pair, and each group adds
            ' one more to both. Example: starting at 101 and N, a group with cost uses 101/N and
            ' 102/N+1, and the next group starts at 103/N+2; without cost, the next starts at
            ' 102/N+1. Table variables keep rows from earlier loop passes despite being declared
            ' inside the loop, so their readers filter by the current group, and @MOVI is emptied
            ' each pass.
            sql = ""
            ' Tipo 1 posts each pending return on its own; any other value, including 0, takes the
            ' date-grouped branch. A return is pending while it has no MOVIASIENTOMOVI row, its
            ' client and voucher type have plan accounts, and at least one of its products has
            ' merchandise and cost accounts. Writing the link is what makes a return drop out of
            ' later runs. The grouped batch therefore writes all links of a date only at the end
            ' of that date's pass, because every query in the pass also requires the link to be
            ' absent.
            If Tipo = 1 Then
                ' For each return, debit lines go to each product sales account. The amount is the
                ' exempt net plus the taxable net divided by COHEFICIENTE, each detail rounded to
                ' units. VAT debits follow, for that base times the IVA percent, and then one
                ' credit for the debit total. Example: price 100, quantity 2, rate 1 and discount
                ' 10 give 180; with COHEFICIENTE 1.1 and IVA 10, the debits are 164 and 16 and the
                ' credit is 180. The credit goes to the client account, unless the linked sale has
                ' a modalidadpago other than 1, in which case it goes to that sale's voucher-type
                ' account.
                sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf _
                & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf _
                & " DECLARE @CODCLIENTE NUMERIC(18), @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & vbCrLf _
                & " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbCrLf _
                & " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf _
                & " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf _
                & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf _
                & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf _
                & " DECLARE @PORCENTAJEIVA NUMERIC(18,5), @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf _
                & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf _
                & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf _
                & " DECLARE @TOTALDEVOLUCION NUMERIC(18,5), @CODASIENTO NUMERIC(18) " & vbCrLf _
                & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & vbCrLf _
                & " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CODIVA NUMERIC(18) " & vbCrLf _
                & " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbCrLf _
                & " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbCrLf _
                & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf _
                & " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbCrLf _
                & " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(80) " & vbCrLf _
                & " DECLARE @CONTADOR NUMERIC(18), @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5) " & vbCrLf _
                & " SET @CONTADOR = 0 " & vbCrLf _
                & " SET @EMPRESA =   " & codEmpresa & " " & vbCrLf _
                & " SET @USUARIO =   " & codUsuario & "  " & vbCrLf _
                & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf _
                & " SET @MONEDAPRINCIPAL =    " & codMonedaPrincipal _
                & " SET @COTIZACION1P =      " & cotizacion1 & " " & vbCrLf _
                & " SET @COTIZACION2P =    " & cotizacion2 & " " & vbCrLf _
                & " /*DEVOLUCIONES*/ " & vbCrLf _
                & " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbCrLf _
                & " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbCrLf _
                & " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbCrLf _
                & " MAX(D.CODMONEDA) AS CODMONEDA, " & vbCrLf _
                & " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf _
                & " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & vbCrLf _
                & " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf _
                & " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbCrLf _
                & " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbCrLf _
                & " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbCrLf _
                & " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbCrLf _
                & " 0 AS IMPORTEEXENTA, " & vbCrLf _
                & " 0 AS IMPORTEGRAVADA, " & vbCrLf _
                & " 0 AS IMPORTEIVA, " & vbCrLf _
                & " MAX(D.COTIZACION1) AS COTIZACION1, " & vbCrLf _
                & " MAX(D.COTIZACION2) AS COTIZACION2, " & vbCrLf _
                & " RTRIM(MAX(CL.APELLIDO) + ' ' + RTRIM(MAX(CL.NOMBRE))) AS CLIENTE " & vbCrLf _
                & " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf _
                & " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                & " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                & " " & condicionesDevolucion & " " & vbCrLf _
                & " GROUP BY D.CODDEVOLUCION " & vbCrLf _
                & " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & vbCrLf _
                & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
                & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
                & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf _
                & " SET @CODMODULO = " & CodModulo & " " & vbCrLf _
                & " OPEN CURSORDEVOLUCION " & vbCrLf _
                & " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf _
                & " @CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf _
                & " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, @COTIZACION2, @CLIENTE " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @SUMADEBE = 0 " & vbCrLf _
                & " SET @SUMAHABER = 0 " & vbCrLf _
                & " SET @COMENTARIOD = 'Devoluci" + "ó" + "n N" + "º" + ": '+ @NUMDEVOLUCION  + ' - ' + @CLIENTE " & vbCrLf _
                & " SET @COMENTARIOH = 'Devoluci" + "ó" + "n N" + "º" + ": '+ @NUMDEVOLUCION  + ' - ' + @CLIENTE " & vbCrLf _
                & " /*MOVIASIENTO*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf _
                & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf _
                & " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf _
                & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf _
                & " SET @CODDETASIENTO = 0 " & vbCrLf _
                & " /*DEBE IMPORTE*/ " & vbCrLf _
                & " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbCrLf _
                & " SELECT  P.CUENTAVENTA AS CUENTADEBEVENTA, " & vbCrLf _
                & " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), 0)) " & vbCrLf _
                & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PR " & vbCrLf _
                & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                & " AND PR.CODPRODUCTO = DDE.CODPRODUCTO " & vbCrLf _
                & " AND DE.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf _
                & " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf _
                & " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),0)) " & vbCrLf _
                & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PR      " & vbCrLf _
                & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION   " & vbCrLf _
                & " AND PR.CODPRODUCTO = DDE.CODPRODUCTO   " & vbCrLf _
                & " AND DE.CODDEVOLUCION = @CODDEVOLUCION    " & vbCrLf _
                & " AND PR.CUENTAVENTA = P.CUENTAVENTA    " & vbCrLf _
                & " and i.CODIVA = pr.codiva   " & vbCrLf _
                & " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf _
                & " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P,  TIPOCOMPROBANTE T " & vbCrLf _
                & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                & " AND D.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY D.CODDEVOLUCION, P.CUENTAVENTA " & vbCrLf _
                & " OPEN CURSORMOVIASIENTODETDEBE " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf _
                & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                & " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbCrLf _
                & " /*MOVIASIENTODET*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORMOVIASIENTODETDEBE " & vbCrLf _
                & " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbCrLf _
                & " /*DEBE IVA*/ " & vbCrLf _
                & " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbCrLf _
                & " SELECT MAX(I.CUENTADEBE) AS CUENTADEBE, " & vbCrLf _
                & " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),0)) AS IMPUESTO " & vbCrLf _
                & " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I " & vbCrLf _
                & " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbCrLf _
                & " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                & " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf _
                & " AND DI.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY DI.CODDEVOLUCION, I.CUENTADEBE " & vbCrLf _
                & " OPEN CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                & " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbCrLf _
                & " /*MOVIASIENTODET*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf _
                & " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & vbCrLf _
                & " @IMPORTEDEBE, 0) " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                & " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                & " /*HABER EXENTA + GRAVADA + IVA*/ " & vbCrLf _
                & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                & " SET @IMPORTEHABER = @SUMADEBE " & vbCrLf _
                & " DECLARE @contado INT " & vbCrLf _
                & " SET @contado = isnull((select isnull(modalidadpago,1) from ventas v inner join devolucion d on d.codventa = v.codventa and d.coddevolucion = @coddevolucion ), 1) " & vbCrLf _
                & " if @contado = 1 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & "   /*MOVIASIENTODET*/ " & vbCrLf _
                & "   INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & "   VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf _
                & " END " & vbCrLf _
                & " ELSE " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & "   SET @CUENTAHABERVENTA = (select isnull(T.CODPLANCUENTA, @CUENTAHABERVENTA) from ventas v " & vbCrLf _
                & "   inner join devolucion d on d.codventa = v.codventa " & vbCrLf _
                & "   inner join tipocomprobante t on t.codcomprobante = v.codcomprobante " & vbCrLf _
                & "   where d.coddevolucion = @coddevolucion ) " & vbCrLf _
                & "   /*MOVIASIENTODET*/ " & vbCrLf _
                & "   INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & "   VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf _
                & " END " & vbCrLf _
                & " /*MOVIASIENTOMOVI*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf _
                & " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbCrLf _
                & " DECLARE @AUX INT " & vbCrLf _
                & " SET @AUX = 0 " & vbCrLf _
                & " /*ASIENTO DE COSTOS*/ " & vbCrLf _
                & " SET @CODDETASIENTO = 0 " & vbCrLf _
                & " /*DATOS TABLA2*/ " & vbCrLf _
                & " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbCrLf _
                & " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbCrLf _
                & " DECLARE @TABLA2 TABLE( " & vbCrLf _
                & " CODDEVOLUCION NUMERIC(18), " & vbCrLf _
                & " CUENTADEBE NUMERIC(25), " & vbCrLf _
                & " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf _
                & " /*DEBE COSTO PARTE 1*/ " & vbCrLf _
                & " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbCrLf _
                & " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf _
                & " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf _
                & " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbCrLf _
                & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                & " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbCrLf _
                & " AND DD.COSTOPROMEDIO > 0 " & vbCrLf _
                & " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY DD.CODPRODUCTO " & vbCrLf _
                & " OPEN CURSORCOSTOPROMEDIO " & vbCrLf _
                & " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " /*TABLA2*/ " & vbCrLf _
                & " IF @COSTOPROMEDIO > 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " IF @AUX = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf _
                & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf _
                & " /*MOVIASIENTO*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf _
                & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf _
                & " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf _
                & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf _
                & " /*MOVIASIENTOMOVI*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf _
                & " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbCrLf _
                & " SET @AUX = 1 " & vbCrLf _
                & " END " & vbCrLf _
                & " INSERT @TABLA2(CODDEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbCrLf _
                & " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf _
                & " END " & vbCrLf _
                & " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORCOSTOPROMEDIO " & vbCrLf _
                & " DEALLOCATE CURSORCOSTOPROMEDIO " & vbCrLf _
                & " /*DEBE COSTO PARTE 2*/ " & vbCrLf _
                & " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbCrLf _
                & " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbCrLf _
                & " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEDEBE " & vbCrLf _
                & " FROM @TABLA2 " & vbCrLf _
                & " WHERE COSTOPROMEDIO > 0 " & vbCrLf _
                & " AND CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY CUENTADEBE " & vbCrLf _
                & " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                & " /*MOVIASIENTO*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                & " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                & " /*DATOS TABLA3*/ " & vbCrLf _
                & " DECLARE @TABLA3 TABLE( " & vbCrLf _
                & " CODDEVOLUCION NUMERIC(18), " & vbCrLf _
                & " CUENTAHABER NUMERIC(25), " & vbCrLf _
                & " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf _
                & " /*HABER COSTO PARTE 1*/ " & vbCrLf _
                & " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbCrLf _
                & " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbCrLf _
                & " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf _
                & " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbCrLf _
                & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                & " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbCrLf _
                & " AND DD.COSTOPROMEDIO > 0 " & vbCrLf _
                & " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY DD.CODPRODUCTO " & vbCrLf _
                & " OPEN CURSORCOSTOPROMEDIOH " & vbCrLf _
                & " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " /*TABLA3*/ " & vbCrLf _
                & " IF @COSTOPROMEDIO > 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " INSERT @TABLA3(CODDEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbCrLf _
                & " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf _
                & " END " & vbCrLf _
                & " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORCOSTOPROMEDIOH " & vbCrLf _
                & " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbCrLf _
                & " /*HABER COSTO PARTE 2*/ " & vbCrLf _
                & " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbCrLf _
                & " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbCrLf _
                & " SUM(ROUND((COSTOPROMEDIO),0)) AS IMPORTEHABER " & vbCrLf _
                & " FROM @TABLA3 " & vbCrLf _
                & " WHERE COSTOPROMEDIO > 0 " & vbCrLf _
                & " AND CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf _
                & " GROUP BY CUENTAHABER " & vbCrLf _
                & " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf _
                & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                & " BEGIN " & vbCrLf _
                & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                & " /*MOVIASIENTO*/ " & vbCrLf _
                & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf _
                & " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                & " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf _
                & " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                & " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf _
                & " SET @CONTADOR = @CONTADOR  + 1 " & vbCrLf _
                & " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf _
                & " @CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf _
                & " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, @COTIZACION2, @CLIENTE " & vbCrLf _
                & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf _
                & " END " & vbCrLf _
                & " CLOSE CURSORDEVOLUCION " & vbCrLf _
                & " DEALLOCATE CURSORDEVOLUCION " & vbCrLf _
                & " SELECT @CONTADOR AS CONTADOR "

            Else
                ' This batch fetches one row per return date, so @CONTADOR counts dates. Debits
                ' add up all of the date's pending returns per sales and VAT account. Credits use
                ' the net before dividing by COHEFICIENTE; they go to the client account when
                ' CODVENTA is null and otherwise to the original sale's voucher-type account.
                ' Debits are rounded per detail and credits per total, so the difference is added
                ' to the last credit or debit line. Example: two exempt lines of 100.5 debit 101 +
                ' 101 = 202, but the credit is ROUND(201) = 201, so the last credit line becomes
                ' 202.
                sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18), @CODDEV NUMERIC(18), @CODASI NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf _
                    & " DECLARE @CODCLIENTE NUMERIC(18), @CODCOMPROBANTE NUMERIC(18),@FECHADEVOLUCION DATETIME " & vbCrLf _
                    & " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf _
                    & " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf _
                    & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf _
                    & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf _
                    & " DECLARE @PORCENTAJEIVA NUMERIC(18,5), @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf _
                    & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf _
                    & " DECLARE @TOTALDEVOLUCION NUMERIC(18,5), @CODASIENTO NUMERIC(18) " & vbCrLf _
                    & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & vbCrLf _
                    & " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CODIVA NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbCrLf _
                    & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf _
                    & " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbCrLf _
                    & " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5) " & vbCrLf _
                    & " DECLARE @CONTADOR NUMERIC(18), @ULTDEBE INT, @ULTHABER INT, @ULTDEBECOSTO INT, @ULTHABERCOSTO INT " & vbCrLf _
                    & " DECLARE @DIFERENCIA NUMERIC(18,5), @DIFERENCIACOSTO NUMERIC(18,5), @SUMADEBECOSTO NUMERIC(18,5), @SUMAHABERCOSTO NUMERIC(18,5) " & vbCrLf _
                    & " SET @CONTADOR = 0 " & vbCrLf _
                    & " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf _
                    & " SET @USUARIO =   " & codUsuario & " " & vbCrLf _
                    & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf _
                    & " SET @MONEDAPRINCIPAL =    " & codMonedaPrincipal _
                    & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf _
                    & " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf _
                    & " /*DEVOLUCIONES*/ " & vbCrLf _
                    & " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbCrLf _
                    & " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbCrLf _
                    & " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbCrLf _
                    & " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf _
                    & " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbCrLf _
                    & " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbCrLf _
                    & " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbCrLf _
                    & " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbCrLf _
                    & " 0 AS IMPORTEEXENTA, " & vbCrLf _
                    & " 0 AS IMPORTEGRAVADA, " & vbCrLf _
                    & " 0 AS IMPORTEIVA " & vbCrLf _
                    & " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf _
                    & " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionesDevolucion & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION " & vbCrLf _
                    & " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & vbCrLf _
                    & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
                    & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
                    & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf _
                    & " SET @CODMODULO = " & CodModulo & " " & vbCrLf _
                    & " OPEN CURSORDEVOLUCION " & vbCrLf _
                    & " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODSUCURSAL, @FECHADEVOLUCION, " & vbCrLf _
                    & " @CUENTAHABERVENTA, @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf _
                    & " SET @DIFERENCIA = 0 " & vbCrLf _
                    & " SET @DIFERENCIACOSTO = 0 " & vbCrLf _
                    & " SET @SUMADEBE = 0 " & vbCrLf _
                    & " SET @SUMAHABER = 0 " & vbCrLf _
                    & " SET @SUMADEBECOSTO = 0 " & vbCrLf _
                    & " SET @SUMAHABERCOSTO = 0 " & vbCrLf _
                    & " /*MOVIASIENTO*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf _
                    & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf _
                    & " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf _
                    & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf _
                    & " SET @CODDETASIENTO = 0 " & vbCrLf _
                    & " /*DEBE IMPORTE*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbCrLf _
                    & " SELECT  P.CUENTAVENTA AS CUENTADEBEVENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), 0)) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAVENTA = P.CUENTAVENTA " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),0)) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAVENTA = P.CUENTAVENTA " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf _
                    & " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P,  TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbCrLf _
                    & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION, P.CUENTAVENTA " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTODETDEBE " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf _
                    & " SET @COMENTARIOD = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf _
                    & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                    & " SET @ULTDEBE = @CODDETASIENTO " & vbCrLf _
                    & " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbCrLf _
                    & " /*MOVIASIENTODET*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                    & " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTODETDEBE " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbCrLf _
                    & " /*DEBE IVA*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbCrLf _
                    & " SELECT I.CUENTADEBE AS CUENTADEBE, " & vbCrLf _
                    & " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),0)) AS IMPUESTO " & vbCrLf _
                    & " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I, TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbCrLf _
                    & " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbCrLf _
                    & " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND DI.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND DI.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND DI.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND DI.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DI.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND DI.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY DI.FECHADEVOLUCION, I.CUENTADEBE " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @COMENTARIOD = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf _
                    & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                    & " SET @SUMADEBE = @SUMADEBE + @IMPORTEDEBE " & vbCrLf _
                    & " SET @ULTDEBE = @CODDETASIENTO " & vbCrLf _
                    & " /*MOVIASIENTODET*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                    & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbCrLf _
                    & " /*HABER EXENTA + GRAVADA*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTODETHABER CURSOR  FOR " & vbCrLf _
                    & " SELECT  CL.CODPLANCUENTA AS CUENTAHABERVENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA AND DE.CODVENTA IS NULL " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA AND DE.CODVENTA IS NULL " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf _
                    & " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf _
                    & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND D.CODVENTA IS NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION, CL.CODPLANCUENTA " & vbCrLf _
                    & " UNION ALL " & vbCrLf _
                    & " SELECT  TTT.CODPLANCUENTA AS CUENTAHABERVENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND DE.CODVENTA IN (SELECT VV.CODVENTA FROM VENTAS VV, TIPOCOMPROBANTE TV WHERE TV.CODCOMPROBANTE = VV.CODCOMPROBANTE AND TV.CODPLANCUENTA = TTT.CODPLANCUENTA) " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf _
                    & " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf _
                    & " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf _
                    & " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf _
                    & " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf _
                    & " AND DE.CODVENTA IN (SELECT VV.CODVENTA FROM VENTAS VV, TIPOCOMPROBANTE TV WHERE TV.CODCOMPROBANTE = VV.CODCOMPROBANTE AND TV.CODPLANCUENTA = TTT.CODPLANCUENTA) " & vbCrLf _
                    & " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf _
                    & " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf _
                    & " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf _
                    & " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf _
                    & " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " " & condicionSucursal & " " & vbCrLf _
                    & " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf _
                    & " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S, VENTAS V, TIPOCOMPROBANTE TTT " & vbCrLf _
                    & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND V.CODVENTA = D.CODVENTA " & vbCrLf _
                    & " AND TTT.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND D.CODVENTA IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION, TTT.CODPLANCUENTA " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTODETHABER " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @COMENTARIOH = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf _
                    & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                    & " SET @IMPORTEHABER = ROUND(@IMPORTEEXENTA,0) + ROUND(@IMPORTEGRAVADA,0) " & vbCrLf _
                    & " SET @SUMAHABER = @SUMAHABER + @IMPORTEHABER " & vbCrLf _
                    & " SET @ULTHABER = @CODDETASIENTO " & vbCrLf _
                    & " /*MOVIASIENTODET*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                    & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTODETHABER " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTODETHABER " & vbCrLf _
                    & " IF @SUMADEBE > @SUMAHABER " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf _
                    & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf _
                    & " WHERE CODDETASIENTO = @ULTHABER AND CODASIENTO = @CODASIENTO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " IF @SUMAHABER > @SUMADEBE " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf _
                    & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf _
                    & " WHERE CODDETASIENTO = @ULTDEBE AND CODASIENTO = @CODASIENTO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " DECLARE @MOVI TABLE(CODDEVOLUCION NUMERIC(18), CODASIENTO NUMERIC(18)) " & vbCrLf _
                    & " DELETE FROM @MOVI " & vbCrLf _
                    & " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbCrLf _
                    & " INSERT INTO @MOVI " & vbCrLf _
                    & " SELECT D.CODDEVOLUCION, @CODASIENTO " & vbCrLf _
                    & " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf _
                    & " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf _
                    & " ORDER BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf _
                    & " DECLARE @AUX INT " & vbCrLf _
                    & " SET @AUX = 0 " & vbCrLf _
                    & " /*ASIENTO DE COSTOS*/ " & vbCrLf _
                    & " SET @CODDETASIENTO = 0 " & vbCrLf _
                    & " /*DATOS TABLA2*/ " & vbCrLf _
                    & " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbCrLf _
                    & " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbCrLf _
                    & " DECLARE @TABLA2 TABLE( " & vbCrLf _
                    & " CODDEVOLUCION NUMERIC(18), " & vbCrLf _
                    & " FECHADEVOLUCION DATETIME, " & vbCrLf _
                    & " CUENTADEBE NUMERIC(25), " & vbCrLf _
                    & " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf _
                    & " /*DEBE COSTO PARTE 1*/ " & vbCrLf _
                    & " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbCrLf _
                    & " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf _
                    & " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf _
                    & " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf _
                    & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND DD.COSTOPROMEDIO > 0 " & vbCrLf _
                    & " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbCrLf _
                    & " OPEN CURSORCOSTOPROMEDIO " & vbCrLf _
                    & " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " /*TABLA2*/ " & vbCrLf _
                    & " IF @COSTOPROMEDIO > 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " IF @AUX = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf _
                    & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf _
                    & " /*MOVIASIENTO*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf _
                    & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf _
                    & " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf _
                    & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf _
                    & " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbCrLf _
                    & " INSERT INTO @MOVI SELECT D.CODDEVOLUCION, @CODASIENTO " & vbCrLf _
                    & " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf _
                    & " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf _
                    & " ORDER BY D.NUMDEVOLUCION " & vbCrLf _
                    & " SET @AUX = 1 " & vbCrLf _
                    & " END " & vbCrLf _
                    & " INSERT @TABLA2(CODDEVOLUCION, FECHADEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbCrLf _
                    & " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf _
                    & " END " & vbCrLf _
                    & " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORCOSTOPROMEDIO " & vbCrLf _
                    & " DEALLOCATE CURSORCOSTOPROMEDIO " & vbCrLf _
                    & " /*DEBE COSTO PARTE 2*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbCrLf _
                    & " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbCrLf _
                    & " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEDEBE " & vbCrLf _
                    & " FROM @TABLA2 " & vbCrLf _
                    & " WHERE COSTOPROMEDIO > 0 " & vbCrLf _
                    & " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " GROUP BY CUENTADEBE " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @COMENTARIOD = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf _
                    & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                    & " SET @ULTDEBECOSTO = @CODDETASIENTO " & vbCrLf _
                    & " SET @SUMADEBECOSTO = @SUMADEBECOSTO + @IMPORTEDEBE " & vbCrLf _
                    & " /*MOVIASIENTO*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                    & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, @IMPORTEDEBE, 0) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf _
                    & " /*DATOS TABLA3*/ " & vbCrLf _
                    & " DECLARE @TABLA3 TABLE( " & vbCrLf _
                    & " CODDEVOLUCION NUMERIC(18), " & vbCrLf _
                    & " FECHADEVOLUCION DATETIME, " & vbCrLf _
                    & " CUENTAHABER NUMERIC(25), " & vbCrLf _
                    & " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf _
                    & " /*HABER COSTO PARTE 1*/ " & vbCrLf _
                    & " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbCrLf _
                    & " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbCrLf _
                    & " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf _
                    & " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf _
                    & " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf _
                    & " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                    & " AND DD.COSTOPROMEDIO > 0 " & vbCrLf _
                    & " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
                    & " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
                    & " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf _
                    & " AND D.CODEMPRESA = @EMPRESA " & vbCrLf _
                    & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf _
                    & " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf _
                    & " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf _
                    & " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf _
                    & " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " " & condicionSuc & " " & vbCrLf _
                    & " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbCrLf _
                    & " OPEN CURSORCOSTOPROMEDIOH " & vbCrLf _
                    & " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " /*TABLA3*/ " & vbCrLf _
                    & " IF @COSTOPROMEDIO > 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " INSERT @TABLA3(CODDEVOLUCION, FECHADEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbCrLf _
                    & " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf _
                    & " END " & vbCrLf _
                    & " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORCOSTOPROMEDIOH " & vbCrLf _
                    & " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbCrLf _
                    & " /*HABER COSTO PARTE 2*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbCrLf _
                    & " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbCrLf _
                    & " SUM(ROUND((COSTOPROMEDIO),0)) AS  IMPORTEHABER " & vbCrLf _
                    & " FROM @TABLA3 " & vbCrLf _
                    & " WHERE COSTOPROMEDIO > 0 " & vbCrLf _
                    & " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf _
                    & " GROUP BY CUENTAHABER " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @COMENTARIOH = 'Devoluciones del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf _
                    & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
                    & " SET @ULTHABERCOSTO = @CODDETASIENTO " & vbCrLf _
                    & " SET @SUMAHABERCOSTO = @SUMAHABERCOSTO + @IMPORTEHABER " & vbCrLf _
                    & " /*MOVIASIENTO*/ " & vbCrLf _
                    & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                    & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf _
                    & " IF @SUMADEBECOSTO > @SUMAHABERCOSTO " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @DIFERENCIACOSTO = @SUMADEBECOSTO - @SUMAHABERCOSTO " & vbCrLf _
                    & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIACOSTO " & vbCrLf _
                    & " WHERE CODDETASIENTO = @ULTHABERCOSTO AND CODASIENTO = @CODASIENTO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " IF @SUMAHABERCOSTO > @SUMADEBECOSTO " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " SET @DIFERENCIACOSTO = @SUMAHABERCOSTO - @SUMADEBECOSTO " & vbCrLf _
                    & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIACOSTO " & vbCrLf _
                    & " WHERE CODDETASIENTO = @ULTDEBECOSTO AND CODASIENTO = @CODASIENTO " & vbCrLf _
                    & " END " & vbCrLf _
                    & " /*MOVIASIENTOMOVI*/ " & vbCrLf _
                    & " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf _
                    & " SELECT CODDEVOLUCION, CODASIENTO FROM @MOVI " & vbCrLf _
                    & " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbCrLf _
                    & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf _
                    & " VALUES(@CODDEV, @CODASI) " & vbCrLf _
                    & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf _
                    & " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf _
                    & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf _
                    & " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODSUCURSAL, @FECHADEVOLUCION, " & vbCrLf _
                    & " @CUENTAHABERVENTA, @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA " & vbCrLf _
                    & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf _
                    & " END " & vbCrLf _
                    & " CLOSE CURSORDEVOLUCION " & vbCrLf _
                    & " DEALLOCATE CURSORDEVOLUCION " & vbCrLf _
                    & " SELECT @CONTADOR AS CONTADOR "
            End If
            ' Everything from getting the connection to the commit shares this handler. A failure
            ' at any step, including the SQL batch raising an error, therefore lands in the outer
            ' Catch, which attempts a rollback and turns the failure into a message string for the
            ' caller.
            Try
                ' ser hands out the connection through Abrir and takes it back through Cerrar in
                ' the Finally, so the same instance must be used for both calls.
                ser = New ABD
                cnn = New SqlClient.SqlConnection
                ' BeginTransaction on the next line requires an open connection, so this call only
                ' succeeds if the connection returned by Abrir is already open.
                cnn = ser.Abrir
                ' The transaction is given the name IntegracionDevolucion, and the rollback below
                ' passes that same name. Because the whole batch runs inside it, a failure partway
                ' through can be undone completely: entry headers, detail lines and
                ' MOVIASIENTOMOVI links either all persist at the commit or none do.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionDevolucion")
                cmd.Connection = cnn
                ' SqlClient refuses to run a command on a connection that has a pending local
                ' transaction unless the command's Transaction property points to that
                ' transaction, so this assignment is required before executing.
                cmd.Transaction = myTrans
                ' The whole batch goes as one command, so its local variables, table variables and
                ' cursors exist only for this one execution and cannot clash with those of another
                ' call.
                cmd.CommandText = sql
                ' CommandTimeout is measured in seconds, so 300000 allows about 83 hours. This
                ' keeps a large backlog, processed through nested cursors, from being cut off by
                ' the 30-second default.
                cmd.CommandTimeout = 300000
                ' The statements before the final SELECT produce no result sets. The cursor FETCH
                ' INTO statements, the SET assignments and the INSERT INTO @MOVI ... SELECT only
                ' fill variables or affect rows. The first result set the reader sees is therefore
                ' the single row holding CONTADOR.
                dr = cmd.ExecuteReader
                ' Built only after CONTADOR is known and returned only after the commit succeeds;
                ' on any failure the outer handler returns its own text instead.
                Dim mensaje As String = ""
                ' This inner handler makes sure the reader is closed even when reading CONTADOR
                ' fails. The exception is still rethrown so that the outer handler rolls the
                ' transaction back.
                Try
                    ' The batch always ends with SELECT @CONTADOR, so exactly one row is expected.
                    ' If Read found no row, the indexer on the next line would throw and the
                    ' transaction would be rolled back.
                    dr.Read()
                    ' CONTADOR is NUMERIC(18) in the batch; the value read through the indexer is
                    ' converted to Int64 on assignment, and a value of 0 drives the "nothing to
                    ' integrate" message below.
                    contador = dr("CONTADOR")
                Catch ex As Exception
                    ' The full exception text is shown in a modal box, so execution pauses until
                    ' the user dismisses it. The outer handler then shows a second box for the
                    ' same failure.
                    MsgBox(ex.ToString)
                    ' Rethrow keeps the original exception and stack so the outer Catch can roll
                    ' back. The Finally below still closes the reader before control leaves this
                    ' block.
                    Throw
                Finally
                    ' The reader must be closed before Commit or Rollback is sent over the same
                    ' connection. Without multiple active result sets, a connection cannot run
                    ' another command while a reader is open on it.
                    dr.Close()
                End Try
                ' Zero means the main cursor returned no pending row, so neither batch inserted
                ' anything. The commit below still runs, and there is simply nothing for it to
                ' persist.
                If contador = 0 Then
                    mensaje = "No existen comprobantes para la integraci" & "ó" & "n!"
                Else
                    ' detalleDevolucion only decides the wording of the success message. The count
                    ' itself comes from the batch and means returns in the Tipo 1 branch and
                    ' return dates in the other branch.
                    If detalleDevolucion Then
                        mensaje = "Se han Integrado " & contador & " Comprobantes..."
                    Else
                        mensaje = "Registros Generados..."
                    End If
                End If
                ' Commit runs only after the reader is closed and the message is built. If Commit
                ' itself throws, the outer Catch attempts a rollback and returns the error text
                ' instead of this message.
                myTrans.Commit()
                ' Returning from inside the Try still runs the outer Finally, so the connection is
                ' passed to Cerrar after the message has been chosen.
                Return mensaje
            Catch ex As Exception
                ' Any failure lands here, whether it comes from getting the connection, starting
                ' the transaction, executing the batch, reading CONTADOR or committing, and the
                ' full exception is shown before the rollback attempt.
                MsgBox(ex.ToString)
                ' Rollback can fail on its own. This happens when the transaction already
                ' completed, when the connection broke, or when myTrans was never assigned because
                ' opening failed. It therefore gets its own handler, so the method still returns a
                ' message instead of throwing.
                Try
                    ' The name must match the one given to BeginTransaction. Rolling back discards
                    ' every MOVIASIENTO, MOVIASIENTODET and MOVIASIENTOMOVI row the batch wrote,
                    ' so the affected returns stay pending for the next run.
                    myTrans.Rollback("IntegracionDevolucion")
                Catch ex2 As Exception
                    ' Both outcomes return the same text. This branch returns it at once when the
                    ' failed rollback still has a transaction bound to a connection; otherwise
                    ' control falls through to the Return after the handler.
                    If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                        Return "Ha ocurrido un error al iniciar la integraci" & "ó" & "n. Verifique los parametros!"
                    End If
                Finally

                End Try
                ' Reached after a successful rollback, or after a failed rollback with no usable
                ' transaction. The caller receives only this text, not the exception, which the
                ' user has already seen in a message box.
                Return "Ha ocurrido un error al iniciar la integraci" & "ó" & "n. Verifique los parametros!"
            Finally
                ' Runs on every exit, including after the Return statements above, so the
                ' connection obtained from Abrir is handed back to Cerrar whether the batch was
                ' committed or rolled back.
                ser.Cerrar(cnn)
            End Try

        End Function


    End Class
End Namespace
