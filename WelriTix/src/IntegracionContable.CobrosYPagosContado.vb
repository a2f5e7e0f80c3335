Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Integracion de Cobros y Pagos de Comprobantes al contado"

#Region "Cobros de Clientes al Contado"

    ''' <summary>
    ''' Journals cash receipts and cash purchase payments by running one generated T-SQL batch in a
    ''' snapshot transaction. Each function reads today's main-currency rates, turns them into SQL
    ''' decimal literals and embeds them with the caller's codes in the batch. The batch walks
    ''' pending documents in date order. For each document it writes a MOVIASIENTO header, a
    ''' MOVIASIENTOMOVI link that stops the document being picked again, and MOVIASIENTODET lines,
    ''' then returns the count that picks the message. Errors in the database step show a message
    ''' box, roll back and return an error text. Both functions reuse class fields such as sql, cnn,
    ''' myTrans and cmd, so calls on one instance must not overlap.
    ''' </summary>
    Public Function CobrosAClientesContado(ByVal codEmpresa As Long, _
                                              ByVal codUsuario As Long, _
                                              ByVal CodModulo As Long, _
                                              ByVal candecimalesimporte As Integer, _
                                              ByVal codMonedaPrincipal As Long, _
                                              ByVal CodSucursal As Long, _
                                              ByVal CodCentroCosto As Long, _
                                              ByVal condicionesCobranzas As String, _
                                              ByVal Tipo As Byte) As String

        ' Number of receipts the batch journaled, read back from its final CONTADOR column; zero
        ' means nothing qualified.
        Dim cantcomprobantes As Long
        dt = New DataTable
        ' The rate lookup and the reformatting below run before the Try, so if no rate row exists
        ' for today's date, Rows(0) throws straight to the caller with no message box and no
        ' transaction opened.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table") 'Obtengo la cotizacion de la moneda principal 
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' The rate text is treated as comma-decimal with dot thousand marks: dots are removed
        ' first, then the comma becomes the decimal point, so 1.234,50 becomes 1234.50, which the
        ' batch can use as a literal. Swapping the two Replace calls would delete the decimal
        ' point as well.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Second selling rate, normalized the same way; both values land in @COTIZACION1P and
        ' @COTIZACION2P and are stored on every journal header of the run, whatever the document's
        ' own date.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch selects receipts whose entry date differs from the process date, that have at
        ' least one payment form mapped to an account, and that have no MOVIASIENTOMOVI row yet;
        ' grouping by CODINGRESO collapses the joins to one row per receipt. Branch is fixed to 1,
        ' and TIPOASIENTO is 0 for cash box 1 and 1 for any other box. condicionesCobranzas is
        ' pasted right after the account test, so when not blank it must start with AND.
        sql = ""
        ' Journal and movement numbers start at the current MAX plus 1 and grow by one per
        ' receipt, and detail numbers restart at 1 per journal. Debit lines come one per
        ' payment-form account; the credit is one line to CONFIGURACION.CUENTAARENDIR for the
        ' whole receipt, all valued as IMPORTE times COTIZACION1. Example: 100 cash at rate 1 and
        ' 50 by card at rate 2 on two accounts give two debit lines of 100 each and one credit
        ' line of 200, numbered 1 to 3.
        sql = " DECLARE @CODINGRESO NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODSUCURSAL NUMERIC(5), @CODCLIENTE NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAINGRESO DATETIME, @FECHAPROCESO DATETIME " & vbCrLf & _
              " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18), @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
              " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18), @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(80) " & vbCrLf & _
              " DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO =   " & CodCentroCosto & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " /*CAJA INGRESOS*/ " & vbCrLf & _
              " DECLARE CURSORINGRESOS CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(CI.CODINGRESO) AS CODINGRESO, " & vbCrLf & _
              " 1 AS CODSUCURSAL, " & vbCrLf & _
              " MAX(CI.FECINGRESO) AS FECHAINGRESO, MAX(CI.FECHAPROCESO) AS FECHAPROCESO, " & vbCrLf & _
              " CAST(MAX(CI.FECINGRESO) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
              " RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, " & vbCrLf & _
              " CASE WHEN MAX(CI.NUMCAJA) = 1 THEN 0 ELSE 1 END AS TIPOASIENTO " & vbCrLf & _
              " FROM CAJAINGRESOS CI " & vbCrLf & _
              " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = CI.CODCLIENTE " & vbCrLf & _
              " INNER JOIN CAJAFORMACOBRO CF ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
              " WHERE CI.FECINGRESO <> CI.FECHAPROCESO " & vbCrLf & _
              " AND TF.CODPLANCUENTA IS NOT NULL " & condicionesCobranzas & "  " & vbCrLf & _
              " AND (SELECT COUNT(MA.CODINGRESO) FROM MOVIASIENTOMOVI MA WHERE MA.CODINGRESO = CI.CODINGRESO AND MA.CODINGRESO IS NOT NULL) = 0 " & vbCrLf & _
              " GROUP BY CI.CODINGRESO " & vbCrLf & _
              " ORDER BY ORDENFECHA " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CODMODULO =   " & CodModulo & " " & vbCrLf & _
              " OPEN CURSORINGRESOS " & vbCrLf & _
              " FETCH NEXT FROM CURSORINGRESOS INTO @CODINGRESO, @CODSUCURSAL, @FECHAINGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
              " SET @CANDECIMALES = 0 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Cobro al Contado Nº: ' +  CONVERT(VARCHAR, @CODINGRESO), 1, 80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Cobro al Contado Nº: ' + CONVERT(VARCHAR, @CODINGRESO), 1, 80) " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAINGRESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODASIENTO) " & vbCrLf & _
              " VALUES(@CODINGRESO, @CODASIENTO) " & vbCrLf & _
              " /* Cursor Detalle DEBE */ " & vbCrLf & _
              " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TC.CODPLANCUENTA AS CUENTADEBE, SUM(FC.IMPORTE * FC.COTIZACION1) AS IMPORTEDEBE " & vbCrLf & _
              " FROM CAJAFORMACOBRO FC " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = FC.CODFORCOBRO " & vbCrLf & _
              " WHERE FC.CODINGRESO = @CODINGRESO " & vbCrLf & _
              " GROUP BY TC.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLEDEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLEDEBE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLEDEBE " & vbCrLf & _
              " /* Cursor Detalle HABER */ " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT (SELECT MAX(C.CUENTAARENDIR) FROM CONFIGURACION C WHERE C.CODEMPRESA = @EMPRESA) AS CUENTAHABER, " & vbCrLf & _
              " SUM(FC.IMPORTE * FC.COTIZACION1) AS IMPORTEHABER " & vbCrLf & _
              " FROM CAJAFORMACOBRO FC " & vbCrLf & _
              " WHERE FC.CODINGRESO = @CODINGRESO " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORINGRESOS INTO @CODINGRESO, @CODSUCURSAL, @FECHAINGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORINGRESOS " & vbCrLf & _
              " DEALLOCATE CURSORINGRESOS " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' Everything from here runs on a connection from BD.ABD; the Finally below hands it to
        ' ser.Cerrar on every path out.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' Snapshot isolation needs ALLOW_SNAPSHOT_ISOLATION enabled on the database; without
            ' it the first data access fails and the outer Catch rolls back. The name given here
            ' is the one the Rollback below uses.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCobroContado")
            cmd.Connection = cnn
            ' The command is a shared field, so it is re-bound to this call's connection and
            ' transaction each time; a command on a connection with a pending transaction must be
            ' enlisted in it.
            cmd.Transaction = Me.myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows roughly 83 hours before the client
            ' gives up on the batch.
            cmd.CommandTimeout = 300000
            ' The inserts, cursor declarations and variable assignments return no result sets, so
            ' the reader's only set is the single CONTADOR row of the last SELECT.
            dr = cmd.ExecuteReader

            Dim mensaje As String = ""

            Try
                ' Positions on that one row; a missing row or column makes the next line throw.
                dr.Read()
                cantcomprobantes = dr("CONTADOR")
            Catch ex As Exception
                ' The rethrow sends the failure to the outer Catch for rollback, after the Finally
                ' has closed the reader, which must happen before the connection can commit or
                ' roll back.
                Throw
            Finally
                dr.Close()
            End Try

            ' With no qualifying receipts the batch wrote nothing, but the transaction is still
            ' committed below.
            If cantcomprobantes = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a class flag choosing between a message that reports the
                ' count and a generic one.
                If Me.detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & cantcomprobantes & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If

            ' Commit comes only after the count is read, so every header, link and detail line of
            ' the run becomes visible together or not at all.
            Me.myTrans.Commit()
            Return mensaje

        Catch ex As Exception
            ' The full exception text, stack trace included, is shown in a modal box before
            ' rolling back, so the rollback waits until the user closes it.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given at BeginTransaction, undoing every journal written
                ' by this run.
                Me.myTrans.Rollback("IntegracionCobroContado")
            Catch ex2 As Exception
                ' A rollback that itself fails ends here; this branch and the fall-through return
                ' the same text, so the caller sees one message for any failure inside the Try.
                If Me.myTrans IsNot Nothing AndAlso Me.myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on success and failure alike; if ser.Abrir failed, cnn still holds the empty
            ' SqlConnection created just before it.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#Region "Pagos Contado Compra Productos"

    ''' <summary>
    ''' Same flow as the receipts function, applied to purchases paid in cash; branch and cost
    ''' center come from each purchase row, and debit and credit sides are mirrored.
    ''' </summary>
    Public Function PagosContadoCompraProductos(ByVal codEmpresa As Long, _
                                             ByVal codUsuario As Long, _
                                             ByVal CodModulo As Long, _
                                             ByVal candecimalesimporte As Integer, _
                                             ByVal codMonedaPrincipal As Long, _
                                             ByVal CodSucursal As Long, _
                                             ByVal condicionesPagos As String, _
                                             ByVal Tipo As Byte) As String

        ' Purchases journaled in this call, from the batch's final CONTADOR.
        Dim cantcomprobantes As Long
        dt = New DataTable
        ' As with receipts, the rate fetch sits outside the Try, so a day without a rate throws to
        ' the caller before any connection opens.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table") 'Obtengo la cotizacion de la moneda principal 
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Same comma-decimal to dot-decimal conversion, e.g. 5.000,25 becomes 5000.25; the order
        ' of the two Replace calls matters.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Purchases qualify when purchase and process dates differ, ESTADO is NULL, the company
        ' has a non-zero CUENTAARENDIRCOMPRA, a payment type maps to an account, and no
        ' MOVIASIENTOMOVI row holds the purchase in CODCOMPRACONTADO. TIPOASIENTO is
        ' TIPOCOMPROBANTE.B, or 0 when null. condicionesPagos goes on its own line before GROUP
        ' BY, so when not blank it must start with AND.
        sql = ""
        ' The journal date is the purchase date when both dates share a month number, otherwise
        ' the process date; MONTH ignores the year, so a March purchase processed in any March
        ' keeps its purchase date. One debit line goes to CUENTAARENDIRCOMPRA for the total, then
        ' one credit line per TIPOPAGO account. Example: 200 cash and 100 transfer at rate 1 on
        ' two accounts give a debit line of 300 and credit lines of 200 and 100. Comments carry
        ' purchase number and supplier, cut at 80 characters.
        sql = " DECLARE @CODCOMPRA NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODSUCURSAL NUMERIC(5), @CODCLIENTE NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHACOMPRA DATETIME, @FECHAPROCESO DATETIME " & vbCrLf & _
              " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18), @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
              " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18), @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @PROVEEDOR VARCHAR(80) " & vbCrLf & _
              " DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT, @NUMCOMPRA VARCHAR(30) " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " /*COMPRAS CONTADO STOCK: FECHACOMPRA <> FECHAPROCESO */ " & vbCrLf & _
              " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, RTRIM(MAX(C.NUMCOMPRA)) AS NUMCOMPRA, " & vbCrLf & _
              " MAX(C.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " MAX(C.FECHACOMPRA) AS FECHACOMPRA, MAX(C.FECHAPROCESO) AS FECHAPROCESO, " & vbCrLf & _
              " CAST(MAX(C.FECHACOMPRA) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
              " RTRIM(MAX(P.APELLIDO)) + ' ' + RTRIM(MAX(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " ISNULL(MAX(TC.B),0) AS TIPOASIENTO, MAX(C.CODCENTRO) AS CODCENTRO " & vbCrLf & _
              " FROM COMPRAS C " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON C.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN PROVEEDOR P ON P.CODPROVEEDOR = C.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
              " INNER JOIN COMPRASFORMAPAGO FP ON C.CODCOMPRA = FP.CODCOMPRA " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = FP.CODTIPOPAGO " & vbCrLf & _
              " WHERE C.FECHACOMPRA <> C.FECHAPROCESO " & vbCrLf & _
              " AND C.ESTADO IS NULL " & vbCrLf & _
              " AND ISNULL((SELECT CO.CUENTAARENDIRCOMPRA FROM CONFIGURACION CO WHERE CO.CODEMPRESA  = C.CODEMPRESA),0) <> 0 " & vbCrLf & _
              " AND (SELECT COUNT(MA.CODCOMPRACONTADO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCOMPRACONTADO = C.CODCOMPRA AND MA.CODCOMPRACONTADO IS NOT NULL) = 0 " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " " & condicionesPagos & " " & vbCrLf & _
              " GROUP BY C.CODCOMPRA " & vbCrLf & _
              " ORDER BY ORDENFECHA " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
              " OPEN CURSORCOMPRAS " & vbCrLf & _
              " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, @CODSUCURSAL, @FECHACOMPRA, @FECHAPROCESO, @ORDENFECHA, @PROVEEDOR, @TIPOASIENTO, @CENTROCOSTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
              " SET @CANDECIMALES = 0 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Pago al Contado F.Nº: ' + @NUMCOMPRA +  ' ' + @PROVEEDOR, 1, 80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Pago al Contado F.Nº: ' + @NUMCOMPRA + ' ' + @PROVEEDOR, 1, 80) " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " IF MONTH(@FECHACOMPRA) = MONTH(@FECHAPROCESO) " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHACOMPRA,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAPROCESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " END " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODCOMPRACONTADO, CODASIENTO) " & vbCrLf & _
              " VALUES(@CODCOMPRA, @CODASIENTO) " & vbCrLf & _
              " /* Cursor Detalle DEBE */ " & vbCrLf & _
              " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT (SELECT MAX(C.CUENTAARENDIRCOMPRA) FROM CONFIGURACION C WHERE C.CODEMPRESA = @EMPRESA) AS CUENTADEBE, " & vbCrLf & _
              " SUM(CFP.IMPORTE * CFP.COTIZACION1) AS IMPORTE " & vbCrLf & _
              " FROM COMPRASFORMAPAGO CFP " & vbCrLf & _
              " WHERE CFP.CODCOMPRA = @CODCOMPRA " & vbCrLf & _
              " OPEN CURSORDETALLEDEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLEDEBE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLEDEBE " & vbCrLf & _
              " /* Cursor Detalle HABER */ " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TP.CODPLANCUENTA AS CUENTAHABER, SUM(CFP.IMPORTE * CFP.COTIZACION1) AS IMPORTE " & vbCrLf & _
              " FROM COMPRASFORMAPAGO CFP " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " WHERE CFP.CODCOMPRA = @CODCOMPRA " & vbCrLf & _
              " GROUP BY TP.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, @CODSUCURSAL, @FECHACOMPRA, @FECHAPROCESO, @ORDENFECHA, @PROVEEDOR, @TIPOASIENTO, @CENTROCOSTO " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORCOMPRAS " & vbCrLf & _
              " DEALLOCATE CURSORCOMPRAS " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' A new connection per call; the shared cmd is re-bound below so the batch runs inside
        ' this call's transaction.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' This transaction name must match the one passed to Rollback in the Catch.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCompraContado")
            cmd.Connection = cnn
            cmd.Transaction = Me.myTrans
            cmd.CommandText = sql
            ' Same 300000-second client limit as for receipts.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader

            Dim mensaje As String = ""

            Try
                dr.Read()
                ' One row, one column; any read error still closes the reader in the Finally
                ' before the outer rollback.
                cantcomprobantes = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' Zero purchases still leads to committing an empty transaction.
            If cantcomprobantes = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' Same class flag as for receipts selects the detailed or generic message.
                If Me.detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & cantcomprobantes & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If

            ' Commit after reading the count publishes all headers, links and lines of the run at
            ' once.
            Me.myTrans.Commit()
            Return mensaje

        Catch ex As Exception
            ' The modal box with the full exception comes before the rollback and blocks it until
            ' dismissed.
            MsgBox(ex.ToString)
            Try
                ' Undoes every purchase journal written by this run, using the name given at
                ' BeginTransaction.
                Me.myTrans.Rollback("IntegracionCompraContado")
            Catch ex2 As Exception
                ' Same error text whether or not the failed rollback left a live connection.
                If Me.myTrans IsNot Nothing AndAlso Me.myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The connection is handed back on every path, including after a failed rollback.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#End Region

End Class
End Namespace
