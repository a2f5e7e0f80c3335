Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

    'Ventas Stock 
    Public Function VentasStock(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, _
    ByVal codCentroCosto As Long, ByVal CondicionesVentas As String, ByVal CODSUCURSAL As Long) As String
        ' The LibroVenta object is used only to obtain the starting number for this run's
        ' accounting records.
        Dim oLibroVenta As New GarnoVio.LibroVenta
        Dim numVentaCon As Long
        ' numVentaCon becomes @NUMVENTACON in the batch. It is the first value written to
        ' CONVENTAS.NUMVENTA and goes up by one for each sale processed, so with 100 and three
        ' sales the numbers are 100, 101 and 102.
        numVentaCon = oLibroVenta.NuevaVenta(codEmpresa)

        ' Contador takes the number of integrated sales from the single CONTADOR column that the
        ' batch selects at its very end.
        Dim Contador As Long

        ' The whole integration runs as one T-SQL batch on the server. An outer cursor walks the
        ' pending sales. For each sale it inserts one CONVENTAS header and one MAGICIVA row per
        ' VAT rate, one credit CONVENTASDETALLE line per product sales account and one debit line.
        ' It then updates the header with the totals. Argument values and numVentaCon are written
        ' into the text as literals.
        sql = ""
        ' A sale is picked only if it belongs to the company, its ESTADO is not 5, and both its
        ' customer and voucher type have an account. No detail product may lack CUENTAVENTA, and
        ' the sale may not have a CONVENTAS row yet, so integrated sales are skipped on later
        ' runs. CondicionesVentas is appended as SQL after these conditions, with every FECHA
        ' turned into V.FECHAVENTA, so it must be empty or begin a valid continuation such as AND.
        ' Rows come ordered by date, then number.
        sql = " DECLARE @CODVENTA NUMERIC(18),@NUMVENTA CHAR(20),@CODMONEDA NUMERIC(18) " & _
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
              " DECLARE @CODCLIENTE NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & _
              " DECLARE @CUENTADEBECREDITO NUMERIC(18), @CUENTADEBECONTADO NUMERIC(18) " & _
              " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & _
              " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
              " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " & _
              " DECLARE @ANULADO INTEGER, @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
              " DECLARE @TIPOIVA INTEGER, @MODALIDADPAGO INTEGER, @PORCENTAJEIVA NUMERIC(18,5) " & _
              " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
              " DECLARE @EMPRESA NUMERIC(18), @USUARIO NUMERIC(18) " & _
              " DECLARE @CONTADOR NUMERIC(18), @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
              " DECLARE @TOTALFACTURA NUMERIC(18,5), @CODCONVENTA NUMERIC(18), @NUMVENTACON NUMERIC(18) " & _
              " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
              " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CUENTADEBE NUMERIC(18) " & _
              " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & _
              " DECLARE @CUENTAVENTADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & _
              " DECLARE @CLIENTE VARCHAR(80), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIVA NUMERIC(18,5), " & _
              " @MODALIDADPAGOVENTA INT, @RUCCLIENTE VARCHAR(30), @CODCLIENTEMOSTRADOR NUMERIC(18) " & _
              " SET @EMPRESA =  " & codEmpresa & " " & _
              " SET @USUARIO =   " & codUsuario & " " & _
              " SET @CONTADOR = 0 " & _
              " SET @NUMVENTACON =  " & numVentaCon & " " & _
              " SET @CENTROCOSTO =    " & codCentroCosto & " " & _
              " SET @CODCLIENTEMOSTRADOR = (SELECT CLIENTE FROM VENTASCONFIG WHERE CODEMPRESA = @EMPRESA) " & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & _
              " SET @CONLINEA = 0 " & _
              " DECLARE CURSORVENTA CURSOR STATIC FOR  " & _
              " SELECT V.CODVENTA AS CODVENTA,  " & _
              " V.NUMVENTA AS NUMCOMPROBANTE, " & _
              " V.CODMONEDA AS CODMONEDA, " & _
              " CASE WHEN S.CODSUCURSALPERTENECE IS NOT NULL THEN " & _
              " S.CODSUCURSALPERTENECE " & _
              " ELSE V.CODSUCURSAL END AS CODSUCURSAL, " & _
              " V.CODUSUARIO AS CODUSUARIO, " & _
              " V.CODCLIENTE AS CODCLIENTE, " & _
              " RTRIM(CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & _
              " V.CODCOMPROBANTE AS CODCOMPROBANTE, V.FECHAVENTA AS FECCOMPROBANTE, " & _
              " CL.CODPLANCUENTA AS CUENTADEBECREDITO, T.CODPLANCUENTA AS CUENTADEBECONTADO, " & _
              " CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO, " & _
              " V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & _
              " ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, " & _
              " V.MODALIDADPAGO AS MODALIDADPAGO, ISNULL(RTRIM(CL.RUC),'') AS RUC " & _
              " FROM VENTAS V " & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN CLIENTES CL ON  V.CODCLIENTE = CL.CODCLIENTE " & _
              " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
              " WHERE V.CODEMPRESA = @EMPRESA " & _
              " AND V.ESTADO <> 5 " & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & _
              " AND T.CODPLANCUENTA IS NOT NULL " & _
              " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & _
              " VD.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAVENTA IS NULL AND VD.CODVENTA = V.CODVENTA) = 0 " & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA ) = 0 " & _
              " " & CondicionesVentas.Replace("FECHA", "V.FECHAVENTA") & " " & _
              " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE " & _
              " SET @CODCONVENTA = (SELECT ISNULL(MAX(CODCONVENTAS),0) + 1 FROM CONVENTAS) " & _
              " OPEN CURSORVENTA " & _
              " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " & _
              " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " & _
              " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " & _
              " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " SET @COMENTARIOD = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " & _
              " SET @COMENTARIOH = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " & _
              " SET @CONTADOR = @CONTADOR + 1 " & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE " & _
              " CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
              " IF @DECIMALES = 0 " & _
              " BEGIN " & _
              " SET @CANDECIMALES = 0 " & _
              " END " & _
              " ELSE " & _
              " BEGIN " & _
              " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & _
              " END " & _
              " /* Modalidad de Pago */" & _
              " IF @MODALIDADPAGO = 0 " & _
              " BEGIN " & _
              " SET @MODALIDADPAGOVENTA = 10 " & _
              " END " & _
              " ELSE " & _
              " BEGIN " & _
              " SET @MODALIDADPAGOVENTA = 20 " & _
              " END" & _
              " /* Ruc - Cliente Mostrador */" & _
              " IF @RUCCLIENTE = '' " & _
              " BEGIN " & _
              " SET @CODCLIENTE = @CODCLIENTEMOSTRADOR " & _
              " END " & _
              " /*ConVentas*/ " & _
              " INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & _
              " CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & _
              " NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & _
              " IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & _
              " CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION, MODALIDADPAGO, TIPODOCUMENTO, TIPOTRANSACCION) " & _
              " VALUES(@CODCONVENTA, @CODVENTA, @NUMVENTACON, @USUARIO, @EMPRESA, @CODCOMPROBANTE, @CODSUCURSAL, " & _
              " @CODMONEDA, @CODCLIENTE, NULL, NULL, @COMENTARIOD, @COMENTARIOH, @NUMVENTA, @FECHACOMPROBANTE, " & _
              " @TIPOIVA, 0, 0, 0, 0, @COTIZACION1, @COTIZACION2, GETDATE(), 0, @CENTROCOSTO, 0, 0, @ANULADO, 0, @MODALIDADPAGOVENTA, 1, 1) " & _
              " SET @TOTALEXE = 0 " & _
              " SET @TOTALGRA = 0 " & _
              " SET @TOTALIVA = 0 " & _
              " SET @IMPORTEBASEIMPONIBLE = 0 " & _
              " /*Magic Iva*/ " & _
              " DECLARE CURSORIVA CURSOR STATIC FOR " & _
              " SELECT MAX(I.CODIVA) AS CODIVA, " & _
              " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " & _
              " FROM VENTASDETALLE VED " & _
              " WHERE VD.IVA <> 0 AND VED.CODVENTA = @CODVENTA " & _
              " AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA = 0),0) " & _
              " + ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA  * VED.CANTIDADENVASE * VED.[DESC] / 100))) " & _
              " FROM VENTASDETALLE VED " & _
              " WHERE VD.IVA <> 0 AND VED.CODVENTA = @CODVENTA " & _
              " AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA > 0),0) AS IMPORTE, " & _
              " ISNULL((SELECT SUM(((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / II.COHEFICIENTE) * VED.IVA / 100)) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN IVA II ON VED.IVA = II.PORCENTAJEIVA AND II.CODEMPRESA = @EMPRESA " & _
              " WHERE VED.IVA <> 0 AND VED.CODVENTA = @CODVENTA AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA = 0),0) " & _
              " + ISNULL((SELECT SUM(((((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100)) / II.COHEFICIENTE) * VED.IVA / 100)) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN IVA II ON VED.IVA = II.PORCENTAJEIVA AND II.CODEMPRESA = @EMPRESA " & _
              " WHERE VED.IVA <> 0 AND VED.CODVENTA = @CODVENTA AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA > 0),0) " & _
              " AS IMPUESTO " & _
              " FROM VENTASDETALLE VD " & _
              " INNER JOIN IVA I ON  VD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & _
              " WHERE VD.IVA <> 0 AND VD.CODVENTA = @CODVENTA " & _
              " GROUP BY VD.IVA " & _
              " OPEN CURSORIVA " & _
              " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & _
              " VALUES(@CODIVA,ROUND(@IMPORTESIVA, @CANDECIMALES),@CODCONVENTA,ROUND(@IMPUESTO, @CANDECIMALES)) " & _
              " SET  @TOTALGRA =  @TOTALGRA + ROUND(@IMPUESTO, @CANDECIMALES) " & _
              " SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " & _
              " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & _
              " END " & _
              " CLOSE CURSORIVA " & _
              " DEALLOCATE CURSORIVA " & _
              " SET @CONLINEA = 0 " & _
              " /*Haber*/ " & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
              " SELECT MAX(P.CUENTAVENTA) AS CUENTAVENTA, " & _
              " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND VED.CODVENTA =  @CODVENTA " & _
              " AND VED.IVA = 0 AND VED.CANTIDADMINIMA = 0), 0) " & _
              " +  ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100))) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND VED.CODVENTA =  @CODVENTA " & _
              " AND VED.IVA = 0 AND VED.CANTIDADMINIMA > 0), 0) " & _
              " AS IMPORTEEXENTA, " & _
              " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) " & _
              " / I.COHEFICIENTE)) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              " INNER JOIN IVA I ON VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & _
              " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
              " AND VED.CODVENTA =  @CODVENTA " & _
              " AND VED.IVA <> 0 AND VED.CANTIDADMINIMA = 0), 0) " & _
              " +  ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE )-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100)) " & _
              " / I.COHEFICIENTE)) " & _
              " FROM VENTASDETALLE VED " & _
              " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              " INNER JOIN IVA I ON VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & _
              " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
              " AND VED.CODVENTA =  @CODVENTA " & _
              " AND VED.IVA <> 0 AND VED.CANTIDADMINIMA > 0 ), 0) " & _
              " AS IMPORTEGRAVADA " & _
              " FROM VENTASDETALLE VD " & _
              " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE VD.CODVENTA =  @CODVENTA " & _
              " GROUP BY VD.CODVENTA, P.CUENTAVENTA " & _
              " OPEN CURSORDETALLE " & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " SET @CONLINEA = @CONLINEA + 1 " & _
              " /*ConVentasDetalle*/ " & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & _
              " VALUES (@CODCONVENTA, @CONLINEA, @CUENTAVENTADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES),  " & _
              " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOH ) " & _
              " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & _
              " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & _
              " SET  @IMPORTEBASEIMPONIBLE = @IMPORTEBASEIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & _
              " END " & _
              " CLOSE CURSORDETALLE " & _
              " DEALLOCATE CURSORDETALLE " & _
              " SET @CONLINEA = @CONLINEA + 1 " & _
              " IF @MODALIDADPAGO = 0 " & _
              " BEGIN " & _
              " SET @CUENTADEBE = @CUENTADEBECONTADO " & _
              " END " & _
              " ELSE " & _
              " BEGIN " & _
              " SET @CUENTADEBE = @CUENTADEBECREDITO " & _
              " END " & _
              " /*Debe*/ " & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & _
              " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & _
              " VALUES (@CODCONVENTA,@CONLINEA, @CUENTADEBE, @TOTALEXE,@TOTALGRA , 0 ,@COMENTARIOD) " & _
              " /*Update de Conventas*/ " & _
              " UPDATE CONVENTAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALGRA, " & _
              " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @IMPORTEBASEIMPONIBLE " & _
              " WHERE CODCONVENTAS = @CODCONVENTA " & _
              " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " & _
              " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " & _
              " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " & _
              " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE " & _
              " SET @CODCONVENTA = @CODCONVENTA + 1 " & _
              " SET @NUMVENTACON = @NUMVENTACON + 1 " & _
              " END " & _
              " CLOSE CURSORVENTA " & _
              " DEALLOCATE CURSORVENTA " & _
              " SELECT @CONTADOR AS CONTADOR "
        Try
            ' ser.Abrir supplies the open connection actually used. The Finally block at the end
            ' hands it back to ser.Cerrar on every path.
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ' Every row the batch inserts, plus the audit record, belongs to this one transaction,
            ' so they commit or roll back together. The name is reused by the rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            ' CommandTimeout is in seconds, which leaves a long batch over many sales room to
            ' finish.
            cmd.CommandTimeout = 300000

            ' ExecuteReader runs the whole batch. The only rows it returns are from the closing
            ' SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            Dim str As String = ""

            Try
                dr.Read()
                ' CONTADOR is always present even when no sale matched, because @CONTADOR starts
                ' at 0.
                Contador = dr.Item("CONTADOR")
            Catch ex As Exception
                ' Rethrowing sends a read failure to the outer handler, which rolls back, so
                ' nothing is committed.
                Throw
            Finally
                ' The reader is closed before cmd is reused for the audit and before Commit, since
                ' the connection cannot run another command while it is open.
                dr.Close()
            End Try

            ' The message depends on the count: zero says nothing was pending, one uses the
            ' singular, and anything else includes the number.
            If Contador = 0 Then
                str = "No existen comprobantes para la integración!"
            ElseIf Contador = 1 Then
                str = "Se ha Integrado 1 Comprobante ..."
            Else
                str = "Se han Integrado " & Contador & " Comprobantes..."
            End If

            ' The audit entry is written only when at least one sale was integrated. It receives
            ' cmd, which is enlisted in the transaction.
            If Contador > 0 Then
                auditoria.InsertarMovimiento("INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(CODSUCURSAL), codEmpresa), _
                "INTEGRACION VENTAS-STOCK", "", "", cotizacion1, cotizacion2, fechaasiento, CStr(System.DateTime.Now), fechaDesde & " - " & fechaHasta, "", CStr(Contador), 1, 0, 0, codUsuario, _
                codEmpresa, cmd)
            End If


            ' Commit is reached only after the batch, the count read and the audit have all
            ' succeeded.
            myTrans.Commit()

            VentasStock = str
            Exit Function
        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                ' Rolling back by the transaction's name discards every header, tax row and line
                ' the batch inserted.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableVentas")
            Catch exc As Exception
                ' A failed rollback still ends with the same error message as a successful one.
                If Not myTrans.Connection Is Nothing Then
                    VentasStock = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try

            VentasStock = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' Cerrar also runs after the Exit Function statements in the Try and Catch blocks, so
            ' the connection is released on success and on failure.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
