Imports System.Data.SqlClient 'libreria para acceso a datos
Imports BD.ABD
Imports System.Data

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Makes the accounting entries for pending sales at gross price. Each pending sale is read on
    ''' one connection, while per-sale tax and account queries run on a second. All INSERT
    ''' statements are gathered in the class-level sql field and then run in a single transaction.
    ''' It returns the message for no pending sales, an error, or success. Amounts are rounded to
    ''' candecimalesimporte places unless the sale's currency has DECIMALES 0.
    ''' </summary>
    Public Function VentasPrecioBruto(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String
        ' The only use of libroVentas is NuevaVenta, which seeds the NUMVENTA value.
        Dim libroVentas As New GarnoVio.LibroVenta

        sql = ""
        ' This produces one row per sale, taking header data through MAX. Each line's net amount
        ' is PRECIOVENTABRUTO × CANTIDADVENTA less DESC percent. Lines with IVA 0 make up the
        ' exempt total and the others the taxed total. The taxed net divided by COHEFICIENTE is
        ' the taxable base, and VED.IVA percent of the base is the tax. Example: 100 × 3 with DESC
        ' 0 is 300; with COHEFICIENTE 1.2 and IVA 20 the base is 250 and the tax 50.
        sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, MAX(V.NUMVENTA) AS NUMCOMPROBANTE, MAX(V.CODMONEDA) AS CODMONEDA, " & _
        " MAX(V.CODSUCURSAL) AS CODSUCURSAL, MAX(V.CODUSUARIO) AS CODUSUARIO, MAX(V.CODEMPRESA) AS CODEMPRESA, " & _
        " MAX(V.CODCLIENTE) AS CODCLIENTE, MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
        " MAX(V.FECHAVENTA) AS FECCOMPROBANTE, " & _
        " MAX(CL.CODPLANCUENTA) AS CUENTADEBECREDITO, " & _
        " MAX(T.CODPLANCUENTA) AS CUENTADEBECONTADO, " & _
        " MAX(P.CUENTAVENTA) AS CUENTAHABER, " & _
        " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) " & _
        " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & _
        " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
        " AND VE.CODVENTA = MAX(V.CODVENTA) " & _
        " AND VED.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
        " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) " & _
        " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I " & _
        " WHERE VE.CODVENTA = VED.CODVENTA " & _
        " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
        " AND PR.CODIVA = I.CODIVA " & _
        " AND VE.CODVENTA = MAX(V.CODVENTA) " & _
        " AND VED.IVA <> 0 ), 0) AS IMPORTEGRAVADA, " & _
       " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE) * VED.IVA / 100) " & _
       " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I  " & _
       " WHERE VE.CODVENTA = VED.CODVENTA " & _
       " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
       " AND PR.CODIVA = I.CODIVA " & _
       " AND VE.CODVENTA = MAX(V.CODVENTA) " & _
       " AND VED.IVA <> 0 ), 0) AS IMPORTEIVA, " & _
       " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE) " & _
       " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I " & _
       " WHERE VE.CODVENTA = VED.CODVENTA " & _
       " AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
       " AND PR.CODIVA = I.CODIVA " & _
       " AND VE.CODVENTA = MAX(V.CODVENTA) " & _
       " AND VED.IVA <> 0 ), 0) AS IMPORTEBASEIMPONIBLE, " & _
       " 0 AS IMPORTERETENCION, " & _
       " CASE " & _
       " WHEN MAX(V.ESTADO) <> 1 THEN 0 " & _
       " ELSE 1 " & _
       " END AS ANULADO, MAX(V.COTIZACION1) AS COTIZACION1, MAX(V.COTIZACION2) AS COTIZACION2, " & _
       " ISNULL(MAX(V.TIPOVENTA), 0) AS TIPOIVA, MAX(V.MODALIDADPAGO) AS MODALIDADPAGO " & _
        " FROM VENTAS V, SUCURSAL S, CLIENTES CL, VENTASDETALLE VD, PRODUCTOS P, TIPOCOMPROBANTE T " & _
       " WHERE V.CODCLIENTE = CL.CODCLIENTE " & _
       " AND V.CODSUCURSAL = S.CODSUCURSAL " & _
       " AND V.CODVENTA = VD.CODVENTA " & _
       " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
       " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
       " AND V.CODEMPRESA = " & codEmpresa & " " & _
       " AND S.NUMSUCURSAL " & sucursal & " " & _
       " AND CL.CODPLANCUENTA IS NOT NULL " & _
       " AND P.CUENTAVENTA IS NOT NULL " & _
       " AND V.ESTADO = 0 " & _
       " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & condiciones & _
      "GROUP BY V.CODVENTA " & _
      "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE "

        ' cnn carries the outer reader for the whole loop, and cnn1 runs the two queries per sale.
        ' A connection without multiple active result sets cannot open a second reader while dr is
        ' open.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' CodConVentas and codConcepto are read once and raised by one per sale, so the sales
            ' in this batch get consecutive header keys and NUMVENTA values.
            Dim CodConVentas As Long = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim codConcepto As Long = libroVentas.NuevaVenta(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            ' From here on, sql collects the INSERT statements rather than the query.
            sql = ""

            ' Puts the class-level IVA rate and coefficient texts into dot-decimal form, and loads
            ' the CUENTAIVAHABER account parameter for the company.
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVAHABER")

            ' controlVerificacionVenta and numComp hold the current sale's id and number for the
            ' per-sale queries and the header row.
            Dim controlVerificacionVenta As Long = 0
            Dim numComp As String = ""
            Do While dr.Read()
                Dim dbImporteExenta As Decimal
                Dim dbImporteGravada As Decimal
                Dim dbImporteIva As Decimal
                Dim dbImporteTotal As Decimal
                Dim dbImporteBaseImponible As Decimal
                Dim ImporteExentaT As Decimal
                Dim ImporteGravadaT As Decimal
                Dim decimales_local As Integer
                ' Amounts in a currency with DECIMALES 0 are rounded to whole units, otherwise to
                ' candecimalesimporte places; with 2, 250.125 becomes 250.12 under Math.Round's
                ' default to-even rounding.
                If sentFuncion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr("CODMONEDA"), codEmpresa) = 0 Then
                    decimales_local = 0
                Else
                    decimales_local = candecimalesimporte
                End If
                dbImporteExenta = Math.Round(dr("IMPORTEEXENTA"), decimales_local)
                dbImporteGravada = Math.Round(dr("IMPORTEGRAVADA"), decimales_local)
                dbImporteIva = Math.Round(dr("IMPORTEIVA"), decimales_local)
                dbImporteBaseImponible = Math.Round(dr("IMPORTEBASEIMPONIBLE"), decimales_local)
                ' CStr formats in the current culture. Removing dots and turning the comma into a
                ' dot gives an SQL numeric literal, e.g. "250,12" to "250.12", provided the
                ' culture uses a comma decimal separator.
                importeExenta = CStr(dbImporteExenta)
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = CStr(dbImporteGravada)
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeIva = CStr(dbImporteIva)
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                importeBaseImponible = CStr(dbImporteBaseImponible)
                importeBaseImponible = importeBaseImponible.Replace(".", "")
                importeBaseImponible = importeBaseImponible.Replace(",", ".")

                dbImporteTotal = dbImporteGravada + dbImporteExenta
                ' These copies keep the whole sale's totals for the closing debit line, because
                ' the inner loops reuse dbImporteGravada and dbImporteExenta.
                ImporteGravadaT = dbImporteGravada
                ImporteExentaT = dbImporteExenta

                ' TIPOIVA comes from TIPOVENTA, with 0 when null.
                tipoIva = dr("TIPOIVA")
                importeRetencion = "0"
                cotizacion1 = CStr(dr("COTIZACION1"))
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = CStr(dr("COTIZACION2"))
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                numComp = dr("NUMCOMPROBANTE")
                controlVerificacionVenta = dr("CODVENTA")

                ' The header row stores NULL in CUENTAH and CUENTAD, and the accounts go on the
                ' detail lines. Single quotes are doubled in the comments and the receipt number.
                ' CodConVentas is the key the MAGICIVA and CONVENTASDETALLE rows below refer to.
                sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & _
                        "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & _
                        "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & _
                        "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & _
                        "CODCENTRO, DESDETICKET, HASTATICKET, " & _
                        "ANULADO, ACCION) " & _
                        "VALUES(" & CodConVentas & ", " & dr("CODVENTA") & ", " & codConcepto & ", " & codUsuario & " , " & codEmpresa & ", " & vbCrLf & "" & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ",  " & dr("CODMONEDA") & ",  " & vbCrLf & "" & dr("CODCLIENTE") & ", NULL, NULL, '" & Replace(comentarioD, "'", "''") & "', '" & Replace(comentarioH, "'", "''") & "', " & vbCrLf & "'" & Replace(numComp, "'", "''") & "', '" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & vbCrLf & "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & vbCrLf & "" & importeIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & vbCrLf & "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & vbCrLf & "" & dr("ANULADO") & ", 0)" & vbCrLf
                sql1 = ""
                ' Groups the sale's taxed lines by merchandise account and IVA rate, returning
                ' each group's net amount and tax. CODIVA is taken as the group's MAX.
                sql1 = "SELECT " & _
               " MAX(P.CODIVA) AS CODIVA, " & _
               " SUM((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100)) AS IMPORTE, " & _
               " SUM((((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100)) / I.COHEFICIENTE) * VD.IVA / 100) AS IMPUESTO " & _
               " FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P, IVA I " & _
               " WHERE V.CODVENTA = VD.CODVENTA " & _
               " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
               " AND VD.IVA <> 0 " & _
               " AND V.CODVENTA = " & controlVerificacionVenta & " " & _
               " AND P.CODIVA = I.CODIVA " & _
               "GROUP BY V.CODVENTA, P.CUENTAMERCADERIA, VD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader()
                    While dr1.Read()

                        dbImporteGravada = Math.Round(dr1("IMPORTE"), decimales_local)
                        dbImporteIva = Math.Round(dr1("IMPUESTO"), decimales_local)

                        ' importeIva is reused for the group's net amount in the IMPORTE column,
                        ' and impuesto holds the group's tax.
                        importeIva = CStr(dbImporteGravada)
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")

                        impuesto = CStr(dbImporteIva)
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & _
                        "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & CodConVentas & ", " & vbCrLf & "" & impuesto & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    ' The reader is closed whether or not the read fails, so cnn1 can run the next
                    ' query.
                    dr1.Close()
                End Try
                ' correlativo numbers this entry's detail lines from 1.
                Dim correlativo As Integer = 0
                sql1 = ""
                ' One row per product sales account, with the account's exempt total and its taxed
                ' total divided by COHEFICIENTE. So the gravada amount here excludes the tax,
                ' unlike the header's. MAX(P.CUENTAVENTA) in the subqueries equals the grouped
                ' account.
                sql1 = "SELECT " & _
                            "MAX(P.CUENTAVENTA) AS CUENTAVENTA, " & _
                            "ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) " & _
                            "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR " & _
                            "WHERE VE.CODVENTA = VED.CODVENTA " & _
                            "AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
                            "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
                            "AND VE.CODVENTA = MAX(V.CODVENTA) " & _
                            "AND VED.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                            "ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))  / I.COHEFICIENTE) " & _
                            "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I " & _
                            "WHERE VE.CODVENTA = VED.CODVENTA " & _
                            "AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
                            "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & _
                            "AND PR.CODIVA = I.CODIVA " & _
                            "AND VE.CODVENTA = MAX(V.CODVENTA) " & _
                            "AND VED.IVA <> 0 ), 0) AS IMPORTEGRAVADA " & _
                            "FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P, IVA I " & _
                            "WHERE V.CODVENTA = VD.CODVENTA " & _
                            "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                            "AND V.CODVENTA = " & controlVerificacionVenta & " " & _
                            "AND P.CODIVA = I.CODIVA " & _
                            "GROUP BY V.CODVENTA, P.CUENTAVENTA "
                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader()
                    While dr1.Read()
                        ' Each sales account gives one credit line (tipomovimiento 1).
                        correlativo = correlativo + 1
                        dbImporteExenta = Math.Round(dr1("IMPORTEEXENTA"), decimales_local)
                        dbImporteGravada = Math.Round(dr1("IMPORTEGRAVADA"), decimales_local)
                        importeExenta = CStr(dbImporteExenta)
                        importeExenta = importeExenta.Replace(".", "")
                        importeExenta = importeExenta.Replace(",", ".")
                        importeGravada = CStr(dbImporteGravada)
                        importeGravada = importeGravada.Replace(".", "")
                        importeGravada = importeGravada.Replace(",", ".")
                        sql = sql & "INSERT INTO CONVENTASDETALLE  ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                             " VALUES ( " & CodConVentas & ", " & correlativo & ", " & dr1("CUENTAVENTA") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Throw
                Finally
                    dr1.Close()
                End Try
                correlativo = correlativo + 1
                Dim CuentaD As Long
                ' A MODALIDADPAGO of 0 debits the receipt type's account; any other value debits
                ' the client's account.
                If dr("MODALIDADPAGO") = 0 Then
                    CuentaD = dr("CUENTADEBECONTADO")
                Else
                    CuentaD = dr("CUENTADEBECREDITO")
                End If
                ' The debit line (tipomovimiento 0) carries the saved header totals.
                ' InvariantCulture writes a dot decimal separator directly, giving the same
                ' literal form as the Replace chain.
                sql = sql & "INSERT INTO CONVENTASDETALLE  ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                             " VALUES ( " & CodConVentas & ", " & correlativo & ", " & CuentaD & ", " & _
                             "" & ImporteExentaT.ToString(System.Globalization.CultureInfo.InvariantCulture) & " , " & ImporteGravadaT.ToString(System.Globalization.CultureInfo.InvariantCulture) & " , 0 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf

                ' Moves to the next header key and NUMVENTA for the following sale.
                CodConVentas = CodConVentas + 1
                codConcepto = codConcepto + 1
            Loop
            ' An empty sql means the outer query returned no sales. Exit Function still runs
            ' Finally, closing both connections.
            If sql = "" Then
                VentasPrecioBruto = "No existen comprobantes para la integración!"
                Exit Function
            End If
        Catch ex As Exception
            ' A failure while reading or building the batch shows the exception and returns the
            ' error message, and nothing has been written yet.
            MsgBox(ex.ToString)
            VentasPrecioBruto = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The whole batch runs as one command inside one named transaction, so all sales are
            ' stored together or not at all. Snapshot isolation only works when the database
            ' allows it; otherwise the statement fails and the rollback path runs.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableVentas")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            Try
                ' The rollback is tried only when a transaction exists. Whether it works or fails,
                ' the caller gets the error message.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableVentas")
            Catch e As Exception
                If Not myTrans.Connection Is Nothing Then
                    VentasPrecioBruto = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Catch ex2 As Exception
            Finally
            End Try
            VentasPrecioBruto = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' Only the single connection opened for the batch is closed here.
            ser.Cerrar(cnn)
        End Try
        ' Set only after the commit has succeeded.
        VentasPrecioBruto = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
