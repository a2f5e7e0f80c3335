Imports System.Data.SqlClient


Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Shared IVA account text. Ventas fills it from the CUENTAIVAHABER parameter, and
    ''' VentasClientes fills it from the IVA table.
    ''' </summary>
    Public cuentaIva As String

    ''' <summary>
    ''' Builds an INSERT/UPDATE batch for a company's pending sales while reading through two
    ''' connections. It then applies the batch in one transaction on a third connection and reports
    ''' the outcome through the function's return value as a Spanish message. Nothing is written
    ''' during the reading phase.
    ''' </summary>
    Public Function Ventas(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String

        ' gg is the suffix that the next extra row of the current sale will receive. It is set to
        ' 2 on each sale's first row before it is ever read.
        Dim gg As Integer

        ' NuevaVenta on this object gives the first NUMVENTA value used below.
        Dim sentFactura As GarnoVio.LibroVenta = New GarnoVio.LibroVenta

        sql = ""
        ' Returns one row per sale and product sales account. The three subqueries total that
        ' account's lines at zero IVA, at nonzero IVA, and the tax itself (price*qty*IVA/100). For
        ' example, 100x2 at 0% plus 50x3 at 10% gives 200, 150 and 15, with ISNULL giving 0 when a
        ' split is empty. sucursal is placed right after S.NUMSUCURSAL and must include its
        ' operator. condiciones precedes GROUP BY and must start with AND. Sales that already
        ' appear in CONVENTAS are excluded.
        sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, MAX(V.NUMVENTA) AS NUMCOMPROBANTE, MAX(V.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
              "MAX(V.CODSUCURSAL) AS CODSUCURSAL, MAX(V.CODUSUARIO) AS CODUSUARIO, MAX(V.CODEMPRESA) AS CODEMPRESA, " & vbCrLf & _
              "MAX(V.CODCLIENTE) AS CODCLIENTE, MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
              "MAX(V.FECHAVENTA) AS FECCOMPROBANTE, " & vbCrLf & _
              "MAX(CL.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
              "MAX(P.CUENTAVENTA) AS CUENTAHABER, " & vbCrLf & _
              "ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA) " & vbCrLf & _
              "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & vbCrLf & _
              "WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
              "AND VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf & _
              "AND VE.CODVENTA = MAX(V.CODVENTA) " & vbCrLf & _
              "AND VED.IVA = 0 " & vbCrLf & _
              "GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              "ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA) " & vbCrLf & _
              "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & vbCrLf & _
              "WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
              "AND VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf & _
              "AND VE.CODVENTA = MAX(V.CODVENTA) " & vbCrLf & _
              "AND VED.IVA <> 0 " & vbCrLf & _
              "GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEGRAVADA, " & vbCrLf & _
              "ISNULL((SELECT SUM(VED.PRECIOVENTANETO * VED.CANTIDADVENTA * VED.IVA / 100) " & vbCrLf & _
              "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & vbCrLf & _
              "WHERE VE.CODVENTA = VED.CODVENTA " & vbCrLf & _
              "AND VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf & _
              "AND VE.CODVENTA = MAX(V.CODVENTA) " & vbCrLf & _
              "AND VED.IVA <> 0 " & vbCrLf & _
              "GROUP BY PR.CUENTAVENTA), 0) AS IMPORTEIVA, " & vbCrLf & _
              "0 AS IMPORTERETENCION, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN MAX(V.ESTADO) <> 1 THEN 0 " & vbCrLf & _
              "ELSE 1 " & vbCrLf & _
              "END AS ANULADO, MAX(V.COTIZACION1) AS COTIZACION1, MAX(V.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
              "ISNULL(MAX(V.TIPOVENTA), 0) AS TIPOIVA, MAX(V.MODALIDADPAGO) AS MODALIDADPAGO " & vbCrLf & _
              "FROM VENTAS V, SUCURSAL S, CLIENTES CL, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
              "WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND V.CODVENTA = VD.CODVENTA " & vbCrLf & _
              "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
              "AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              "AND P.CUENTAVENTA IS NOT NULL " & vbCrLf & _
              "AND V.ESTADO = 0 " & vbCrLf & _
              "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & condiciones & _
              "GROUP BY V.CODVENTA, P.CUENTAVENTA " & vbCrLf & _
              "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE, V.CODVENTA "

        ' codConventa is the next CONVENTAS key and codMercaderia the next NUMVENTA value. Both
        ' are raised by one per query row.
        Dim codConventa As Long
        Dim codMercaderia As Long

        'verificamos el proximo COD de convetas a usar
        Try

            ' A second connection is needed because the main reader occupies cnn while each row
            ' runs its own MAGICIVA query. Without Multiple Active Result Sets, a SqlConnection
            ' serves one open reader at a time.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' The key is taken once before the loop. Later keys are computed in memory, so all
            ' rows in the batch get consecutive values.
            codConventa = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            codMercaderia = sentFactura.NuevaVenta(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' sql is reused right after this call to accumulate the generated statements, so the
            ' query text is no longer needed.
            dr = cmd.ExecuteReader
            sql = ""
            ' Normalizes comma-decimal text in place, so "2.500,75" becomes "2500.75". The input
            ' must be comma-decimal: an already normalized "12.5" would turn into "125".
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            ' Sets the shared cuentaIva field from the company's CUENTAIVAHABER parameter.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVAHABER")

            ' codVenta starts at 0, so the first row always opens a new sale.
            Dim codVenta As Long
            codVenta = 0
            Dim numComprobante As String
            numComprobante = ""

            Do While dr.Read
                ' The value becomes text under the current culture before the Replace pair, which
                ' expects "." thousands and "," decimals: 1500,75 becomes "1500.75".
                importeExenta = dr.Item("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = dr.Item("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeIva = dr.Item("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                ' The taxable base equals the taxed net amount.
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

                ' Rows of one sale are adjacent because every ORDER BY key is constant within a
                ' sale. For the second row gg is 2, so the previous row (key codConventa - 1) is
                ' renamed number/1 and this one becomes number/2. For example, sale 150 split over
                ' three accounts ends as 150/1, 150/2 and 150/3.
                If codVenta = dr.Item("CODVENTA") Then

                    If gg = 2 Then
                        numComprobante = dr.Item("NUMCOMPROBANTE") & "/" & 1
                        ' The UPDATE comes after that row's INSERT in the batch, so it finds the
                        ' row.
                        sql &= "UPDATE CONVENTAS SET NUMCOMPROBANTE = '" & Replace(numComprobante, "'", "''") & "' " & vbCrLf & _
                               "WHERE CODCONVENTAS = " & codConventa - 1 & " " & vbCrLf
                    End If
                    numComprobante = dr.Item("NUMCOMPROBANTE") & "/" & gg.ToString

                    gg = gg + 1
                Else
                    ' New sale: the plain number is used, and gg is primed so a second row of this
                    ' sale gets suffix 2.
                    codVenta = dr.Item("CODVENTA")
                    numComprobante = dr.Item("NUMCOMPROBANTE")

                    gg = 2
                End If

                ' One CONVENTAS row per query row. Comment and number text have their quotes
                ' doubled, and amounts and accounts go in as bare literals. The date is written as
                ' the text its value converts to under the current culture.
                sql &= "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                       "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & vbCrLf & _
                       "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf & _
                       "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf & _
                       "CODCENTRO, DESDETICKET, HASTATICKET, " & vbCrLf & _
                       "ANULADO, ACCION) " & vbCrLf & _
                       "VALUES(" & codConventa & ", " & _
                                dr.Item("CODVENTA") & ", " & codMercaderia & ", " & codUsuario & " , " & codEmpresa & ", " & "" & vbCrLf & _
                                dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & "" & vbCrLf & _
                                dr.Item("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", '" & Replace(comentarioD, "'", "''") & "', '" & Replace(comentarioH, "'", "''") & "', " & "" & vbCrLf & _
                                "'" & Replace(numComprobante, "'", "''") & "', '" & dr.Item("FECCOMPROBANTE") & "', " & tipoIva & ", " & "" & vbCrLf & _
                                importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & "" & vbCrLf & _
                                importeIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & "" & vbCrLf & _
                                importeBaseImponible & ", " & cenCosto & ", 0, 0, " & "" & vbCrLf & _
                                dr.Item("ANULADO") & ", 0)" & vbCrLf

                sql1 = ""
                ' Per rate and merchandise account, totals the taxed lines of this sale that post
                ' to the current sales account. For example, 100 at 10% and 200 at 5% give two
                ' rows, each with tax 10.
                sql1 = "SELECT " & vbCrLf & _
                       "MAX(P.CODIVA) AS CODIVA, " & vbCrLf & _
                       "SUM(VD.PRECIOVENTANETO * VD.CANTIDADVENTA) AS IMPORTE, " & vbCrLf & _
                       "SUM(VD.PRECIOVENTANETO * VD.CANTIDADVENTA * VD.IVA / 100) AS IMPUESTO " & vbCrLf & _
                       "FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
                       "WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                       "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                       "AND VD.IVA <> 0 " & vbCrLf & _
                       "AND V.CODVENTA = " & codVenta & " " & vbCrLf & _
                       "AND P.CUENTAVENTA = " & dr.Item("CUENTAHABER") & " " & vbCrLf & _
                       "GROUP BY V.CODVENTA, P.CUENTAMERCADERIA, VD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    ' Runs on cnn1 because dr still holds cnn.
                    dr1 = cmd1.ExecuteReader
                    Do While dr1.Read
                        ' importeIva is reused for the base amount. The CONVENTAS text for this
                        ' row was built earlier with the main query's tax total.
                        importeIva = dr1.Item("IMPORTE")
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")
                        impuesto = dr1.Item("IMPUESTO")
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        ' Each rate row is tied to the current CONVENTAS key, which advances only
                        ' after this loop.
                        sql &= "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & vbCrLf & _
                               "VALUES(" & dr1("CODIVA") & ", " & importeIva & _
                               ", " & codConventa & ", " & "" & vbCrLf & _
                               "" & impuesto & ") " & vbCrLf
                    Loop
                Catch ex As Exception
                    ' Hands the error to the outer handler.
                    Throw
                Finally
                    ' Closing here frees cnn1 for the next row's query.
                    dr1.Close()
                End Try

                ' Keys and NUMVENTA advance per query row, so one sale split over two accounts
                ' consumes two of each.
                codConventa = codConventa + 1
                codMercaderia = codMercaderia + 1

            Loop

            ' No rows were read, so there is nothing to write.
            If sql = "" Then
                Ventas = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch ex As Exception
            ' Shows the full exception and stops before any write.
            MsgBox(ex.ToString)
            Ventas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' Runs even after Exit Function.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try

            ' Writing phase: the whole batch is one command inside one named transaction and is
            ' committed only if every statement succeeds.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' Snapshot isolation works only when the database allows it. Otherwise the batch fails
            ' and the error message below is returned.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            Try
                ' If the rollback itself throws, the same error message is still returned.
                myTrans.Rollback("IntegracionContableVentas")
            Catch e As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Ventas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            Ventas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' Closes the write connection on every outcome.
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit.
        Ventas = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
