Imports System.Data.SqlClient
Imports BD.ABD
Imports SentLibroCompra
Imports GarnoVio
Imports SentAuditoria.Auditoria
Imports SentParametros.Parametros
Imports System.Data.SqlDbType


Namespace WelriTix
Partial Public Class IntegracionContable



#Region "PROCESO DE INTEGRACION"

    ''' <summary>
    ''' Creates accounting entries for sales that are not yet integrated, priced at gross price, in
    ''' two phases. First it reads every pending sale and collects one SQL batch of CONVENTAS
    ''' headers, MAGICIVA tax rows and CONVENTASDETALLE lines in the class-level sql field. Then it
    ''' runs that batch in one transaction. The returned string is the user message for no pending
    ''' sales, an error, or success. candecimalesimporte is the rounding precision for currencies
    ''' whose DECIMALES setting is not 0.
    ''' </summary>
    Public Function VentasPrecioBruto(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String

        ' libroVentas is used only to get the starting NUMVENTA value for the batch.
        Dim libroVentas As New GarnoVio.LibroVenta
        ' The query takes only sales with ESTADO 0, a client account and products with a sales
        ' account, and only those with no CONVENTAS row yet, so a rerun skips sales already
        ' integrated. Because ESTADO = 0 is required, ANULADO always comes out 0. sucursal follows
        ' the column name directly, so it must carry its own comparison operator. condiciones sits
        ' right before GROUP BY with no space, so it must be empty or end in whitespace.
        sql = ""
        ' The query returns one row per sale, so header columns come through MAX. A line's net
        ' amount is price × quantity minus its DESC percentage. Lines with IVA = 0 add up to
        ' IMPORTEEXENTA and the others to IMPORTEGRAVADA. Those divided by COHEFICIENTE give
        ' IMPORTEBASEIMPONIBLE, and IVA% of that is IMPORTEIVA. Example: price 110, quantity 2,
        ' DESC 10 gives 220 − 22 = 198 gravada; with COHEFICIENTE 1.1 and IVA 10 the base is 180
        ' and the tax 18.
        sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, MAX(V.NUMVENTA) AS NUMCOMPROBANTE, MAX(V.CODMONEDA) AS CODMONEDA, " & _
              " MAX(V.CODSUCURSAL) AS CODSUCURSAL, MAX(V.CODUSUARIO) AS CODUSUARIO, MAX(V.CODEMPRESA) AS CODEMPRESA," & _
              " MAX(V.CODCLIENTE) AS CODCLIENTE, MAX(V.CODCOMPROBANTE) AS CODCOMPROBANTE, MAX(V.FECHAVENTA) AS FECCOMPROBANTE," & _
              " MAX(CL.CODPLANCUENTA) AS CUENTADEBECREDITO, MAX(T.CODPLANCUENTA) AS CUENTADEBECONTADO, MAX(P.CUENTAVENTA) AS CUENTAHABER," & _
              " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))" & _
              " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR" & _
              " WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA = 0 ), 0) AS IMPORTEEXENTA," & _
              " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))" & _
              " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I" & _
              " WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODIVA = I.CODIVA AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA <> 0 ), 0) AS IMPORTEGRAVADA," & _
              " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE) * VED.IVA / 100)" & _
              " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I " & _
              " WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODIVA = I.CODIVA AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA <> 0 ), 0) AS IMPORTEIVA," & _
              " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / I.COHEFICIENTE)" & _
              " FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I" & _
              " WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODIVA = I.CODIVA AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA <> 0 ), 0) AS IMPORTEBASEIMPONIBLE," & _
              " 0 AS IMPORTERETENCION," & _
              " CASE WHEN MAX(V.ESTADO) <> 1 THEN 0 ELSE 1 END AS ANULADO," & _
              " MAX(V.COTIZACION1) AS COTIZACION1, MAX(V.COTIZACION2) AS COTIZACION2," & _
              " ISNULL(MAX(V.TIPOVENTA), 0) AS TIPOIVA, MAX(V.MODALIDADPAGO) AS MODALIDADPAGO" & _
              " FROM VENTAS V, SUCURSAL S, CLIENTES CL, VENTASDETALLE VD, PRODUCTOS P, TIPOCOMPROBANTE T" & _
              " WHERE V.CODCLIENTE = CL.CODCLIENTE AND V.CODSUCURSAL = S.CODSUCURSAL AND V.CODVENTA = VD.CODVENTA" & _
              " AND V.CODCOMPROBANTE = T.CODCOMPROBANTE AND VD.CODPRODUCTO = P.CODPRODUCTO" & _
              " AND V.CODEMPRESA = " & codEmpresa & _
              " AND S.NUMSUCURSAL " & sucursal & _
              " AND CL.CODPLANCUENTA IS NOT NULL AND P.CUENTAVENTA IS NOT NULL AND V.ESTADO = 0 AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & _
              condiciones & _
              "GROUP BY V.CODVENTA ORDER BY FECCOMPROBANTE, CODCOMPROBANTE "
        ' Two connections are opened because reader dr stays open on cnn for the whole loop, while
        ' the per-sale queries need their own reader on cnn1. A SqlConnection without multiple
        ' active result sets allows only one open reader.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' Both keys are computed once, before the loop, and raised by one after each sale.
            ' This gives every sale in the batch consecutive CODCONVENTAS and NUMVENTA values,
            ' although nothing is written until the final batch runs.
            Dim maIdCabeceraVenta = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim maIdComprobantes = libroVentas.NuevaVenta(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' sql is cleared once the reader has started, so the same field now collects the
            ' INSERT batch. If it is still empty after the loop, no sale matched.
            sql = ""
            ' Turns the class-level IVA rate and coefficient texts into dot-decimal form and loads
            ' the company's CUENTAIVAHABER parameter.
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVAHABER")
            Dim codVentaAnterior As Long = 0
            Dim numComprobanteAnterior As String = ""
            While dr.Read
                Dim impExenta As Decimal
                Dim impGravada As Decimal
                Dim impIva As Decimal
                Dim impImporteBaseI As Decimal
                Dim auxExenta As Decimal
                Dim auxGravada As Decimal

                Dim decimales As Integer
                ' Amounts in currencies whose MONEDA.DECIMALES is 0 are rounded to whole units,
                ' others to candecimalesimporte places; e.g. 198.456 becomes 198, or 198.46 with
                ' 2.
                If sentFuncion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr.Item("CODMONEDA"), codEmpresa) = 0 Then
                    decimales = 0
                Else
                    decimales = candecimalesimporte
                End If

                impExenta = Math.Round(dr.Item("IMPORTEEXENTA"), decimales)
                impGravada = Math.Round(dr.Item("IMPORTEGRAVADA"), decimales)
                impIva = Math.Round(dr.Item("IMPORTEIVA"), decimales)
                impImporteBaseI = Math.Round(dr.Item("IMPORTEBASEIMPONIBLE"), decimales)

                ' Each rounded amount becomes SQL literal text. CStr writes it in the current
                ' culture, dots are removed and the comma becomes the decimal point, e.g. "198,46"
                ' becomes "198.46". This relies on the culture using a comma as decimal separator.
                importeExenta = impExenta
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = impGravada
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeIva = impIva
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                importeBaseImponible = impImporteBaseI
                importeBaseImponible = importeBaseImponible.Replace(".", "")
                importeBaseImponible = importeBaseImponible.Replace(",", ".")

                Dim impTotal As Decimal = impGravada + impExenta
                ' The header totals are kept here because the inner loops overwrite impGravada and
                ' impExenta, while the closing debit line needs the whole sale's totals.
                auxGravada = impGravada
                auxExenta = impExenta
                ' TIPOIVA is the sale's TIPOVENTA, or 0 when that is null.
                tipoIva = dr.Item("TIPOIVA")
                importeRetencion = "0"

                cotizacion1 = dr.Item("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dr.Item("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                ' The current sale's number and id are kept for the per-sale queries below, which
                ' filter on codVentaAnterior.
                numComprobanteAnterior = dr.Item("NUMCOMPROBANTE")
                codVentaAnterior = dr.Item("CODVENTA")
                ' Appends the header row. CUENTAH and CUENTAD stay NULL, since the accounts go on
                ' the detail lines. Single quotes in the comments are doubled. maIdCabeceraVenta
                ' is the key that ties this header to the MAGICIVA and CONVENTASDETALLE rows
                ' appended next.
                sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, " & _
                    "CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & _
                    "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION) " & _
                    "VALUES(" & maIdCabeceraVenta & ", " & dr.Item("CODVENTA") & ", " & maIdComprobantes & ", " & codUsuario & " , " & codEmpresa & ", " & "" & _
                    dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & "" & dr.Item("CODCLIENTE") & ", NULL, NULL, '" & Replace(comentarioD, "'", "''") & _
                    "', '" & Replace(comentarioH, "'", "''") & "', " & "'" & numComprobanteAnterior & "', '" & dr.Item("FECCOMPROBANTE") & "', " & tipoIva & ", " & "" & importeExenta & _
                    ", " & importeRetencion & ", " & importeGravada & ", " & "" & importeIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & _
                    "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & "" & dr.Item("ANULADO") & ", 0)" & vbCrLf

                sql1 = ""
                ' Returns one row per merchandise account and IVA rate among the sale's taxed
                ' lines, with the net amount and its tax worked out as in the main query. CODIVA
                ' is the MAX within each group.
                sql1 = "SELECT MAX(P.CODIVA) AS CODIVA, SUM((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100)) AS IMPORTE, " & _
                     "SUM((((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA)-(VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] / 100)) / I.COHEFICIENTE) * VD.IVA / 100) AS IMPUESTO " & _
                     "FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P, IVA I WHERE V.CODVENTA = VD.CODVENTA AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                     "AND VD.IVA <> 0 AND V.CODVENTA = " & codVentaAnterior & " AND P.CODIVA = I.CODIVA " & _
                     "GROUP BY V.CODVENTA, P.CUENTAMERCADERIA, VD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        impGravada = Math.Round(dr1.Item("IMPORTE"), decimales)
                        impIva = Math.Round(dr1.Item("IMPUESTO"), decimales)
                        ' In this loop importeIva holds the group's net amount for the IMPORTE
                        ' column, and impuesto holds the tax.
                        importeIva = impGravada
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")

                        impuesto = impIva
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")
                        sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & _
                              "VALUES(" & dr1.Item("CODIVA") & ", " & importeIva & ", " & maIdCabeceraVenta & ", " & "" & impuesto & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    ' Closing the reader in Finally frees cnn1 for the next query, even when the
                    ' read fails.
                    dr1.Close()
                End Try
                ' cont numbers this entry's detail lines, starting at 1.
                Dim cont As Integer = 0

                sql1 = ""
                ' Returns one row per sales account of the sale's products, with its exempt total
                ' and its taxed total divided by COHEFICIENTE. Unlike the header's IMPORTEGRAVADA,
                ' this amount leaves the tax out. The subqueries reach the group through
                ' MAX(P.CUENTAVENTA), which equals the grouped account.
                sql1 = "SELECT MAX(P.CUENTAVENTA) AS CUENTAVENTA, ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) " & _
                    "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
                    "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                    "ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))  / I.COHEFICIENTE) " & _
                    "FROM VENTAS VE, VENTASDETALLE VED, PRODUCTOS PR, IVA I WHERE VE.CODVENTA = VED.CODVENTA AND VED.CODPRODUCTO = PR.CODPRODUCTO " & _
                    "AND PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND PR.CODIVA = I.CODIVA AND VE.CODVENTA = MAX(V.CODVENTA) AND VED.IVA <> 0 ), 0) AS IMPORTEGRAVADA " & _
                    "FROM VENTAS V, VENTASDETALLE VD, PRODUCTOS P, IVA I WHERE V.CODVENTA = VD.CODVENTA AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                    "AND V.CODVENTA = " & codVentaAnterior & " AND P.CODIVA = I.CODIVA GROUP BY V.CODVENTA, P.CUENTAVENTA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        cont = cont + 1
                        impExenta = Math.Round(dr1.Item("IMPORTEEXENTA"), decimales)
                        impGravada = Math.Round(dr1.Item("IMPORTEGRAVADA"), decimales)
                        importeExenta = impExenta
                        importeExenta = importeExenta.Replace(".", "")
                        importeExenta = importeExenta.Replace(",", ".")
                        importeGravada = impGravada
                        importeGravada = importeGravada.Replace(".", "")
                        importeGravada = importeGravada.Replace(",", ".")
                        ' Each sales account becomes a credit line (tipomovimiento 1) numbered by
                        ' cont.
                        sql = sql & "INSERT INTO CONVENTASDETALLE " & _
                                     " ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                                     " VALUES ( " & maIdCabeceraVenta & ", " & cont & ", " & dr1.Item("CUENTAVENTA") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Throw
                Finally
                    dr1.Close()
                End Try
                ' The debit line takes the number after the credit lines; with two sales accounts
                ' the lines are 1, 2 and then 3.
                cont = cont + 1
                Dim cuentadebe As Long

                ' MODALIDADPAGO 0 debits the receipt type's account (CUENTADEBECONTADO). Any other
                ' value debits the client's account.
                If dr.Item("MODALIDADPAGO") = 0 Then
                    cuentadebe = dr.Item("CUENTADEBECONTADO")
                Else
                    cuentadebe = dr.Item("CUENTADEBECREDITO")
                End If
                ' The debit line (tipomovimiento 0) carries the header's exempt and gravada totals
                ' saved in auxExenta and auxGravada, in the same dot-decimal form.
                sql = sql & "INSERT INTO CONVENTASDETALLE " & _
                             " ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                             " VALUES ( " & maIdCabeceraVenta & ", " & cont & ", " & cuentadebe & ", " & CStr(auxExenta).Replace(".", "").Replace(",", ".") & " , " & CStr(auxGravada).Replace(".", "").Replace(",", ".") & " , 0 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf
                ' Moves to the next header key and NUMVENTA for the following sale.
                maIdCabeceraVenta = maIdCabeceraVenta + 1
                maIdComprobantes = maIdComprobantes + 1
            End While
            ' A Return inside Try still runs Finally, so both connections get closed.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' Any failure while reading or building the batch shows the exception and returns the
            ' error message before anything is written.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The whole batch runs as one command in one named transaction, so either every row of
            ' every sale is stored or none is.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' The rollback names the transaction. Whether it works or fails, the caller gets the
            ' same error message.
            Try
                myTrans.Rollback("IntegracionContableVentas")
            Catch ex1 As Exception
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit succeeds.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

#End Region

End Class
End Namespace
