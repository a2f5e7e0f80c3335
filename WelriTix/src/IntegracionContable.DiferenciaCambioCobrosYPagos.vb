#Region "Imports"

Imports System.Data.SqlClient

Imports Funcion
#End Region

Namespace WelriTix
Partial Public Class IntegracionContable


    ''' <summary>
    ''' Posts one exchange-difference journal entry per collection-to-invoice application whose
    ''' value at the collection rate differs from its value at the sale rate. The work is a single
    ''' T-SQL batch built as text and run inside one transaction. The method returns a status
    ''' message based on the count the batch reports. It reads and overwrites class-level fields
    ''' (dt, cotizacion1, cotizacion2, sql, ser, cnn, myTrans, cmd, dr), so two calls must not run
    ''' at the same time on the same object.
    ''' </summary>
    Public Function DiferenciaCambioCobrosAClientes(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' Today's selling rates for the main currency come from the first row of the returned
        ' table. If no row comes back, Rows(0) throws here, before the Try, so the exception
        ' reaches the caller instead of the error-message path.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Dots are dropped and the comma becomes the decimal point so the text can be spliced into
        ' the SQL as a numeric literal: "6.950,50" becomes "6950,50" and then "6950.50".
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        ' The second rate gets the same conversion, and the two values go into COTIZACION1 and
        ' COTIZACION2 of every header the batch inserts.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        sql = ""

        ' The STATIC cursor selects this company's FACTURAAFECTADA rows joined to collection,
        ' client, voucher type and sale, with DIFCAMBIO = amount × collection rate − amount × sale
        ' rate. A row is kept only when the difference is nonzero, the client has an account,
        ' CUEDIFCAMCOBRO is set, and the row has no MOVIASIENTOMOVI link yet. A positive
        ' difference also needs CUEDIFCAMPAGO, which its credit line uses. condicionesCobranzas is
        ' pasted raw after the company filter, so it must be empty or start with AND. FETCH binds
        ' by position, so the second account column lands in @CUENTADIFCAMBIOPAGO.
        sql = " DECLARE @CODAFECTADA NUMERIC(18), @CODSUCURSAL NUMERIC(5), @EMPRESA NUMERIC(9), @USUARIO NUMERIC(9), " & vbCrLf &
              " @CENTROCOSTO NUMERIC(9), @FECHACOBRO DATE, @NUMTIPOCOMPRO CHAR(5), @NUMERO VARCHAR(30), @CLIENTE VARCHAR(100), " & vbCrLf &
              " @NUMVENTA VARCHAR(30), @IMPORTE NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf &
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf &
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf &
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbCrLf &
              " DECLARE @CONTADOR NUMERIC(18), @CUENTADIFCAMBIO NUMERIC(25), @CUENTADIFCAMBIOPAGO NUMERIC(25), @CODPLANCUENTACLIENTE NUMERIC(25), @TIPOASIENTO INT, " & vbCrLf &
              " @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf &
              " SET @CONTADOR = 0 " & vbCrLf &
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf &
              " SET @USUARIO = " & codUsuario & " " & vbCrLf &
              " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf &
              " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf &
              " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf &
              " SET @CENTROCOSTO = " & CodCentroCosto & "  " & vbCrLf &
              " DECLARE CURSORDIFERENCIA CURSOR STATIC FOR " & vbCrLf &
              " SELECT FA.CODAFECTADA AS CODAFECTADA, CO.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf &
              " CO.FECHACOBRO AS FECHACOBRO, " & vbCrLf &
              " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, CO.NUMCOMPROBANTE AS NUMERO, " & vbCrLf &
              " RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & vbCrLf &
              " RTRIM(V.NUMVENTA) AS NUMVENTA, ISNULL(FA.IMPORTE,0) AS IMPORTE, " & vbCrLf &
              " ISNULL(FA.IMPORTE,0) * CO.COTIZACION1MR - ISNULL(FA.IMPORTE,0) * V.COTIZACION1  AS DIFCAMBIO, " & vbCrLf &
              " (SELECT CUEDIFCAMCOBRO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) AS CUENTADIFCAMBIO, " & vbCrLf &
              " (SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) AS CUENTADIFCAMBIO, " & vbCrLf &
              " CL.CODPLANCUENTA AS CODPLANCUENTACLIENTE, 0 AS TIPOASIENTO " & vbCrLf &
              " FROM COBRANZAS CO " & vbCrLf &
              " INNER JOIN CLIENTES CL ON  CL.CODCLIENTE = CO.CODCLIENTE " & vbCrLf &
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = CO.CODCOMPROBANTE " & vbCrLf &
              " INNER JOIN FACTURAAFECTADA FA ON CO.CODCOBRANZA = FA.CODCOBRANZA AND CO.CODFORCOBRO = FA.CODFORCOBRO AND CO.MON_CODMONEDA = FA.CODMONEDA " & vbCrLf &
              " INNER JOIN FACTURACOBRAR FC ON FC.CODNUMEROCUOTA = FA.CODNUMEROCUOTA AND FC.CODVENTA = FA.CODVENTA " & vbCrLf &
              " INNER JOIN VENTAS V ON V.CODVENTA = FC.CODVENTA " & vbCrLf &
              " INNER JOIN MONEDA M ON  V.CODMONEDA = M.CODMONEDA " & vbCrLf &
              " WHERE CO.CODEMPRESA = @EMPRESA " & condicionesCobranzas & " " & vbCrLf &
              " AND ISNULL(FA.IMPORTE,0) * CO.COTIZACION1MR <> ISNULL(FA.IMPORTE,0) * V.COTIZACION1 " & vbCrLf &
              " AND ISNULL((SELECT CUEDIFCAMCOBRO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA),0) <> 0 " & vbCrLf &
              " AND (ISNULL(FA.IMPORTE,0) * CO.COTIZACION1MR - ISNULL(FA.IMPORTE,0) * V.COTIZACION1 <= 0 OR ISNULL((SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA),0) <> 0) " & vbCrLf &
              " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
              " AND ISNULL((SELECT COUNT(MA.CODAFECTADA) FROM MOVIASIENTOMOVI MA WHERE MA.CODAFECTADA = FA.CODAFECTADA),0) = 0 " & vbCrLf &
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf &
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf &
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @EMPRESA) " & vbCrLf &
              " SET @CODMODULO =  " & CodModulo & " " & vbCrLf &
              " OPEN CURSORDIFERENCIA " & vbCrLf &
              " FETCH NEXT FROM CURSORDIFERENCIA INTO @CODAFECTADA, @CODSUCURSAL, @FECHACOBRO, @NUMTIPOCOMPRO, @NUMERO, @CLIENTE, " & vbCrLf &
              " @NUMVENTA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO, @CUENTADIFCAMBIOPAGO, @CODPLANCUENTACLIENTE, @TIPOASIENTO " & vbCrLf &
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf &
              " BEGIN " & vbCrLf &
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf &
              " SET @CODDETASIENTO = 0 " & vbCrLf &
              " SET @COMENTARIOD = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMVENTA + ' s/' + RTRIM(@NUMTIPOCOMPRO) + ': ' + @NUMERO, 1, 80) " & vbCrLf &
              " SET @COMENTARIOH = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMVENTA + ' s/' + RTRIM(@NUMTIPOCOMPRO) + ': ' + @NUMERO, 1, 80) " & vbCrLf &
              " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf &
              " /*MOVIASIENTO*/ " & vbCrLf &
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf &
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf &
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf &
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHACOBRO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf &
              " /*MOVIASIENTOMOVI*/ " & vbCrLf &
              " INSERT INTO MOVIASIENTOMOVI(CODAFECTADA, CODASIENTO) " & vbCrLf &
              " VALUES(@CODAFECTADA, @CODASIENTO) " & vbCrLf &
              " IF @DIFERENCIA > 0 " & vbCrLf &
              " BEGIN " & vbCrLf &
              " /*MOVIASIENTODET CUANDO LA DIFERENCIA ES POSITIVA/GANANCIA */ " & vbCrLf &
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTACLIENTE , @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf &
              " /*MOVIASIENTODET*/ " & vbCrLf &
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIOPAGO , @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf &
              " END " & vbCrLf &
              " ELSE " & vbCrLf &
              " BEGIN " & vbCrLf &
              " /*MOVIASIENTODET CUANDO LA DIFERENCIA ES NEGATIVA/PERDIDA */ " & vbCrLf &
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              " --VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTACLIENTE, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf &
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTACLIENTE, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf &
              " /*MOVIASIENTODET*/ " & vbCrLf &
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              " --VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIO, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf &
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIO, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf &
              " END " & vbCrLf &
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf &
              " FETCH NEXT FROM CURSORDIFERENCIA INTO @CODAFECTADA, @CODSUCURSAL, @FECHACOBRO, @NUMTIPOCOMPRO, @NUMERO, @CLIENTE, " & vbCrLf &
              " @NUMVENTA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO,@CUENTADIFCAMBIOPAGO, @CODPLANCUENTACLIENTE, @TIPOASIENTO " & vbCrLf &
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf &
              " END " & vbCrLf &
              " CLOSE CURSORDIFERENCIA " & vbCrLf &
              " DEALLOCATE CURSORDIFERENCIA " & vbCrLf &
              " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            ' BeginTransaction is called directly on the result, so ser.Abrir must hand back an
            ' already open connection, and that connection replaces the one created on the line
            ' before.
            cnn = ser.Abrir
            ' Snapshot isolation only works when the database allows it. Otherwise the batch fails
            ' and control goes to the Catch, which returns the generic error text. The transaction
            ' name given here is the one Rollback uses below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "DifCambioCobros")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is counted in seconds, so SqlClient lets this batch run for a very
            ' long time before giving up.
            cmd.CommandTimeout = 300000
            ' For each cursor row the batch writes one MOVIASIENTO header, a MOVIASIENTOMOVI link
            ' that keeps later runs from reselecting the row, and two lines of
            ' ABS(ROUND(difference, 0)). CODASIENTO and NUMMOVIMIENTO start at table MAX + 1 and
            ' advance one per row. Example: amount 100 at collection rate 7000 and sale rate 6900
            ' gives 10000, so the client account is debited 10000 and the pago account credited. A
            ' difference of -1234.6 credits 1235 to the client and debits the cobro account. The
            ' ELSE branch only sees negatives because zero is filtered out.
            dr = cmd.ExecuteReader
            Dim miMensaje As String = ""
            Dim contador As Long
            Try
                dr.Read()
                ' The batch's only result set is the final SELECT @CONTADOR, which is the number
                ' of rows posted, so a single Read yields it. The inserts and FETCH INTO
                ' statements return no rows.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed on every path before Commit or Rollback runs on the same
                ' connection. The inner Catch only rethrows to the outer handler.
                dr.Close()
            End Try

            ' A zero count means the cursor found nothing and nothing was inserted. Otherwise the
            ' wording depends on the class-level detalleDevolucion flag.
            If contador = 0 Then
                miMensaje = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                miMensaje = "Se han Integrado " & contador & " Comprobantes..."
            Else
                miMensaje = "Registros Generados..."
            End If

            ' Commit also runs when the count is zero, in which case it leaves the database
            ' unchanged.
            myTrans.Commit()
            Return miMensaje
        Catch ex As Exception
            ' Any failure, including an error raised inside the batch, is shown in a message box,
            ' which blocks until the user closes it, before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' If the rollback fails as well, that error is swallowed, and the same error text
                ' is returned either way.
                myTrans.Rollback("DifCambioCobros")
            Catch exRollback As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' This line is reached after a successful rollback, and after a failed one whose
            ' transaction or connection is already gone.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Cerrar runs after every return above, on success or failure, and receives the
            ' connection that ser.Abrir supplied.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors the collection routine for supplier payments. Each FACTURAPAGOAFECTADA row whose
    ''' value at the purchase rate differs from its value at the payment rate gets its own journal
    ''' entry. The difference is taken the other way round (purchase rate minus payment rate), and
    ''' the link goes into MOVIASIENTOMOVI.CODPAGOAFECTADA. It shares the class-level fields,
    ''' transaction handling and result messages of DiferenciaCambioCobrosAClientes.
    ''' </summary>
    Public Function DiferenciaCambioPagosAProveedores(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesPagos As String, ByVal Tipo As Byte) As String


        dt = New DataTable
        ' Same lookup as for collections: today's selling rates from the first row, with the same
        ' text conversion. An empty table throws here, outside the Try.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        sql = ""

        ' The STATIC cursor joins PAGANZAS to supplier, voucher type, applications, payable
        ' instalments, purchase, currency and branch, with DIFCAMBIO = amount × purchase rate −
        ' amount × payment rate. The purchase number is read into @NUMVENTA and used in the line
        ' comment. FETCH binds by position, so the thirteen selected columns must stay in the
        ' order of the variable lists.
        sql = " DECLARE @CODPAGOAFECTADA NUMERIC(18), @CODSUCURSAL NUMERIC(5), @EMPRESA NUMERIC(9), @USUARIO NUMERIC(9), " & vbCrLf &
              " @CENTROCOSTO NUMERIC(9), @FECHAPAGO DATETIME, @NUMTIPOCOMPRO CHAR(5), @NUMERO VARCHAR(30), @PROVEEDOR VARCHAR(100), " & vbCrLf &
              " @NUMVENTA VARCHAR(30), @IMPORTE NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf &
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf &
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf &
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbCrLf &
              " DECLARE @CONTADOR NUMERIC(18), @CUENTADIFCAMBIO NUMERIC(25), @CUENTADIFCAMBIOPAGO NUMERIC(25), " & vbCrLf &
              " @CODPLANCUENTAPROVEEDOR NUMERIC(25), @TIPOASIENTO INT, " & vbCrLf &
              " @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf &
              " " & vbCrLf &
              " SET @CONTADOR = 0 " & vbCrLf &
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf &
              " SET @USUARIO = " & codUsuario & " " & vbCrLf &
              " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf &
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf &
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf &
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf &
              " " & vbCrLf &
              " DECLARE CURSORDIFERENCIA CURSOR STATIC FOR " & vbCrLf &
              " SELECT FA.CODPAGOAFECTADA AS CODPAGOAFECTADA, PA.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf &
              " PA.FECHAPAGO AS FECHAPAGO, " & vbCrLf &
              " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, PA.NUMCOMPROBANTE AS NUMERO, " & vbCrLf &
              " RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & vbCrLf &
              " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, ISNULL(FA.IMPORTE,0) AS IMPORTE, " & vbCrLf &
              " ISNULL(FA.IMPORTE,0) * C.COTIZACION1 - ISNULL(FA.IMPORTE,0) * PA.COTIZACION1MR  AS DIFCAMBIO, " & vbCrLf &
              " (SELECT CUEDIFCAMCOBRO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) AS CUENTADIFCAMBIO, " & vbCrLf &
              " (SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) AS CUENTADIFCAMBIOPAGO, " & vbCrLf &
              " PR.CODPLANCUENTA AS CODPLANCUENTA, 0 AS TIPOASIENTO " & vbCrLf &
              " FROM PAGANZAS PA " & vbCrLf &
              " INNER JOIN PROVEEDOR PR ON  PR.CODPROVEEDOR = PA.CODPROVEEDOR " & vbCrLf &
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = PA.CODCOMPROBANTE " & vbCrLf &
              " INNER JOIN FACTURAPAGOAFECTADA FA ON PA.CODPAGANZAS = FA.CODPAGANZAS AND PA.CODTIPOPAGO = FA.CODTIPOPAGO " & vbCrLf &
              " AND PA.MON_CODMONEDA = FA.CODMONEDA " & vbCrLf &
              " INNER JOIN FACTURAPAGAR FP ON FP.NUMEROCUOTA = FA.NUMEROCUOTA AND FP.CODCOMPRA = FA.CODCOMPRA " & vbCrLf &
              " INNER JOIN COMPRAS C ON C.CODCOMPRA = FP.CODCOMPRA " & vbCrLf &
              " INNER JOIN MONEDA M ON  C.CODMONEDA = M.CODMONEDA " & vbCrLf &
              " INNER JOIN SUCURSAL SU ON PA.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf &
              " WHERE PA.CODEMPRESA = @EMPRESA " & vbCrLf &
              " "
        ' condicionesPagos is pasted raw right after the company filter, so it must be empty or
        ' start with AND. The remaining filters keep rows that have a nonzero difference, both
        ' difference accounts set, a supplier account, and no MOVIASIENTOMOVI link yet. The STATIC
        ' cursor fixes this run's rows while the links are inserted, and those links make later
        ' runs skip the same applications.
        sql = sql & condicionesPagos & " " & vbCrLf &
              " AND ISNULL(FA.IMPORTE,0) * PA.COTIZACION1MR <> ISNULL(FA.IMPORTE,0) * C.COTIZACION1 " & vbCrLf &
              " AND ISNULL((SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA),0) <> 0 " & vbCrLf &
              " AND ISNULL((SELECT CUEDIFCAMCOBRO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA),0) <> 0 " & vbCrLf &
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf &
              " AND ISNULL((SELECT COUNT(MA.CODPAGOAFECTADA) FROM MOVIASIENTOMOVI MA WHERE MA.CODPAGOAFECTADA = FA.CODPAGOAFECTADA), 0) = 0 " & vbCrLf &
              " " & vbCrLf &
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf &
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf &
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & vbCrLf &
              " SET @CODMODULO =  " & CodModulo & " " & vbCrLf &
              " " & vbCrLf &
              " OPEN CURSORDIFERENCIA " & vbCrLf &
              " FETCH NEXT FROM CURSORDIFERENCIA INTO @CODPAGOAFECTADA, @CODSUCURSAL, @FECHAPAGO, @NUMTIPOCOMPRO, @NUMERO, @PROVEEDOR, " & vbCrLf &
              " @NUMVENTA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO, @CUENTADIFCAMBIOPAGO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO " & vbCrLf &
              " " & vbCrLf &
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf &
              " BEGIN " & vbCrLf &
              "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf &
              "   SET @CODDETASIENTO = 0 " & vbCrLf &
              "   SET @COMENTARIOD = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMVENTA + ' s/' + RTRIM(@NUMTIPOCOMPRO) + ': ' + @NUMERO, 1, 80) " & vbCrLf &
              "   SET @COMENTARIOH = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMVENTA + ' s/' + RTRIM(@NUMTIPOCOMPRO) + ': ' + @NUMERO, 1, 80) " & vbCrLf &
              "   SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf &
              "   " & vbCrLf &
              "   /*MOVIASIENTO*/ " & vbCrLf &
              "   INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf &
              "   CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf &
              "   VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & vbCrLf &
              "   @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @MONEDAPRINCIPAL, @FECHAPAGO, @COTIZACION1P, @COTIZACION2P, @TIPOASIENTO) " & vbCrLf &
              "   " & vbCrLf &
              "   /*MOVIASIENTOMOVI*/ " & vbCrLf &
              "   INSERT INTO MOVIASIENTOMOVI(CODPAGOAFECTADA, CODASIENTO) " & vbCrLf &
              "   VALUES(@CODPAGOAFECTADA, @CODASIENTO) " & vbCrLf &
              "   " & vbCrLf &
              "   IF @DIFERENCIA < 0 " & vbCrLf &
              "   BEGIN " & vbCrLf &
              "       /*MOVIASIENTODET*/ " & vbCrLf &
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              "       VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIO, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf &
              "       " & vbCrLf &
              "       /*MOVIASIENTODET*/ " & vbCrLf &
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTAPROVEEDOR, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf &
              "   END " & vbCrLf &
              "   ELSE " & vbCrLf &
              "   BEGIN " & vbCrLf &
              "       /*MOVIASIENTODET*/ " & vbCrLf &
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTAPROVEEDOR, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf &
              "       " & vbCrLf &
              "       /*MOVIASIENTODET*/ " & vbCrLf &
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
              "       VALUES (@CODDETASIENTO, @CODASIENTO,  @CUENTADIFCAMBIOPAGO, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf &
              "   END " & vbCrLf &
              "   " & vbCrLf &
              "   SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf &
              "   " & vbCrLf &
              "   FETCH NEXT FROM CURSORDIFERENCIA INTO @CODPAGOAFECTADA, @CODSUCURSAL, @FECHAPAGO, @NUMTIPOCOMPRO, @NUMERO, @PROVEEDOR, " & vbCrLf &
              "   @NUMVENTA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO,  @CUENTADIFCAMBIOPAGO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO " & vbCrLf &
              "   SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf &
              " END " & vbCrLf &
              " " & vbCrLf &
              " CLOSE CURSORDIFERENCIA " & vbCrLf &
              " DEALLOCATE CURSORDIFERENCIA " & vbCrLf &
              " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir
            ' The transaction is Snapshot with the same database precondition as the collection
            ' routine, and its name is reused by Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "DifCambioPagos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            ' For each row the batch writes a header (CODASIENTO and NUMMOVIMIENTO from table MAX
            ' + 1, one step per row), the link, and two equal lines of ABS(ROUND(difference, 0)).
            ' Example: amount 100 bought at 6900 and paid at 7000 gives -10000, so the
            ' CUEDIFCAMCOBRO account is debited 10000 and the supplier credited. A positive
            ' difference debits the supplier and credits the CUEDIFCAMPAGO account. Zero never
            ' reaches the loop, so ELSE only sees positive values.
            dr = cmd.ExecuteReader
            Dim miMensaje As String = ""
            Dim contador As Long
            Try
                dr.Read()
                ' One Read gets @CONTADOR, the number of applications posted, from the batch's
                ' only result set.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed before Commit or Rollback uses the connection.
                dr.Close()
            End Try

            ' The same three messages as for collections, chosen by the count and by
            ' detalleDevolucion.
            If contador = 0 Then
                miMensaje = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                miMensaje = "Se han Integrado " & contador & " Comprobantes..."
            Else
                miMensaje = "Registros Generados..."
            End If

            ' Commit also runs with a zero count, which leaves nothing changed.
            myTrans.Commit()
            Return miMensaje
        Catch ex As Exception
            ' The message box blocks until closed, and the rollback is tried afterwards.
            MsgBox(ex.ToString)
            Try
                ' If the rollback fails as well, that error is swallowed, and the error text below
                ' is still returned.
                myTrans.Rollback("DifCambioPagos")
            Catch exRollback As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' This line is reached after a successful rollback, or after a failed one whose
            ' transaction or connection is gone.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The connection is closed on every path, including both returns above.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
