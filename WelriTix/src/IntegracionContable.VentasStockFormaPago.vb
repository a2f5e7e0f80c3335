Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports WelriTix

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds sales-book entries for every sale the selection query returns. It reads the candidate
    ''' sales on one connection, then opens a second connection with a snapshot transaction. There
    ''' it seeds two counters from CONVENTAS and calls P_INSERTAR_LIBROVENTA once per candidate, in
    ''' date order. All inserts commit together or none do. The result is a status text: a count
    ''' message on success, or a fixed error text after the exception has been shown in a message
    ''' box.
    ''' </summary>
    Public Function VentasStockFormaPago(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CodCentroCosto As Long, ByVal CondicionesVentas As String, ByVal numTipoCliente As String) As String
        Dim libroventas As New GarnoVio.LibroVenta
        Dim codventas As Long
        Dim i As Integer
        Dim c As String = ""
        Dim comprobante As String
        Dim tcambio1 As String
        Dim tcambio2 As String
        Dim tcambio As String
        Dim CantVentasProcesadas As Long
        Dim msj As String
        Dim notiposcambio As Integer
        Dim nrocomprobante As Long
        Dim codigo_procesado As Long
        Dim notiposcambio_C As Integer
        Dim ifecha As Integer
        Dim ContSucursal As Integer
        Dim resultado As Integer
        Dim msj2 As String
        Dim msjformacobro As String
        Dim ContadorFC As Integer
        Dim Msj3 As String
        Dim comproinformeferia As String = ""
        Dim mCompro As String
        Dim CuentaContable As String
        Dim Grupo As String
        Dim NumeroComprobanteAux As String
        Dim NumeroPagosContado As String
        ' sql, dt, ser, cnn, cmd, da, dr and myTrans are class-level fields shared with the other
        ' methods, so their previous contents are overwritten here; dt becomes a fresh table so no
        ' earlier rows mix in.
        sql = ""
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlClient.SqlConnection
        ' The connection used is the one returned by ser.Abrir; it is handed back to ser.Cerrar in
        ' the Finally below, before the integration opens its own connection.
        cnn = ser.Abrir
        ' CondicionesVentas is pasted unchanged into all three branches, so it must be empty or
        ' start with AND, and it may use only the aliases every branch has (V, S, CL, T, M); a
        ' reference to FC, CFC or TFC exists in the first branch only and makes the whole
        ' statement fail.
        sql = ""
        ' The three UNION ALL branches pick disjoint sales. The first takes ESTADO 0 with
        ' MODALIDADPAGO 0 and at least one collection whose TIPOFORMACOBRO has an account. The
        ' second takes ESTADO 0 with MODALIDADPAGO 1, and the third takes every ESTADO 1 sale. All
        ' branches need accounts on the client and voucher type, no product lacking CUENTAVENTA or
        ' CUENTAVENTAPUBLICO, and no CONVENTAS row yet. Collections repeat a sale once per
        ' payment, so the first branch groups by CODVENTA and wraps columns in MAX. Rows sort by
        ' date, then by NUMCOMPROBANTE as text ('100' before '99').
        sql = " SELECT MAX(V.CODVENTA) AS CODVENTA, " & vbCrLf & _
              " MAX(RTRIM(V.NUMVENTA)) AS NUMCOMPROBANTE, " & vbCrLf & _
              " MAX(V.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
              " MAX(V.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " MAX(V.CODCLIENTE) AS CODCLIENTE, " & vbCrLf & _
              " MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
              " CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECCOMPROBANTE, " & vbCrLf & _
              " MAX(CL.CODPLANCUENTA) AS CUENTADEBECREDITO, " & vbCrLf & _
              " MAX(T.CODPLANCUENTA) AS CUENTADEBECONTADO, " & vbCrLf & _
              " CASE WHEN (MAX(V.ESTADO)) <> 1 THEN 0 " & vbCrLf & _
              " ELSE 1 END AS ANULADO, " & vbCrLf & _
              " MAX(V.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
              " MAX(V.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
              " ISNULL(MAX((V.TIPOVENTA)), 0) AS TIPOIVA, " & vbCrLf & _
              " (MAX(V.MODALIDADPAGO)) AS MODALIDADPAGO, " & vbCrLf & _
              " RTRIM(MAX((CL.APELLIDO)))+ ' ' + RTRIM((MAX(CL.NOMBRE))) AS CLIENTE, MAX(CONVERT(INT, M.DECIMALES)) AS DECIMALES " & vbCrLf & _
              " FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE T, MONEDA M, " & vbCrLf & _
              " CAJAFACTURASCOBRADAS FC, CAJAFORMACOBRO CFC, TIPOFORMACOBRO TFC " & vbCrLf & _
              " WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND FC.CODVENTA = V.CODVENTA " & vbCrLf & _
              " AND CFC.CODINGRESO = FC.CODINGRESO " & vbCrLf & _
              " AND CFC.CODFORCOBRO = TFC.CODFORCOBRO " & vbCrLf & _
              " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & vbCrLf & _
              " VD.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAVENTA IS NULL OR P.CUENTAVENTAPUBLICO IS NULL) AND VD.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " AND V.ESTADO = 0 " & vbCrLf & _
              " " & CondicionesVentas & " " & vbCrLf & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " AND TFC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND V.MODALIDADPAGO = 0 " & vbCrLf & _
              " GROUP BY V.CODVENTA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " SELECT V.CODVENTA AS CODVENTA, " & vbCrLf & _
              " RTRIM(V.NUMVENTA) AS NUMCOMPROBANTE, " & vbCrLf & _
              " V.CODMONEDA AS CODMONEDA, " & vbCrLf & _
              " V.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
              " V.CODCLIENTE AS CODCLIENTE, " & vbCrLf & _
              " V.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
              " CAST(V.FECHAVENTA AS DATETIME) AS FECCOMPROBANTE, " & vbCrLf & _
              " CL.CODPLANCUENTA AS CUENTADEBECREDITO, " & vbCrLf & _
              " T.CODPLANCUENTA AS CUENTADEBECONTADO, " & vbCrLf & _
              " CASE WHEN (V.ESTADO) <> 1 THEN 0 " & vbCrLf & _
              " ELSE 1 END AS ANULADO, " & vbCrLf & _
              " V.COTIZACION1 AS COTIZACION1, " & vbCrLf & _
              " V.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
              " ISNULL((V.TIPOVENTA), 0) AS TIPOIVA, " & vbCrLf & _
              " (V.MODALIDADPAGO) AS MODALIDADPAGO, " & vbCrLf & _
              " RTRIM((CL.APELLIDO))+ ' ' + RTRIM((CL.NOMBRE)) AS CLIENTE, CONVERT(INT, M.DECIMALES) AS DECIMALES " & vbCrLf & _
              " FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE T, MONEDA M " & vbCrLf & _
              " WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & vbCrLf & _
              " VD.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAVENTA IS NULL OR P.CUENTAVENTAPUBLICO IS NULL) AND VD.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " AND V.ESTADO = 0 " & vbCrLf & _
              " " & CondicionesVentas & " " & vbCrLf & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " AND V.MODALIDADPAGO = 1 " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " SELECT V.CODVENTA AS CODVENTA, " & vbCrLf & _
              " RTRIM(V.NUMVENTA) AS NUMCOMPROBANTE, " & vbCrLf & _
              " V.CODMONEDA AS CODMONEDA, " & vbCrLf & _
              " V.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
              " V.CODCLIENTE AS CODCLIENTE, " & vbCrLf & _
              " V.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
              " CAST(V.FECHAVENTA AS DATETIME) AS FECCOMPROBANTE, " & vbCrLf & _
              " CL.CODPLANCUENTA AS CUENTADEBECREDITO, " & vbCrLf & _
              " T.CODPLANCUENTA AS CUENTADEBECONTADO, " & vbCrLf & _
              " CASE WHEN (V.ESTADO) <> 1 THEN 0 " & vbCrLf & _
              " ELSE 1 END AS ANULADO, " & vbCrLf & _
              " V.COTIZACION1 AS COTIZACION1, " & vbCrLf & _
              " V.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
              " ISNULL((V.TIPOVENTA), 0) AS TIPOIVA, " & vbCrLf & _
              " (V.MODALIDADPAGO) AS MODALIDADPAGO, " & vbCrLf & _
              " RTRIM((CL.APELLIDO))+ ' ' + RTRIM((CL.NOMBRE)) AS CLIENTE, CONVERT(INT, M.DECIMALES) AS DECIMALES " & vbCrLf & _
              " FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE T, MONEDA M " & vbCrLf & _
              " WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & vbCrLf & _
              " VD.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAVENTA IS NULL OR P.CUENTAVENTAPUBLICO IS NULL) AND VD.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " AND V.ESTADO = 1 " & vbCrLf & _
              " " & CondicionesVentas & " " & vbCrLf & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
              " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE "
        ' A failure here returns the error text before any transaction exists, so nothing is
        ' written; the Finally still runs on Exit Function. Timeouts are in seconds.
        Try
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 30000
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
            VentasStockFormaPago = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
        End Try
        ' All inserts share one snapshot transaction named IntegracionContableVentas on a new
        ' connection, while dt was read earlier outside it. Snapshot isolation must be allowed by
        ' the database; otherwise the first command fails and the Catch returns the error text.
        Try
            cmd = New SqlClient.SqlCommand
            ser = New ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' Seeds both counters in one round trip. @CODCONVENTA is the highest CODCONVENTAS in
            ' the whole table, and @NUMVENTACON is the highest NUMVENTA for this company with
            ' FECCOMPROBANTE between the conparametro inicio and fin. ISNULL turns no match into
            ' 0, so an empty period, or a company with no conparametro row, starts at 1.
            sql = " DECLARE @CODCONVENTA NUMERIC(25), " & vbCrLf & _
                  " @NUMVENTACON NUMERIC(18), @EMPRESA NUMERIC(9) " & vbCrLf & _
                  " declare @Inicio char(30), @Fin char(20) " & vbCrLf & _
                  " SET @EMPRESA = " & codEmpresa & "  " & vbCrLf & _
                  " set @Inicio = (select pa.inicio from conparametro pa where codempresa = @EMPRESA) " & vbCrLf & _
                  " set @Fin    = (select pa.fin from conparametro pa where codempresa = @EMPRESA)   " & vbCrLf & _
                  " SET @CODCONVENTA = (SELECT ISNULL(MAX(CODCONVENTAS),0) FROM CONVENTAS) " & vbCrLf & _
                  " SET @NUMVENTACON = (SELECT isnull(MAX(NUMVENTA), 0) AS maximo FROM CONVENTAS WHERE CODEMPRESA = @EMPRESA and FECCOMPROBANTE between @inicio and @fin) " & vbCrLf & _
                  " SELECT @CODCONVENTA AS CODCONVENTA, @NUMVENTACON AS NUMVENTACON "
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' The batch ends in a variable SELECT, so exactly one row comes back.
            dr.Read()
            nrocomprobante = dr.Item("NUMVENTACON")
            codigo_procesado = dr.Item("CODCONVENTA")
            ' The reader has to be closed before the same connection runs ExecuteNonQuery, since a
            ' connection allows only one open reader unless multiple active result sets are
            ' enabled.
            dr.Close()
            sql = ""
            ' Each row increments both counters before its call, so the first row gets the stored
            ' maximum plus one. For example, with 500 and 42 read above, three rows are sent as
            ' codes 501 to 503 and numbers 43 to 45. An empty dt skips the loop and still commits.
            For i = 0 To dt.Rows.Count - 1
                codigo_procesado = codigo_procesado + 1
                nrocomprobante = nrocomprobante + 1
                ' The @COMENTARIO text is 'F.Nº:', the sale number, a dash and the client name,
                ' cut to its first 80 characters when longer.
                c = "F.Nº:" & dt.Rows(i).Item("NUMCOMPROBANTE") & "-" & dt.Rows(i).Item("CLIENTE")
                If c.Length > 80 Then
                    c = c.Substring(0, 80)
                End If
                sql = ""
                ' Rates become text in the current culture and then a SQL numeric literal: the
                ' dots are removed and the comma becomes a dot, so 6.850,50 turns into 6850.50.
                ' This expects a comma decimal separator. A DBNull rate cannot be assigned to a
                ' String and throws, which rolls back the whole run.
                tcambio1 = dt.Rows(i).Item("COTIZACION1")
                tcambio1 = tcambio1.Replace(".", "")
                tcambio1 = tcambio1.Replace(",", ".")
                tcambio2 = dt.Rows(i).Item("COTIZACION2")
                tcambio2 = tcambio2.Replace(".", "")
                tcambio2 = tcambio2.Replace(",", ".")
                ' Arguments are positional and must follow the procedure's parameter order. Ids,
                ' rates, flags and both account codes are inlined; the query guarantees the
                ' accounts are not null. The number, date, client, description and client type go
                ' as parameters.
                sql = " DECLARE @RV INT " & vbCrLf & _
                      " EXEC @RV = [DBO].[P_INSERTAR_LIBROVENTA] " & vbCrLf & _
                      " " & codigo_procesado & ", " & vbCrLf & _
                      " " & nrocomprobante & ", " & vbCrLf & _
                      " " & dt.Rows(i).Item("CODVENTA") & " , " & vbCrLf & _
                      " " & dt.Rows(i).Item("CODCOMPROBANTE") & " , " & vbCrLf & _
                      " " & dt.Rows(i).Item("CODSUCURSAL") & " , " & vbCrLf & _
                      " " & dt.Rows(i).Item("CODMONEDA") & ", " & vbCrLf & _
                      " " & dt.Rows(i).Item("CODCLIENTE") & ", " & vbCrLf & _
                      " @NUMCOMPROBANTE, " & vbCrLf & _
                      " @FECCOMPROBANTE, " & vbCrLf & _
                      " " & dt.Rows(i).Item("TIPOIVA") & " , " & vbCrLf & _
                      " " & tcambio1 & " , " & vbCrLf & _
                      " " & tcambio2 & " , " & vbCrLf & _
                      " " & CodCentroCosto & " , " & vbCrLf & _
                      " @CLIENTE, " & vbCrLf & _
                      " " & dt.Rows(i).Item("ANULADO") & " , " & vbCrLf & _
                      " @COMENTARIO, " & vbCrLf & _
                      " " & dt.Rows(i).Item("CUENTADEBECONTADO") & ", " & vbCrLf & _
                      " " & dt.Rows(i).Item("CUENTADEBECREDITO") & ", " & vbCrLf & _
                      " " & dt.Rows(i).Item("DECIMALES") & " , " & vbCrLf & _
                      " " & candecimalesimporte & " , " & vbCrLf & _
                      " " & dt.Rows(i).Item("MODALIDADPAGO") & " , " & vbCrLf & _
                      " " & codUsuario & ", " & vbCrLf & _
                      " " & codEmpresa & ", " & vbCrLf & _
                      " @NUMTIPOCLIENTE "
                cmd.CommandText = sql
                ' The same command object serves every row, so the previous row's parameters are
                ' removed first.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMCOMPROBANTE", "" & dt.Rows(i).Item("NUMCOMPROBANTE"))
                ' The date is sent as text in the current culture's format, which the server has
                ' to be able to parse.
                cmd.Parameters.AddWithValue("@FECCOMPROBANTE", "" & dt.Rows(i).Item("FECCOMPROBANTE"))
                cmd.Parameters.AddWithValue("@CLIENTE", "" & dt.Rows(i).Item("CLIENTE"))
                cmd.Parameters.AddWithValue("@COMENTARIO", c)
                ' A Nothing client type is sent as an empty string, because a parameter whose
                ' value is Nothing is not sent at all.
                cmd.Parameters.AddWithValue("@NUMTIPOCLIENTE", If(numTipoCliente, ""))
                cmd.CommandTimeout = 6000000
                ' A failure on any row jumps to the outer Catch, which rolls back every row
                ' already inserted in this run.
                cmd.ExecuteNonQuery()
            Next i
            msj = ""
            Try
                ' The reported count is the number of candidate rows; it equals the number of
                ' successful calls, because a failed call leaves the loop.
                If dt.Rows.Count > 0 Then
                    CantVentasProcesadas = dt.Rows.Count
                Else
                    CantVentasProcesadas = 0
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dr.Close()
            End Try
            ' With 0 rows the nothing-to-integrate text is returned, with 1 the singular text, and
            ' with 7, for example, 'Se han Integrado 7 Comprobantes...'.
            If CantVentasProcesadas = 0 Then
                msj = "No existen comprobantes para la integración!"
            ElseIf CantVentasProcesadas = 1 Then
                msj = "Se ha Integrado 1 Comprobante ..."
            Else
                msj = "Se han Integrado " & CantVentasProcesadas & " Comprobantes..."
            End If
            ' Commit happens before the result is set, so a failed commit ends in the Catch with
            ' the error text.
            myTrans.Commit()
            VentasStockFormaPago = msj

        Catch ex As Exception
            ' If Rollback itself throws (myTrans was not created in this call or has already
            ' finished), the inner Catch returns early only while myTrans still has a connection;
            ' every other path reaches the same error text below.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionContableVentas")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    VentasStockFormaPago = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            VentasStockFormaPago = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Runs the whole integration on the server through PA_PROCESAR_REGISTROS inside one snapshot
    ''' transaction. It passes a date range, an optional branch range, the company, user, amount
    ''' decimals, client type and cost centre. Empty inputs become the marker text NULL and are
    ''' later sent as database nulls. It returns a success text naming FechaDesde, or the same error
    ''' text as VentasStockFormaPago.
    ''' </summary>
    Public Function VentasStockFormaPagoTorvelix(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CodCentroCosto As Long, ByVal FechaDesde As String, ByVal FechaHasta As String, ByVal SucursalDesde As String, SucursalHasta As String, ByVal numTipoCliente As String) As String
        Dim libroventas As New GarnoVio.LibroVenta
        Dim codventas As Long
        Dim i As Integer
        Dim c As String = ""
        Dim comprobante As String
        Dim tcambio1 As String
        Dim tcambio2 As String
        Dim tcambio As String
        Dim CantVentasProcesadas As Long
        Dim msj As String
        Dim notiposcambio As Integer
        Dim nrocomprobante As Long
        Dim codigo_procesado As Long
        Dim notiposcambio_C As Integer
        Dim ifecha As Integer
        Dim ContSucursal As Integer
        Dim resultado As Integer
        Dim msj2 As String
        Dim msjformacobro As String
        Dim ContadorFC As Integer
        Dim Msj3 As String
        Dim comproinformeferia As String = ""
        Dim mCompro As String
        Dim CuentaContable As String
        Dim Grupo As String
        Dim NumeroComprobanteAux As String
        Dim NumeroPagosContado As String
        ' From here on, an empty string and the literal text NULL are treated alike: both end up
        ' as a database null.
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
        Try
            cmd = New SqlClient.SqlCommand
            ser = New ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            sql = ""
            ' With neither branch bound given, the batch inlines NULL for both and adds no branch
            ' parameters; if only one is given, the other goes through its parameter as DBNull.
            If SucursalDesde = "NULL" And SucursalHasta = "NULL" Then
                sql = " DECLARE @RV VARCHAR(500) " & vbCrLf & _
                " EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS] " & vbCrLf & _
                " @FECHADESDE, " & vbCrLf & _
                " @FECHAHASTA, " & vbCrLf & _
                " NULL , " & vbCrLf & _
                " NULL , " & vbCrLf & _
                " " & codEmpresa & ", " & vbCrLf & _
                " " & codUsuario & ", " & vbCrLf & _
                " " & candecimalesimporte & " , " & vbCrLf & _
                " @NUMTIPOCLIENTE, " & vbCrLf & _
                " " & CodCentroCosto & ", '' "
            Else
                sql = " DECLARE @RV VARCHAR(500) " & vbCrLf & _
                " EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS] " & vbCrLf & _
                " @FECHADESDE, " & vbCrLf & _
                " @FECHAHASTA, " & vbCrLf & _
                " @SUCURSALDESDE , " & vbCrLf & _
                " @SUCURSALHASTA , " & vbCrLf & _
                " " & codEmpresa & ", " & vbCrLf & _
                " " & codUsuario & ", " & vbCrLf & _
                " " & candecimalesimporte & " , " & vbCrLf & _
                " @NUMTIPOCLIENTE, " & vbCrLf & _
                " " & CodCentroCosto & ", '' "
                ' These parameters are added only here because only this SQL text names them.
                cmd.Parameters.AddWithValue("@SUCURSALDESDE", If(SucursalDesde = "NULL", CObj(DBNull.Value), CObj(SucursalDesde)))
                cmd.Parameters.AddWithValue("@SUCURSALHASTA", If(SucursalHasta = "NULL", CObj(DBNull.Value), CObj(SucursalHasta)))
            End If
            ' A time is appended so the range covers whole days: a from-date D is sent as 'D
            ' 00:00:00' and a to-date E as 'E 23:59:59'.
            cmd.Parameters.AddWithValue("@FECHADESDE", If(FechaDesde = "NULL", CObj(DBNull.Value), CObj(FechaDesde & " 00:00:00")))
            cmd.Parameters.AddWithValue("@FECHAHASTA", If(FechaHasta = "NULL", CObj(DBNull.Value), CObj(FechaHasta & " 23:59:59")))
            cmd.Parameters.AddWithValue("@NUMTIPOCLIENTE", If(numTipoCliente, ""))
            cmd.CommandText = sql
            cmd.CommandTimeout = 600000000
            cmd.ExecuteNonQuery()
            ' Only FechaDesde appears in the message; when it was empty, the message reads NULL.
            msj = "El proceso de integración de la fecha " & FechaDesde & " ha culminado satisfactoriamente!"
            myTrans.Commit()
            VentasStockFormaPagoTorvelix = msj

        Catch ex As Exception
            ' Same recovery as VentasStockFormaPago: show the exception, try the named rollback,
            ' and return the fixed error text.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionContableVentas")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    VentasStockFormaPagoTorvelix = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            VentasStockFormaPagoTorvelix = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
