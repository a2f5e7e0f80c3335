Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one SQL batch that posts a company's pending sales into CONVENTAS and MAGICIVA, then
    ''' runs that batch in a single transaction. It returns a Spanish status message instead of
    ''' throwing. The reading phase only adds text to the shared sql field. Nothing is written until
    ''' the read loop has finished, so a failure while reading leaves the database as it was.
    ''' </summary>
    Public Function Ventas(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String
        ' NuevaVenta supplies the first NUMVENTA value, which is then handed out one by one to the
        ' rows built in the loop.
        Dim libroVenta As New GarnoVio.LibroVenta
        sql = ""
        sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, " & _
              "       MAX(V.NUMVENTA) AS NUMCOMPROBANTE, " & _
              "       MAX(V.CODMONEDA) AS CODMONEDA, " & _
              "       MAX(V.CODSUCURSAL) AS CODSUCURSAL, " & _
              "       MAX(V.CODUSUARIO) AS CODUSUARIO, " & _
              "       MAX(V.CODEMPRESA) AS CODEMPRESA, " & _
              "       MAX(V.CODCLIENTE) AS CODCLIENTE, " & _
              "       MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
              "       MAX(V.FECHAVENTA) AS FECCOMPROBANTE, " & _
              "       MAX(CL.CODPLANCUENTA) AS CUENTADEBE, " & _
              "       MAX(P.CUENTAVENTA) AS CUENTAHABER, " & _
              "       ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA) " & _
              "               FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & _
              "               WHERE VE.CODVENTA = VED.CODVENTA " & _
              "                 AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              "                 AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
              "                 AND VE.CODVENTA = MAX(V.CODVENTA) " & _
              "                 AND VED.IVA = 0 " & _
              "               GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEEXENTA, " & _
              "       ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA) " & _
              "               FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & _
              "               WHERE VE.CODVENTA = VED.CODVENTA " & _
              "                 AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              "                 AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
              "                 AND VE.CODVENTA = MAX(V.CODVENTA) " & _
              "                 AND VED.IVA <> 0 " & _
              "               GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEGRAVADA, " & _
              "       ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA * VED.IVA / 100) " & _
              "               FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & _
              "               WHERE VE.CODVENTA = VED.CODVENTA " & _
              "                 AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
              "                 AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
              "                 AND VE.CODVENTA = MAX(V.CODVENTA) " & _
              "                 AND VED.IVA <> 0 " & _
              "               GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEIVA, " & _
              "       0 AS IMPORTERETENCION, " & _
              "       CASE WHEN MAX(V.ESTADO) <> 1 THEN 0 ELSE 1 END AS ANULADO, " & _
              "       MAX(V.COTIZACION1) AS COTIZACION1, " & _
              "       MAX(V.COTIZACION2) AS COTIZACION2, " & _
              "       ISNULL(MAX(V.TIPOVENTA), 0) AS TIPOIVA, " & _
              "       MAX(V.MODALIDADPAGO) AS MODALIDADPAGO " & _
              "FROM VENTAS V, " & _
              "     SUCURSAL S, " & _
              "     CLIENTES CL, " & _
              "     VENTASDETALLE VD, " & _
              "     PRODUCTOS P " & _
              "WHERE V.CODCLIENTE = CL.CODCLIENTE" & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL" & _
              " AND V.CODVENTA = VD.CODVENTA " & _
              " AND VD.CODPRODUCTO = P.CODPRODUCTO" & _
              " AND V.CODEMPRESA = " & codEmpresa & _
              " AND S.NUMSUCURSAL " & sucursal & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & _
              " AND P.CUENTAVENTA IS NOT NULL " & _
              " AND V.ESTADO = 0" & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & _
              condiciones & _
              "GROUP BY V.CODVENTA, P.CUENTAVENTA " & _
              "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE, V.CODVENTA "
        ' Two connections are opened because the main reader keeps cnn busy for the whole loop
        ' while the per-row MAGICIVA query needs its own. A SqlConnection without Multiple Active
        ' Result Sets allows only one open reader at a time.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            Dim codigoCab, numVenta As Long
            ' This is the starting key for new CONVENTAS rows. It is read once here and then
            ' raised in memory by one per row, so the keys within the batch are consecutive.
            codigoCab = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            numVenta = libroVenta.NuevaVenta(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The reader on cnn stays open through the loop. sql is emptied right after so the
            ' same field can collect the generated INSERT and UPDATE statements.
            dr = cmd.ExecuteReader
            sql = ""
            ' These lines turn comma-decimal text into a SQL literal in place, so "1.234,5"
            ' becomes "1234.5". The fields must hold comma-decimal text on entry, because a value
            ' that is already normalized loses its point: "12.5" becomes "125".
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            ' Fills the shared cuentaIva field from the company's CUENTAIVAHABER parameter.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVAHABER")
            ' idVenta remembers the sale of the previous row. contador holds the suffix the next
            ' extra row of that sale will get. Both carry across iterations.
            Dim idVenta As Long = 0
            Dim contador As Integer
            Dim numero As String = ""
            Do While dr.Read
                ' The column value is turned into text by the current culture, and the Replace
                ' pair then assumes "." thousands and "," decimals, so 1500,75 becomes "1500.75".
                ' The same rule holds for every amount and exchange rate read below.
                importeExenta = dr.Item("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr.Item("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                importeIva = dr.Item("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                ' The taxable base is the taxed net amount, without tax.
                importeBaseImponible = importeGravada
                tipoIva = dr.Item("TIPOIVA")
                importeRetencion = "0"
                cotizacion1 = dr.Item("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr.Item("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                cuentaH = dr.Item("CUENTAHABER")
                ' Rows of one sale arrive together because the ORDER BY keys are constant within a
                ' sale. On the second row contador is 2, so the row already queued under key
                ' codigoCab - 1 is renamed to number/1 and this row becomes number/2. A third row
                ' gets number/3. For example, sale 150 with three sales accounts yields 150/1,
                ' 150/2 and 150/3, while a single-account sale keeps plain 150.
                If idVenta = dr.Item("CODVENTA") Then
                    If contador = 2 Then
                        numero = dr.Item("NUMCOMPROBANTE") & "/" & 1
                        ' The batch runs in order, and this UPDATE follows the earlier row's
                        ' INSERT, so the row already exists when it is renamed.
                        sql &= "UPDATE CONVENTAS SET NUMCOMPROBANTE = '" & numero & "' WHERE CODCONVENTAS = " & codigoCab - 1 & " " & vbCrLf
                    End If
                    numero = dr.Item("NUMCOMPROBANTE") & "/" & contador.ToString
                    contador += 1
                Else
                    ' First row of a new sale: it keeps the plain number, and a later row of the
                    ' same sale will take suffix 2.
                    idVenta = dr.Item("CODVENTA")
                    numero = dr.Item("NUMCOMPROBANTE")
                    contador = 2
                End If
                ' One CONVENTAS row is added per query row, keyed by codigoCab. NUMVENTA advances
                ' per row, even inside one sale. The comments have their quotes doubled. Accounts
                ' and amounts go in as bare literals, and the date is the text its value converts
                ' to under the current culture.
                sql &= "INSERT INTO CONVENTAS(" & _
                       "CODCONVENTAS, " & _
                       "CODVENTA, " & _
                       "NUMVENTA, " & _
                       "CODUSUARIO, " & _
                       "CODEMPRESA, " & _
                       "CODCOMPROBANTE, " & _
                       "CODSUCURSAL, " & _
                       "CODMONEDA, " & _
                       "CODCLIENTE, " & _
                       "CUENTAH, " & _
                       "CUENTAD, " & _
                       "COMENTARIOD, " & _
                       "COMENTARIOH, " & _
                       "NUMCOMPROBANTE, " & _
                       "FECCOMPROBANTE, " & _
                       "TIPOIVA, " & _
                       "IMPORTEEXENTA, " & _
                       "IMPORTERETENCION, " & _
                       "IMPORTEGRABADA, " & _
                       "IMPORTEIVA, " & _
                       "COTIZACION1, " & _
                       "COTIZACION2, " & _
                       "FECGRA, " & _
                       "IMPORTEBASEIMPO, " & _
                       "CODCENTRO, " & _
                       "DESDETICKET, " & _
                       "HASTATICKET, " & _
                       "ANULADO, " & _
                       "ACCION" & _
                       ") VALUES(" & _
                       codigoCab & ", " & _
                       dr.Item("CODVENTA") & ", " & _
                       numVenta & ", " & _
                       codUsuario & " , " & _
                       codEmpresa & ", " & _
                       "" & _
                       dr.Item("CODCOMPROBANTE") & ", " & _
                       dr.Item("CODSUCURSAL") & ",  " & _
                       dr.Item("CODMONEDA") & ",  " & _
                       "" & _
                       dr.Item("CODCLIENTE") & ", " & _
                       cuentaH & ", " & _
                       cuentaD & ", '" & _
                       Replace(comentarioD, "'", "''") & "', '" & _
                       Replace(comentarioH, "'", "''") & "', '" & _
                       numero & "', '" & _
                       dr.Item("FECCOMPROBANTE") & "', " & _
                       tipoIva & ", " & _
                       "" & _
                       importeExenta & ", " & _
                       importeRetencion & ", " & _
                       importeGravada & ", " & _
                       "" & _
                       importeIva & ", " & _
                       cotizacion1 & ", " & _
                       cotizacion2 & ", " & _
                       "GETDATE(), " & _
                       "" & _
                       importeBaseImponible & ", " & _
                       cenCosto & ", " & _
                       "0, " & _
                       "0, " & _
                       "" & _
                       dr.Item("ANULADO") & ", " & _
                       "0)" & _
                       vbCrLf
                ' Breaks this sale and account's taxed lines down by merchandise account and IVA
                ' rate. For example, lines worth 100 at 10% and 200 at 5% give two rows: 100 with
                ' tax 10, and 200 with tax 10. idVenta already equals the current row's sale in
                ' both branches above.
                sql1 = ""
                sql1 = "SELECT MAX(P.CODIVA) AS CODIVA, " & _
                       "       SUM(VD.PRECIOVENTANETO * VD.CANTIDADVENTA) AS IMPORTE, " & _
                       "       SUM(VD.PRECIOVENTANETO * VD.CANTIDADVENTA * VD.IVA / 100) AS IMPUESTO " & _
                       "FROM VENTAS V, " & _
                       "     VENTASDETALLE VD, " & _
                       "     PRODUCTOS P " & _
                       "WHERE V.CODVENTA = VD.CODVENTA " & _
                       "  AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                       "  AND VD.IVA <> 0 " & _
                       "  AND V.CODVENTA = " & idVenta & _
                       " AND P.CUENTAVENTA = " & dr.Item("CUENTAHABER") & _
                       " " & _
                       "GROUP BY V.CODVENTA, P.CUENTAMERCADERIA, VD.IVA "
                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    ' Uses cnn1 because dr is still open on cnn.
                    dr1 = cmd1.ExecuteReader
                    Do While dr1.Read
                        ' importeIva is reused here for the base amount. The CONVENTAS text for
                        ' this row is already built, so that row keeps the IVA total from the main
                        ' query.
                        importeIva = dr1.Item("IMPORTE")
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")
                        impuesto = dr1.Item("IMPUESTO")
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")
                        ' Each rate row is linked to the current CONVENTAS key, which only
                        ' advances after this loop.
                        sql &= "INSERT INTO MAGICIVA(" & _
                                "CODIVA, " & _
                                "IMPORTE, " & _
                                "CODCONVENTAS, " & _
                                "IMPUESTO) " & _
                               "VALUES(" & _
                                dr1.Item("CODIVA") & ", " & _
                                importeIva & ", " & _
                                codigoCab & ", " & _
                                "" & _
                                impuesto & ") " & _
                            vbCrLf
                    Loop
                Catch ex As Exception
                    ' Passes the error to the outer handler, which shows it and returns the error
                    ' message.
                    Throw
                Finally
                    ' The reader must be closed before the next iteration runs another
                    ' ExecuteReader on cnn1.
                    If dr1 IsNot Nothing Then dr1.Close()
                End Try
                ' Both counters advance per query row, not per sale.
                codigoCab += 1
                numVenta += 1
            Loop
            ' An empty batch means the query returned no rows.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' A failure while reading shows the full exception in a message box and stops before
            ' anything is written.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit from the Try, including the Return statements above.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        ' Writing phase: a fresh connection runs the whole batch as one command inside a named
        ' ReadCommitted transaction. It is committed only if the batch completes, and any failure
        ' leads to a rollback.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' Rollback can itself throw, for instance when the server has already ended the
            ' transaction. Either path returns the same error message.
            Try
                myTrans.Rollback("IntegracionContableVentas")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closes the write connection whatever the outcome.
            ser.Cerrar(cnn)
        End Try
        ' Reached only after a commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function
End Class
End Namespace
