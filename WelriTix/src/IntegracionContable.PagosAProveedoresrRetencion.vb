Imports BD
Imports Funcion
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Variables"
    ''' <summary>
    ''' When True, a successful run of PagosAProveedoresrRetencion or
    ''' PagosAProveedoresAplicacionUltimo reports how many entries it created. When False, they
    ''' report a generic message. It is read only after the count comes back, so it must be set
    ''' before calling them.
    ''' </summary>
    Public detalleDevolucion As Boolean
#End Region


#Region "Pagos No Efectivos"


    ''' <summary>
    ''' Posts one accounting entry per retention payment of the company that is not yet integrated.
    ''' A single SQL batch gathers the debit side per payment, merges it with the credit side,
    ''' writes MOVIASIENTO, MOVIASIENTOMOVI and MOVIASIENTODET rows, and counts the entries.
    ''' Everything runs in one transaction, so either all entries are committed or none are.
    ''' condicionesPagos is spliced after existing AND clauses and must be empty or start with AND.
    ''' condicionesNotaCredito follows FROM PAGONOTACREDITO NC and must be empty or a WHERE clause.
    ''' The return value is a message for the user.
    ''' </summary>
    Public Function PagosAProveedoresrRetencion(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesPagos As String, ByVal condicionesNotaCredito As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' Today's selling quotes of the main currency are read from the first row. This runs
        ' before the Try, so a missing row or column raises an exception to the caller instead of
        ' producing the error message below.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The quote is kept as text because it is inlined into the SQL below as a numeric literal.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Thousands dots are stripped first and then the decimal comma becomes a dot: "1.234,50"
        ' turns into "1234,50" and then "1234.50". Doing the two Replace calls in the other order
        ' would delete the decimal point as well.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second selling quote gets the same conversion. Both values end up in every
        ' MOVIASIENTO header as COTIZACION1 and COTIZACION2.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch first fills @TABLA with one debit row (ORDEN 1) per payment on the supplier's
        ' account. Only payments of type 'RET' qualify, and their supplier and payment type must
        ' have accounts and their voucher type must not be a credit note. Payments are skipped if
        ' their cheques were debited under a debit type without an account, or if their credit
        ' notes carry IVA without CUENTAHABER. The amount is IMPORTE times COTIZACION1 summed per
        ' payment, and the date prefers FECHARETENCION over FECHAPAGO.
        sql = ""
        ' The second cursor adds one credit row (ORDEN 2) per payment and payment-type account to
        ' those debits, sorted by payment and then ORDEN. Each new payment code opens a header,
        ' numbered as MAX plus one with the cost centre looked up from the branch, and adds a
        ' MOVIASIENTOMOVI link. Lines are rounded to whole units, and when the payment's rows end
        ' the gap goes onto its last line. Example: debit 1000.4 gives 1000, credits 600.6 and
        ' 399.7 give 601 and 400, so that last line gains 1 in IMPORTEDEBE.
        sql = " DECLARE @CODPAGANZA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CUENTACONTABLE NUMERIC(18), " & vbCrLf & _
              " @NUMCOMPROBANTE CHAR(20), @FECHA DATETIME, @CODSUCURSAL NUMERIC(9), @ORDEN INT " & vbCrLf & _
              " DECLARE @TABLA TABLE(ORDEN INT, CODPAGANZA NUMERIC(18), IMPORTE NUMERIC(18,5), CUENTADEBE NUMERIC(18), " & vbCrLf & _
              " NUMCOMPROBANTE CHAR(20) COLLATE Modern_Spanish_CI_AS, NUMRETENCION CHAR(20) COLLATE Modern_Spanish_CI_AS, FECHA DATETIME, CODSUCURSAL NUMERIC(9), " & vbCrLf & _
              " PROV VARCHAR(80) COLLATE Modern_Spanish_CI_AS, TIPOASIENTO INT) " & vbCrLf & _
              " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), " & vbCrLf & _
              " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbCrLf & _
              " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbCrLf & _
              " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbCrLf & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @PROV VARCHAR(80) " & vbCrLf & _
              " DECLARE @TIPOASIENTO INT " & vbCrLf & _
              " DECLARE @NUMRETENCION CHAR(20) " & vbCrLf & _
              " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
              " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @CODANTERIOR = 0 " & vbCrLf & _
              " /*DEBE*/ " & vbCrLf & _
              " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbCrLf & _
              " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbCrLf & _
              " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ISNULL(P.NUMERORETENCION,'')) AS NUMRETENCION, COALESCE(MAX(P.FECHARETENCION), MAX(P.FECHAPAGO)) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR,  " & vbCrLf & _
              " 0 AS TIPOASIENTO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON  P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND TP.NUMTIPOPAGO = 'RET' " & vbCrLf & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS AND P.CODTIPOPAGO=20) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.NUMCUENTA=D.NUMCUENTA " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " " & condicionesPagos & " " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS " & vbCrLf & _
              " OPEN CURSORPAGODEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @NUMRETENCION, @FECHA, @CODSUCURSAL, @PROV, @TIPOASIENTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO @TABLA (ORDEN, CODPAGANZA, IMPORTE, CUENTADEBE, NUMCOMPROBANTE, NUMRETENCION,  FECHA, CODSUCURSAL, PROV, TIPOASIENTO) " & vbCrLf & _
              " VALUES(1, @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @NUMRETENCION, @FECHA, @CODSUCURSAL, @PROV, @TIPOASIENTO) " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @NUMRETENCION,  @FECHA, @CODSUCURSAL, @PROV, @TIPOASIENTO " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORPAGODEBE " & vbCrLf & _
              " DEALLOCATE CURSORPAGODEBE " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
              " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
              " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(ORDEN) AS ORDEN, 1 AS COLUMNA,  SUM(IMPORTE) AS IMPORTE, " & vbCrLf & _
              " MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODPAGANZA) AS CODPAGANZA, " & vbCrLf & _
              " MAX(NUMCOMPROBANTE) COLLATE Modern_Spanish_CI_AS AS NUMCOMPROBANTE, MAX(NUMRETENCION) COLLATE Modern_Spanish_CI_AS AS NUMRETENCION,  MAX(FECHA) AS FECHAPAGO, " & vbCrLf & _
              " MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(PROV) COLLATE Modern_Spanish_CI_AS AS PROVEEDOR, MAX(TIPOASIENTO) " & vbCrLf & _
              " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODPAGANZA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*HABER */ " & vbCrLf & _
              " /*TIPO PAGO <> 'CHE' <> Nota de Credito <> EFECTIVO*/ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 3 AS COLUMNA, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ISNULL(P.NUMERORETENCION,'')) AS NUMRETENCION, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR,  " & vbCrLf & _
              " 0 AS TIPOASIENTO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " " & condicionesPagos & " " & vbCrLf & _
              " AND TP.NUMTIPOPAGO = 'RET' " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC  " & condicionesNotaCredito & " ) " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.NUMCUENTA=D.NUMCUENTA " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbCrLf & _
              " ORDER BY CODPAGANZA, ORDEN " & vbCrLf & _
              " OPEN CURSORMOVIASIENTO " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbCrLf & _
              " @NUMCOMPROBANTE, @NUMRETENCION, @FECHA, @CODSUCURSAL, @PROV, @TIPOASIENTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF  @CODANTERIOR <> @CODPAGANZA " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SET @COMENTARIO = SUBSTRING('Rec. Nº: ' + RTRIM(@NUMCOMPROBANTE) +' | Ret: ' + ISNULL(RTRIM(@NUMRETENCION),'') +' - ' + RTRIM(@PROV),1,80)" & vbCrLf & _
              " SET @CODANTERIOR = @CODPAGANZA " & vbCrLf & _
              " SET @SUMADEBE = 0 " & vbCrLf & _
              " SET @SUMAHABER = 0 " & vbCrLf & _
              " SET @DIFERENCIA = 0 " & vbCrLf & _
              " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODPAGANZAS, CODASIENTO) " & vbCrLf & _
              " VALUES (@CODPAGANZA, @CODASIENTO) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF  @ORDEN = 1 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
              " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbCrLf & _
              " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbCrLf & _
              " @NUMCOMPROBANTE, @NUMRETENCION, @FECHA, @CODSUCURSAL, @PROV, @TIPOASIENTO " & vbCrLf & _
              " IF  @@FETCH_STATUS <> 0 OR @CODANTERIOR <> @CODPAGANZA " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbCrLf & _
              " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
              " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' Receives @CONTADOR, the number of MOVIASIENTO headers the batch inserted.
        Dim CantComprobantes As Long
        Try
            '----------------- Apertura de Transacción ----------------------
            ser = New ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation works only if the database allows it; otherwise the batch fails
            ' and ends in the Catch. "IntegracionPagos" is the name passed to Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionPagos")
            ' The command must be enlisted in myTrans, because SqlClient refuses to execute a
            ' command on a connection with a pending local transaction unless it is given that
            ' transaction.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds: 5000 * 60 = 300000 seconds, so the client practically
            ' never cuts the cursor loops short.
            cmd.CommandTimeout = 5000 * 60
            ' Only the final SELECT @CONTADOR produces a result set; the inserts and updates
            ' before it return just row counts.
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Try
                ' If Read finds no row, reading CONTADOR throws, and the rethrow sends it to the
                ' outer Catch, which rolls everything back. The reader is closed in Finally
                ' because Commit cannot run while a reader is open on the connection.
                dr.Read()
                CantComprobantes = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try
            ' A count of zero still commits; nothing was written, so the transaction is empty.
            If CantComprobantes = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                If detalleDevolucion Then
                    mensaje = "Se han Integrado " & CantComprobantes & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If
            '------------- Confirmamos la Transacción ----------
            myTrans.Commit()
            ' The message is returned only after Commit succeeds; a failing Commit goes to the
            ' Catch instead.
            Return mensaje
        Catch ex As Exception
            ' Shows the full exception text to the user before rolling back.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given to BeginTransaction. If the rollback itself throws,
                ' the inner Catch swallows it.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionPagos")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Every failure path ends with this same message, whether or not the rollback worked.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path out of the Try, including after the returns above, so the
            ' connection from ser.Abrir is handed back to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try

    End Function


#End Region

End Class
End Namespace
