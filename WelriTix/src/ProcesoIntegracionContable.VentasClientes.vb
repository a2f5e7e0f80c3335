Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

#Region "VENTAS A CLIENTES"

    ''' <summary>
    ''' Integrates sales into the sales ledger in two phases. First, with the sales reader open on
    ''' one connection and lookups run on a second, it appends INSERT statements for each eligible
    ''' sale to sql: a CONVENTAS row, its MAGICIVA breakdown when one exists, and CONVENTASDETALLE
    ''' lines. Then it reopens a connection and executes the whole script plus an audit row as one
    ''' transaction, so either every sale found is written or none is. condicionesVentas is appended
    ''' as raw SQL with FECHA renamed to V.FECHAVENTA.
    ''' </summary>
    Function VentasClientes(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodCentroCosto As Long, ByVal condicionesVentas As String _
    , ByVal CODSUCURSAL As Long) As String

        Dim Venta As New GarnoVio.LibroVenta

        ' Both keys are fetched once and raised by one per sale. Three sales with a starting
        ' CODCONVENTAS of 501 get 501, 502 and 503, and NUMVENTA advances the same way from the
        ' value NuevaVenta returns.
        Dim codVentas, codConventas As Long
        Dim importeIva As String
        Dim largoCad, largoCadH As Integer
        ' Counts every sale read; the total is what the audit row records.
        Dim lineaV As Long = 0

        sql = ""
        ' Eligible sales belong to the company, have ledger accounts on both the client and the
        ' receipt type, have ESTADO other than 0, and have no VENTASDETALLE rows and no CONVENTAS
        ' row yet; the last check keeps a repeated run from integrating a sale twice. ANULADO is 1
        ' only when ESTADO is 1, MAGICIVA counts the sale's tax-breakdown rows, and FECCOMPROBANTE
        ' is text in dd/mm/yyyy form (style 103).
        sql = "SELECT V.CODVENTA AS CODVENTA, V.NUMVENTA AS NUMCOMPROBANTE, V.CODMONEDA AS CODMONEDA, V.CODSUCURSAL AS CODSUCURSAL, V.CODUSUARIO AS CODUSUARIO, V.CODEMPRESA AS CODEMPRESA, V.CODCLIENTE AS CODCLIENTE, V.CODCOMPROBANTE AS CODCOMPROBANTE, " _
        & "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECCOMPROBANTE, CL.CODPLANCUENTA AS CUENTADEBE, TC.CODPLANCUENTA AS CUENTAHABER, TOTALEXENTA AS IMPORTEEXENTA, " _
        & " TOTALGRAVADA IMPORTEGRAVADA, TOTALIVA AS IMPORTEIVA, 0 AS IMPORTERETENCION, CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO, V.COTIZACION1 AS COTIZACION1, " _
        & "V.COTIZACION2 AS COTIZACION2, ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, ISNULL(V.MODALIDADPAGO, 1) AS MODALIDADPAGO, (SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS MAGICIVA, " _
        & " RTRIM (CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, isnull(V.IMPUTAIVA,0) AS IMPUTAIVA, ISNULL(V.IMPUTAIRE,0) AS IMPUTAIRE, ISNULL(V.IMPUTAIRP_RSP,0) AS IMPUTAIRP_RSP, ISNULL(V.NOIMPUTA,0) AS NOIMPUTA " _
        & " FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE TC WHERE V.CODCLIENTE = CL.CODCLIENTE AND V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
        & "AND V.CODEMPRESA = " & codEmpresa & " AND TC.CODPLANCUENTA IS NOT NULL AND CL.CODPLANCUENTA IS NOT NULL AND V.ESTADO <> 0  " _
        & "AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0  " _
        & condicionesVentas.Replace("FECHA", "V.FECHAVENTA") & "  ORDER BY V.FECHAVENTA "


        Try
            '*****************************************************   PRIMERO LLENO EN LIBRO DE VENTAS *******************************************************

            ser = New BD.ABD
            ' Two connections are needed. cnn keeps the sales reader open for the whole loop,
            ' while cnn1 runs the IVA account and breakdown lookups, since a connection without
            ' multiple active result sets cannot run a second command while a reader is open.
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir
            codConventas = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            codVentas = Venta.NuevaVenta(codEmpresa)

            Dim cuentaVentaExentaPar, cuentaVentaGravadaPar As String

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            sql = ""
            ' An unset parameter becomes the literal NULL, so the concatenated detail INSERTs stay
            ' valid SQL and store a null account.
            cuentaVentaExentaPar = CargarParametrosContables(codEmpresa, "CUENTAVENTAEXENTA")
            cuentaVentaGravadaPar = CargarParametrosContables(codEmpresa, "CUENTAVENTAGRAVADA")

            If cuentaVentaExentaPar = "" Then
                cuentaVentaExentaPar = "NULL"
            End If
            If cuentaVentaGravadaPar = "" Then
                cuentaVentaGravadaPar = "NULL"
            End If

            sql1 = ""

            ' MAX with ISNULL makes the query return exactly one row, holding 0 when no IVA row
            ' matches codIva for this company. That 0 is then swapped for NULL for the same reason
            ' as the parameter accounts.
            sql1 = "SELECT ISNULL(MAX(CUENTAHABER),0) AS CUENTAIVA FROM IVA WHERE CODIVA = " & codIva & " AND CODEMPRESA = " & codEmpresa & " "
            Try

                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                While dr1.Read
                    cuentaIva = dr1("CUENTAIVA")
                End While
            Catch ex As Exception
                Throw
            Finally
                dr1.Close()
            End Try

            If cuentaIva = "0" Then
                cuentaIva = "NULL"
            End If

            While dr.Read

                lineaV = lineaV + 1

                ' Amounts are normalized like quotes, so "1.500.000,00" becomes "1500000.00" for
                ' use as a SQL literal.
                importeExenta = dr("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The base keeps the taxed amount before IVA, because importeGravada is
                ' overwritten next.
                importeBaseImponible = importeGravada

                importeIva = dr("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                ' The sum is taken on the raw reader values before formatting. Taxed 100000 plus
                ' IVA 10000 stores 110000 as IMPORTEGRABADA, while IMPORTEBASEIMPO keeps 100000.
                importeGravada = (dr("IMPORTEGRAVADA") + dr("IMPORTEIVA"))
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                importeRetencion = "0"
                cotizacion1 = dr("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                cuentaD = dr("CUENTADEBE")
                cuentaH = dr("CUENTAHABER")

                ' Comments are cut to 80 characters before apostrophes are doubled for the SQL
                ' literal, so the stored text stays within 80 characters even when the escaped
                ' literal is longer. For example, an 80-character comment with one apostrophe
                ' becomes an 81-character literal.
                comentarioD = "FAC.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " _ " & dr("CLIENTE")
                comentarioH = "FAC.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " _ " & dr("CLIENTE")
                largoCad = comentarioD.Length
                largoCadH = comentarioH.Length
                If largoCad > 80 Then
                    comentarioD = comentarioD.Remove(80, largoCad - 80)
                End If
                If largoCadH > 80 Then
                    comentarioH = comentarioH.Remove(80, largoCadH - 80)
                End If
                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")
                ' A sale with no MAGICIVA breakdown and a nonzero taxed amount gets a CONVENTAS
                ' row that carries the single IVA account, code, rate and coefficient. Any other
                ' sale gets a row without those columns, and its breakdown rows, if any, are
                ' copied under the new CODCONVENTAS key.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then

                    ' NUMVENTA receives the running codVentas number, while the sale's own number
                    ' is kept in NUMCOMPROBANTE.
                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, " _
                    & "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " _
                    & "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, " _
                    & "COHEFICIENTE, ANULADO, ACCION, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " _
                    & "VALUES(" & codConventas & ", " & dr("CODVENTA") & ", " & codVentas & ", " & codUsuario & " , " & codEmpresa & ", " & "" & dr("CODCOMPROBANTE") & ", " _
                    & dr("CODSUCURSAL") & ",  " & dr("CODMONEDA") & ",  " & "" & dr("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" _
                    & comentarioD & "', '" & comentarioH & "', " & "'" & Convert.ToString(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', '" & dr("FECCOMPROBANTE") & "', " & dr("TIPOIVA") & ", " & "" _
                    & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & "" & importeIva & ", " _
                    & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & "" & importeBaseImponible & ", " & CodCentroCosto & ", 0, 0, " & codIva & ", " & "" _
                    & porcentajeIva & ", " & coheficienteIva & ", " & dr("ANULADO") & ", 0," & dr("IMPUTAIVA") & ", " & dr("IMPUTAIRE") & ", " & dr("IMPUTAIRP_RSP") & ", " & dr("NOIMPUTA") & " )"

                Else

                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, " _
                    & "CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " _
                    & "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION, " _
                    & "IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) VALUES(" & codConventas & ", " & dr("CODVENTA") & ", " & codVentas & ", " & codUsuario & " , " & codEmpresa & ", " _
                    & "" & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ",  " & dr("CODMONEDA") & ",  " & "" _
                    & dr("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", '" & comentarioD & "', '" & comentarioH & "', " _
                    & "'" & Convert.ToString(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', '" & dr("FECCOMPROBANTE") & "', " & dr("TIPOIVA") & ", " & "" & importeExenta & ", " _
                    & importeRetencion & ", " & importeGravada & ", " & "" & importeIva & ", " & cotizacion1 & ", " _
                    & cotizacion2 & ", GETDATE(), " & "" & importeBaseImponible & ", " & CodCentroCosto _
                    & ", 0, 0, " & "" & dr("ANULADO") & ", 0," & dr("IMPUTAIVA") & ", " & dr("IMPUTAIRE") & ", " & dr("IMPUTAIRP_RSP") & ", " & dr("NOIMPUTA") & " )"
                    sql1 = ""
                    ' Breakdown rows are only appended to the script here; they reach the database
                    ' with the rest in the second phase.
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO FROM MAGICIVA WHERE CODVENTA = " & dr("CODVENTA") & ""
                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader
                        While dr1.Read
                            importeIva = dr1("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")
                            impuesto = dr1("IMPUESTO")
                            impuesto = impuesto.Replace(".", "")
                            impuesto = impuesto.Replace(",", ".")
                            sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " _
                            & codConventas & ", " & "" & impuesto & ") " & vbNewLine

                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        dr1.Close()
                    End Try
                End If

                Dim cont As Integer
                cont = 0

                cont = cont + 1
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " _
                & " INSERT INTO CONVENTASDETALLE  ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " _
                & " VALUES ( " & codConventas & ", " & cont & ", " & dr("CUENTADEBE") & "," & importeExenta & " , " & importeGravada & " , 0 , '" & comentarioD & "' )" & vbNewLine

                If dr("IMPORTEEXENTA") <> 0 Then
                    cont = cont + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " _
                    & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " _
                    & " VALUES ( " & codConventas & ", " & cont & ", " & cuentaVentaExentaPar & ", " _
                    & importeExenta & " , 0, 1 , '" & comentarioH & "' )" & vbNewLine
                End If

                If dr("IMPORTEGRAVADA") <> 0 Then
                    cont = cont + 1

                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " _
                    & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " _
                    & " VALUES ( " & codConventas & ", " & cont & ", " & cuentaVentaGravadaPar & ", 0 , " _
                    & importeBaseImponible & " , 1 , '" & comentarioH & "' )" & vbNewLine

                End If

                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    ' The IVA line is written with an empty comment.
                    comentarioH = ""
                    cont = cont + 1

                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " _
                    & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " _
                    & " VALUES ( " & codConventas & ", " & cont & ", " & cuentaIva & ", 0 , " _
                    & importeIva & " , 1 , '" & comentarioH & "' )" & vbNewLine

                End If
                ' Keys advance only after all of a sale's statements are appended, so every
                ' statement for one sale shares the same CODCONVENTAS.
                codConventas = codConventas + 1
                codVentas = codVentas + 1
            End While
            dr.Close()
            '*****************************************************FIN DE LA INSERCION EN EL LIBRO DE VENTAS**********************************************************
            If sql = "" Then
                ' An empty script means the reader returned no sales. Returning here skips the
                ' transaction, and the Finally still closes both connections.
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            ' Phase one only reads, so a failure here returns before anything is written.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The whole script runs as one command inside one named transaction, so a failure in any
        ' sale's statements rolls back all of them.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableClientes")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit row goes through cmd within the same transaction and records lineaV as the
            ' number of sales, plus the fechaDesde - fechaHasta range.
            auditoria.InsertarMovimiento("INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CODSUCURSAL, codEmpresa), _
                                  "INTEGRACION VENTAS-CLIENTES", "", "", cotizacion1, cotizacion2, fechaasiento, Date.Now, fechaDesde & " - " & fechaHasta, "", lineaV, 1, 0, 0, _
                                  codUsuario, codEmpresa, cmd)

            myTrans.Commit()

        Catch ex As Exception

            ' As in the first phase, the user sees the exception, and every failure path returns
            ' the same text, whether or not the rollback succeeds.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionContableClientes")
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

        ' Reached only after a successful commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

End Class
End Namespace
