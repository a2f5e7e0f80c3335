Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports GarnoVio.LibroVenta
Imports SentLibroCompra.LibroCompra
Namespace WelriTix
Partial Public Class IntegracionContable

    'Declaración de variables de cotizaciones

    Public Function PagosAProveedoresAplicacionUltimo(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesPagos As String, ByVal condicionesNotaCredito As String, ByVal Tipo As Byte) As String
        ' PagosAProveedoresAplicacionUltimo posts one accounting entry per pair of CODAPLICACION
        ' and CODCOMPRA that is not yet integrated. The debit goes on the supplier's CODPLANCUENTA
        ' and the credit on its CODPLANCTAANTICIPO, both for IMPMONPAGO times the payment's
        ' cotizacion1mr. Like PagosAProveedoresrRetencion, it runs one SQL batch in one
        ' transaction and returns a user message. Contador receives the number of entries created.
        ' condicionesPagos is spliced after AND clauses and must be empty or begin with AND.
        Dim Contador As Long

        dt = New DataTable
        ' Reads today's selling quotes for the main currency before the Try, so a missing quote
        ' row throws to the caller rather than producing the error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        ' Same text conversion as in the retention method: "3.500,25" becomes "3500,25" and then
        ' "3500.25", a literal T-SQL accepts for the NUMERIC variables.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        ' The second quote goes through the same two steps, dots first.
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch first stages one debit row per application and purchase in @TABLA. Payments
        ' are read through a DISTINCT derived table of PAGANZAS joined to supplier, branch and
        ' voucher type. The supplier needs both an account and an advance account, and the voucher
        ' must not be a credit note. A pair counts as integrated once MOVIASIENTOMOVI holds its
        ' CODAPLICACION with the same CODPAGOAFECTADA. COMENTAINFORME joins the receipt number,
        ' the purchase's numcompra and the supplier name.
        sql = ""
        ' The cursor merges staged debits (ORDEN 1) with credit rows (ORDEN 2), sorted by date,
        ' receipt, application, purchase and ORDEN. A change of CODAPLICACION or CODCOMPRA opens a
        ' header numbered as MAX plus one, with the @CENTROCOSTO parameter and no TIPO. It also
        ' writes a MOVIASIENTOMOVI row with CODAPLICACION and CODPAGOAFECTADA, which later runs
        ' check. RETNRO is '' in both selects, so every line's comment is COMENTAINFORME cut to 80
        ' characters. Rounding gaps go onto the pair's last line, as in the retention batch.
        sql = " DECLARE @CODAPLICACION NUMERIC(18), @IMPORTE NUMERIC(18,5), @CUENTACONTABLE NUMERIC(25), " & vbCrLf & _
              " @NUMCOMPROBANTE VARCHAR(30), @FECHA DATETIME, @CODSUCURSAL NUMERIC(9), @ORDEN INT " & vbCrLf & _
              " DECLARE @TABLA TABLE(ORDEN INT, CODAPLICACION NUMERIC(18), IMPORTE NUMERIC(18,5), CUENTADEBE NUMERIC(25), " & vbCrLf & _
              " NUMCOMPROBANTE VARCHAR(30) COLLATE MODERN_SPANISH_CI_AS , FECHA DATETIME, CODSUCURSAL NUMERIC(9), PROV VARCHAR(90) COLLATE MODERN_SPANISH_CI_AS, " & vbCrLf & _
              " COMENTAINFORME VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS, RETNRO VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS, CODCOMPRA NUMERIC(18), CODPAGOAFECTADA NUMERIC(18) ) " & vbCrLf & _
              " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODCOMPRAANTERIOR NUMERIC(18), @CODCOMPRA NUMERIC(18), @CODPAGOAFECTADA NUMERIC(18), " & vbCrLf & _
              " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbCrLf & _
              " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbCrLf & _
              " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbCrLf & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @PROV VARCHAR(90)  " & vbCrLf & _
              " DECLARE @COMENTAINFORME VARCHAR(180), @RETNRO VARCHAR (100) " & vbCrLf & _
              " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
              " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @CODANTERIOR = 0 " & vbCrLf & _
              " SET @CODCOMPRAANTERIOR = 0 " & vbCrLf & _
              " /*DEBE*/ " & vbCrLf & _
              " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbCrLf & _
              " SELECT ARP.CODAPLICACION AS CODAPLICACION, SUM(ARP.IMPmonpago * p.cotizacion1mr) AS IMPORTE, " & vbCrLf & _
              " MAX(P.CODPLANCUENTA)  AS CUENTADEBE, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " RTRIM(MAX(P.PROVEEDOR)) AS PROVEEDOR, " & vbCrLf & _
              "'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(MAX(P.PROVEEDOR)) AS COMENTAINFORME,  '' AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA " & vbCrLf & _
              " FROM APLICACIONRECIBOPAGO ARP, " & vbCrLf & _
              " ( select distinct p.codpaganzas,p.cotizacion1mr,pr.codplancuenta,PR.CODPLANCTAanticipo,tc.ncredito, " & vbCrLf & _
              " P.CODEMPRESA,P.NUMCOMPROBANTE,P.CODSUCURSAL, RTRIM((PR.APELLIDO)) + ' ' + RTRIM((PR.NOMBRE)) as proveedor, su.numsucursal from PAGANZAS p " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON p.CODPROVEEDOR = PR.CODPROVEEDOR  " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL  " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE ) p, sucursal su  " & vbCrLf & _
              " WHERE arp.codpaganzas = p.codpaganzas " & vbCrLf & _
              " and p.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND p.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND p.NCREDITO = 0 " & vbCrLf & _
              " " & _
              " and P.CODSUCURSAL = SU.CODSUCURSAL  " & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbCrLf & _
              " " & condicionesPagos & " " & vbCrLf & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbCrLf & _
              " OPEN CURSORPAGODEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @codcompra, @CODPAGOAFECTADA " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO @TABLA (ORDEN, CODAPLICACION, IMPORTE, CUENTADEBE, NUMCOMPROBANTE, FECHA, CODSUCURSAL, PROV, COMENTAINFORME, RETNRO, codcompra, CODPAGOAFECTADA) " & vbCrLf & _
              " VALUES(1, @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, SUBSTRING(@PROV,1,70), @COMENTAINFORME, @RETNRO, @codcompra, @CODPAGOAFECTADA) " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA  " & vbCrLf & _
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
              " MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODAPLICACION) AS CODAPLICACION, " & vbCrLf & _
              " MAX(rtrim(NUMCOMPROBANTE)) AS NUMCOMPROBANTE,  MAX(FECHA) AS FECHAPAGO, " & vbCrLf & _
              " MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(PROV)) AS PROVEEDOR, RTRIM(LTRIM(MAX(COMENTAINFORME))) AS COMENTAINFORME, RTRIM(LTRIM(MAX(RETNRO))) AS RETNRO, CODCOMPRA, max(CODPAGOAFECTADA) as CODPAGOAFECTADA " & vbCrLf & _
              " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODAPLICACION, codcompra " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*HABER */ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 1 AS COLUMNA, SUM(ARP.IMPMONPAGO * p.cotizacion1mr) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(P.CODPLANCTAANTICIPO) AS CUENTAHABER,  ARP.CODAPLICACION AS CODAPLICACION, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(P.proveedor)) AS PROVEEDOR, " & vbCrLf & _
              "'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(MAX(P.PROVEEDOR)) AS COMENTAINFORME,  '' AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA " & vbCrLf & _
              " FROM APLICACIONRECIBOPAGO ARP, " & vbCrLf & _
              " ( select distinct p.codpaganzas,p.cotizacion1mr,pr.codplancuenta,PR.CODPLANCTAanticipo,tc.ncredito, " & vbCrLf & _
              " P.CODEMPRESA,P.NUMCOMPROBANTE,P.CODSUCURSAL, RTRIM((PR.APELLIDO)) + ' ' + RTRIM((PR.NOMBRE)) as proveedor, su.numsucursal from PAGANZAS p " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON p.CODPROVEEDOR = PR.CODPROVEEDOR  " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL  " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE ) p, sucursal su  " & vbCrLf & _
              " WHERE arp.codpaganzas = p.codpaganzas " & vbCrLf & _
              " and p.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND p.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND p.NCREDITO = 0 " & vbCrLf & _
              " " & _
              " and P.CODSUCURSAL = SU.CODSUCURSAL  " & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbCrLf & _
              " " & condicionesPagos & " " & vbCrLf & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbCrLf & _
              " ORDER BY FECHAPAGO, NUMCOMPROBANTE, CODAPLICACION, CODCOMPRA, ORDEN, COLUMNA " & vbCrLf & _
              " OPEN CURSORMOVIASIENTO " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODAPLICACION, " & vbCrLf & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA  " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF  @CODANTERIOR <> @CODAPLICACION OR @CODCOMPRAANTERIOR <> @CODCOMPRA " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " /*SET @COMENTARIO = SUBSTRING('Aplicacion de Pago Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' +  RTRIM(@PROV),1,80) */ " & vbCrLf & _
              " SET @CODANTERIOR = @CODAPLICACION " & vbCrLf & _
              " SET @CODCOMPRAANTERIOR = @CODCOMPRA " & vbCrLf & _
              " SET @SUMADEBE = 0 " & vbCrLf & _
              " SET @SUMAHABER = 0 " & vbCrLf & _
              " SET @DIFERENCIA = 0 " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
              " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODAPLICACION, CODPAGOAFECTADA, CODASIENTO) " & vbCrLf & _
              " VALUES (@CODAPLICACION, @CODPAGOAFECTADA, @CODASIENTO) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF  @ORDEN = 1 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " /*SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)*/ " & vbCrLf & _
              " SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80) " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
              " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " IF @RETNRO <> ''  " & vbCrLf & _
              " BEGIN SET @COMENTARIO = SUBSTRING(@RETNRO + ' Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@PROV),1,80)  END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN  SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)   END " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbCrLf & _
              " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODAPLICACION, " & vbCrLf & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA " & vbCrLf & _
              " IF  @@FETCH_STATUS <> 0 OR @CODANTERIOR <> @CODAPLICACION OR @CODCOMPRAANTERIOR <> @CODCOMPRA" & vbCrLf & _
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

        'Permite controlar la transaccion
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Uses ReadCommitted here rather than the snapshot level of the retention method.
            ' "AnticipoPagos" is the name Rollback uses below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "AnticipoPagos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            ' 300000 seconds, the same client limit as 5000 * 60 in the retention method.
            cmd.CommandTimeout = 300000
            ' The only result set is the final SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            Dim msg As String = ""

            Try
                ' A missing row makes the CONTADOR lookup throw, and the rethrow reaches the outer
                ' Catch. The reader is still closed first, as Commit and Rollback require.
                dr.Read()
                Contador = (dr("CONTADOR"))


            Catch ex As Exception
                Throw

            Finally
                dr.Close()
            End Try

            ' Zero still commits the empty transaction.
            If Contador = 0 Then
                msg = "No existen comprobantes para la integración!"
            Else
                If detalleDevolucion Then
                    msg = "Se han Integrado " & Contador & " Comprobantes..."
                Else
                    msg = "Registros Generados..."
                End If

            End If


            'Confirma la transaccion
            myTrans.Commit()
            ' Assigning to the function name sets the return value; the Finally below still runs
            ' afterwards.
            PagosAProveedoresAplicacionUltimo = msg
        Catch ex As Exception

            ' Shows the full exception text to the user before rolling back.
            MsgBox(ex.ToString)
            Try
                ' Any exception from Rollback, including a NullReferenceException when myTrans is
                ' Nothing, lands in the inner Catch and is swallowed there.
                myTrans.Rollback("AnticipoPagos")
            Catch ex2 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    PagosAProveedoresAplicacionUltimo = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Overwrites whatever was set in the inner Catch, so every failure returns this one
            ' message.
            PagosAProveedoresAplicacionUltimo = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Closes the connection on every path out of the Try.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Runs the PA_PROCESAR_REGISTROS stored procedure for a date and branch range inside one
    ''' ReadCommitted transaction. It returns a completion message naming FechaDesde. Empty date or
    ''' branch arguments become the text "NULL", which is then sent to the database as NULL. The
    ''' procedure's own result is read but does not affect the message.
    ''' </summary>
    Public Function VentasStockFormaCobro(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CodCentroCosto As Long, ByVal FechaDesde As String, ByVal FechaHasta As String, ByVal SucursalDesde As String, ByVal SucursalHasta As String, _
                                          ByVal numTipoCliente As String, ByVal DesdeSucursal As String, ByVal HastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String) As String

        Dim libroVentas As GarnoVio.LibroVenta
        libroVentas = New GarnoVio.LibroVenta
        Dim msg As String = ""

        Dim Contador As Long
        Dim CantModulos As Integer
        Dim fecha, fechahoy As String
        fecha = ""

        ' "NULL" works as a sentinel: an empty argument is replaced with it here, and each test
        ' below compares against it. A caller passing the literal text "NULL" therefore gets the
        ' same database NULL.
        If FechaDesde = "" Then
            FechaDesde = "NULL"
        End If
        If FechaHasta = "" Then
            FechaHasta = "NULL"
        End If
        If SucursalDesde = "" Then
            SucursalDesde = "NULL"
        End If
        If SucursalHasta = "" Then
            SucursalHasta = "NULL"
        End If
        'Permite controlar la transaccion
        Try

            ' A fresh SqlCommand is needed because this method adds named parameters; on a reused
            ' command a second call would add @FechaDesde and the others again.
            cmd = New SqlCommand
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' "IntegracionContableVentas" is the name Rollback uses below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            sql = ""
            ' When both branch bounds are missing, the literal NULL is inlined into the call text.
            ' Otherwise the branch bounds go through @SucursalDesde and @SucursalHasta. Dates and
            ' client type are always parameters.
            If SucursalDesde = "NULL" And SucursalHasta = "NULL" Then

                ' Arguments are positional: FechaDesde, FechaHasta, the two branch bounds,
                ' codEmpresa, codUsuario, candecimalesimporte, @NumTipoCliente, CodCentroCosto and
                ' ''. The procedure's return code is selected as mensaje.
                sql = " DECLARE @RV integer  EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS]  @FechaDesde,  @FechaHasta,  " & SucursalDesde & " ,  " & SucursalHasta & " ,  " & codEmpresa & ",  " & codUsuario & ",  " & candecimalesimporte & " ,  @NumTipoCliente,  " & CodCentroCosto & ", ''  select @RV as mensaje  "

            Else

                sql = " DECLARE @RV integer EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS]  @FechaDesde,  @FechaHasta,  @SucursalDesde ,  @SucursalHasta ,  " & codEmpresa & ",  " & codUsuario & ",  " & candecimalesimporte & " ,  @NumTipoCliente,  " & CodCentroCosto & ", ''  select @RV as mensaje  "

            End If
            ' Sentinels map back to DBNull. Other values are strings, so AddWithValue sends dates
            ' and branch codes as nvarchar.
            cmd.Parameters.AddWithValue("@FechaDesde", If(FechaDesde = "NULL", CObj(DBNull.Value), CObj(FechaDesde)))
            cmd.Parameters.AddWithValue("@FechaHasta", If(FechaHasta = "NULL", CObj(DBNull.Value), CObj(FechaHasta)))
            ' Both branch parameters are added even when the inlined-NULL text does not reference
            ' them; SQL Server accepts declared parameters that go unused.
            cmd.Parameters.AddWithValue("@SucursalDesde", If(SucursalDesde = "NULL", CObj(DBNull.Value), CObj(SucursalDesde)))
            cmd.Parameters.AddWithValue("@SucursalHasta", If(SucursalHasta = "NULL", CObj(DBNull.Value), CObj(SucursalHasta)))
            ' Sends an empty string when numTipoCliente is Nothing, since a parameter whose value
            ' is Nothing would go out without any value.
            cmd.Parameters.AddWithValue("@NumTipoCliente", If(numTipoCliente, ""))

            cmd.CommandText = sql
            ' 600000000 seconds, so the client practically never times out the procedure.
            cmd.CommandTimeout = 600000000
            dr = cmd.ExecuteReader
            Dim men As String = 0
            Try
                dr.Read()
                ' Success is judged only by whether an exception occurs; the value read into men
                ' is not part of the returned message.
                men = dr("mensaje")

            Catch ex As Exception
                Throw

            Finally
                dr.Close()
            End Try

            ' With an empty FechaDesde, the message shows the sentinel text NULL, since FechaDesde
            ' was replaced above.
            msg = "El proceso de integración de la fecha " & FechaDesde & " ha culminado satisfactoriamente!"

            'Confirma la transaccion
            myTrans.Commit()
            ''Devuelve valores
            VentasStockFormaCobro = msg
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rolls back by transaction name. A failing rollback is caught and swallowed by
                ' the inner Catch.
                myTrans.Rollback("IntegracionContableVentas")
            Catch ex2 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    VentasStockFormaCobro = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Every failure ends with this message, overriding the assignment in the inner Catch.
            VentasStockFormaCobro = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Hands the connection back to ser.Cerrar on every path out of the Try.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
