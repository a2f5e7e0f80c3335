Option Strict Off
Option Explicit On

Imports BD
Imports System.Data.SqlClient
Imports Funcion
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros
Imports SentParametros.Parametros


Namespace WelriTix
Partial Public Class IntegracionContable


#Region "    INTEGRACION DE PAGOS"

    ''' <summary>
    ''' Builds and runs one T-SQL batch that posts accounting entries for cash purchases not yet
    ''' posted, and returns a message saying how many were posted. It first reads today's selling
    ''' exchange rates for the main currency and rewrites them as SQL numeric literals. It then
    ''' embeds these, along with the company, user, module and decimal settings, into the batch. On
    ''' the server, a cursor walks each qualifying purchase in purchase-date order and writes a
    ''' header, a link row, debit lines, credit lines and a rounding adjustment. Everything runs in
    ''' one snapshot transaction that is committed after the count is read, or rolled back on any
    ''' error.
    ''' </summary>
    Public Function PagosContadoCompraProductosGastos(ByVal codEmpresa As Long, _
                                           ByVal codUsuario As Long, _
                                           ByVal CodModulo As Long, _
                                           ByVal candecimalesimporte As Integer, _
                                           ByVal codMonedaPrincipal As Long, _
                                           ByVal CodSucursal As Long, _
                                           ByVal condicionesPagos As String, _
                                           ByVal Tipo As Byte) As String

        ' Number of purchases posted, taken from the CONTADOR column that the batch returns last.
        Dim iCantIntegrados As Long

        ' dt, sql, cmd, dr, cnn, myTrans, ser and the cotizacion variables are not declared in
        ' this method, so they are state shared with other members of IntegracionContable.
        dt = New DataTable
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Only the first row is read. The two replacements assume dots group thousands and a comma
        ' marks decimals, so "6.850,25" becomes "6850.25", which can be pasted into the SQL as a
        ' numeric literal.
        cotizacion1 = CType(dt.Rows(0)("Cotizacion1venta"), String)
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = CType(dt.Rows(0)("Cotizacion2venta"), String)
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The outer cursor selects purchases whose purchase and processing dates differ and whose
        ' status is 5. The company's configuration must have a nonzero CUENTAARENDIRCOMPRA, and
        ' both the payment type and the expense type must carry an account. A purchase is skipped
        ' if any expense line uses account number '2011007001'. A purchase is also skipped if a
        ' MOVIASIENTOMOVI row already links it, so rerunning the method does not post a purchase
        ' twice. condicionesPagos is inserted as-is before GROUP BY, so it must be a valid WHERE
        ' fragment such as one starting with AND, or empty.
        sql = ""
        ' The joins to payment and expense rows repeat each purchase, so GROUP BY CODCOMPRA with
        ' MAX collapses them to one row. CODASIENTO and NUMMOVIMIENTO start at the table maximum
        ' plus one and rise by one per purchase. Debit lines use each expense line's exempt plus
        ' taxed amount times the purchase's own rate. Credit lines sum the payments per account.
        ' Every line is rounded to 0 decimals. For example, debits 100.4 and 200.4 become 100 +
        ' 200 = 300, and a credit of 300.8 becomes 301. The 1 of difference is then added to the
        ' last debit line, making it 201, so the entry balances.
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
        " DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT, @NUMCOMPRA VARCHAR(30), @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
        " DECLARE @ULTLINEADEBE INT, @ULTLINEAHABER INT " & vbCrLf & _
        " SET @CONTADOR = 0 " & vbCrLf & _
        " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
        " SET @USUARIO = " & codUsuario & " " & vbCrLf & _
        " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf & _
        " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf & _
        " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
        " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
        " /*COMPRAS CONTADO PROVEEDORES: FECHACOMPRA <> FECHAPROCESO */ " & vbCrLf & _
        " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf & _
        " SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, RTRIM(MAX(C.NUMCOMPRA)) AS NUMCOMPRA, " & vbCrLf & _
        " MAX(C.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
        " MAX(C.FECHACOMPRA) AS FECHACOMPRA, MAX(C.FECHAPROCESO) AS FECHAPROCESO, " & vbCrLf & _
        " CAST(MAX(C.FECHACOMPRA) AS DATETIME) AS ORDENFECHA, " & vbCrLf & _
        " RTRIM(MAX(P.APELLIDO)) + ' ' + RTRIM(MAX(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
        " ISNULL(MAX(TC.B),0) AS TIPOASIENTO, MAX(C.CODCENTRO) AS CODCENTRO, " & vbCrLf & _
        " MAX(C.COTIZACION1) AS COTIZACION1 " & vbCrLf & _
        " FROM COMPRAS C " & vbCrLf & _
        " INNER JOIN SUCURSAL SU ON C.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
        " INNER JOIN PROVEEDOR P ON P.CODPROVEEDOR = C.CODPROVEEDOR " & vbCrLf & _
        " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
        " INNER JOIN COMPRASFORMAPAGO FP ON C.CODCOMPRA = FP.CODCOMPRA " & vbCrLf & _
        " INNER JOIN COMPRASTIPOGASTO TG ON C.CODCOMPRA = TG.CODCOMPRA " & vbCrLf & _
        " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = FP.CODTIPOPAGO " & vbCrLf & _
        " INNER JOIN PLANCUENTAS PL ON TG.CODPLANCUENTA = PL.CODPLANCUENTA " & vbCrLf & _
        " WHERE C.FECHACOMPRA <> C.FECHAPROCESO " & vbCrLf & _
        " AND C.ESTADO = 5 " & vbCrLf & _
        " AND ISNULL((SELECT CO.CUENTAARENDIRCOMPRA FROM CONFIGURACION CO WHERE CO.CODEMPRESA  = C.CODEMPRESA),0) <> 0 " & vbCrLf & _
        " AND (SELECT COUNT(MA.CODCOMPRACONTADO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCOMPRACONTADO = C.CODCOMPRA AND MA.CODCOMPRACONTADO IS NOT NULL) = 0 " & vbCrLf & _
        " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND TG.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND(SELECT COUNT(PL.CODPLANCUENTA) FROM COMPRASTIPOGASTO G INNER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = G.CODPLANCUENTA " & vbCrLf & _
        " WHERE G.CODCOMPRA = C.CODCOMPRA AND PL.NUMPLANCUENTA = '2011007001') = 0 " & vbCrLf & _
        " " & condicionesPagos & " " & vbCrLf & _
        " GROUP BY C.CODCOMPRA " & vbCrLf & _
        " ORDER BY ORDENFECHA " & vbCrLf & _
        " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
        " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
        " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
        " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
        " OPEN CURSORCOMPRAS " & vbCrLf & _
        " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, @CODSUCURSAL, @FECHACOMPRA, @FECHAPROCESO, @ORDENFECHA, @PROVEEDOR, @TIPOASIENTO, @CENTROCOSTO, @COTIZACION1 " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @SUMADEBE = 0.00 " & vbCrLf & _
        " SET @SUMAHABER = 0.00 " & vbCrLf & _
        " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
        " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
        " SET @CANDECIMALES = 0 " & vbCrLf & _
        " SET @CODDETASIENTO = 0 " & vbCrLf & _
        " SET @COMENTARIOD = SUBSTRING('Pago al Contado F.Nº: ' + @NUMCOMPRA +  ' ' + @PROVEEDOR, 1, 80) " & vbCrLf & _
        " SET @COMENTARIOH = SUBSTRING('Pago al Contado F.Nº: ' + @NUMCOMPRA + ' ' + @PROVEEDOR, 1, 80) " & vbCrLf & _
        " /*MOVIASIENTO*/ " & vbCrLf & _
        " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
        " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
        " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
        " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAPROCESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
        " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
        " INSERT INTO MOVIASIENTOMOVI(CODCOMPRACONTADO, CODASIENTO) " & vbCrLf & _
        " VALUES(@CODCOMPRA, @CODASIENTO) " & vbCrLf & _
        " /* Cursor Detalle DEBE */ " & vbCrLf & _
        " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf & _
        " SELECT TG.CODPLANCUENTA AS CUENTADEBE, " & vbCrLf & _
        " (TG.IMPORTEEXENTA + TG.IMPORTEGRAVADA) *  @COTIZACION1 AS IMPORTE " & vbCrLf & _
        " FROM COMPRASTIPOGASTO TG " & vbCrLf & _
        " WHERE TG.CODCOMPRA = @CODCOMPRA " & vbCrLf & _
        " AND TG.TIPOMOVIMIENTO = 1 " & vbCrLf & _
        " OPEN CURSORDETALLEDEBE " & vbCrLf & _
        " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " /*MOVIASIENTODET*/ " & vbCrLf & _
        " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
        " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
        " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, ROUND(@IMPORTEDEBE,0), 0) " & vbCrLf & _
        " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTEDEBE,0) " & vbCrLf & _
        " SET @ULTLINEADEBE = @CODDETASIENTO " & vbCrLf & _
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
        " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, ROUND(@IMPORTEHABER,0)) " & vbCrLf & _
        " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTEHABER,0) " & vbCrLf & _
        " SET @ULTLINEAHABER = @CODDETASIENTO " & vbCrLf & _
        " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSORDETALLE " & vbCrLf & _
        " DEALLOCATE CURSORDETALLE " & vbCrLf & _
        " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf & _
        " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTLINEAHABER " & vbCrLf & _
        " END " & vbCrLf & _
        " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf & _
        " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTLINEADEBE " & vbCrLf & _
        " END " & vbCrLf & _
        " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
        " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @NUMCOMPRA, @CODSUCURSAL, @FECHACOMPRA, @FECHAPROCESO, @ORDENFECHA, @PROVEEDOR, @TIPOASIENTO, @CENTROCOSTO, @COTIZACION1 " & vbCrLf & _
        " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSORCOMPRAS " & vbCrLf & _
        " DEALLOCATE CURSORCOMPRAS " & vbCrLf & _
        " SELECT @CONTADOR AS CONTADOR "

        ' Opening the connection, starting the transaction and running the batch all sit inside
        ' this Try, so any failure reaches the rollback handler below.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The transaction is named so that the Rollback call in the handler can refer to it by
            ' the same name. Snapshot isolation requires the database to allow snapshot
            ' transactions, or BeginTransaction fails.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "CompraContadoGasto")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so this allows 300000 seconds for the cursor loops
            ' over all pending purchases.
            cmd.CommandTimeout = 300000
            ' The inserts run while the batch executes. The only row set sent back to the client
            ' is the final SELECT of @CONTADOR, because the other SELECTs only assign variables.
            dr = cmd.ExecuteReader

            Dim mensajeRetorno As String = ""

            Try
                ' Reads the single row that carries the count of purchases processed by the outer
                ' cursor.
                dr.Read()
                iCantIntegrados = CType(dr("CONTADOR"), Long)
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed in every case, because Commit cannot run on the connection
                ' while a reader is still open on it.
                dr.Close()
            End Try

            ' A count of 0 means the selection found nothing to post, though the transaction is
            ' still committed.
            If iCantIntegrados = 0 Then
                mensajeRetorno = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion chooses between a message that includes the count and a
                ' generic one.
                If detalleDevolucion Then
                    mensajeRetorno = "Se han Integrado " & iCantIntegrados & " Comprobantes..."
                Else
                    mensajeRetorno = "Registros Generados..."
                End If
            End If

            ' The commit happens only after the count has been read and the reader closed; any
            ' earlier exception leaves the work uncommitted for the handler to roll back.
            myTrans.Commit()
            PagosContadoCompraProductosGastos = mensajeRetorno

        Catch ex As System.Exception
            ' Shows the full exception text to the user before rolling back, and then returns a
            ' generic error message.
            MsgBox(ex.ToString)

            Try
                ' Rolls back the whole transaction by the name it was started with.
                myTrans.Rollback("CompraContadoGasto") ' Vuelve a Cancelar la Tranzaccion
            Catch ex2 As System.Exception
                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns the same error text at once. Otherwise it falls through to the
                ' assignment below.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    PagosContadoCompraProductosGastos = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally

            End Try

            ' The caller always receives this text after a failure, whatever the original
            ' exception was.
            PagosContadoCompraProductosGastos = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Runs on success and on failure, so the connection opened by ser.Abrir is handed back
            ' to ser.Cerrar in both cases.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
End Namespace
