Imports System.Data.SqlClient
Imports BD

Imports Funcion.Cadenas


Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Posts sales that carry header totals but no VENTASDETALLE lines. For each sale it writes a
    ''' CONVENTAS row, either with its own IVA data or with copies of the sale's existing MAGICIVA
    ''' rows, plus CONVENTASDETALLE journal lines. Reading uses two connections and only builds the
    ''' shared sql text. One transaction then runs that text. CodCentroCosto is written as
    ''' CODCENTRO, and condicionesVentas is added to the WHERE clause.
    ''' </summary>
    Public Function VentasClientes(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodCentroCosto As Long, ByVal condicionesVentas As String) As String

        ' NuevaVenta on this object gives the first NUMVENTA value, which then rises by one per
        ' sale.
        Dim venta As New GarnoVio.LibroVenta
       

        sql = ""


        ' Returns one row per sale with no grouping, taking amounts from the stored TOTALEXENTA,
        ' TOTALGRAVADA and TOTALIVA. The date is text in style 103 (dd/mm/yyyy), the credit
        ' account comes from the comprobante type, and MAGICIVA counts rows already linked to the
        ' sale. Only sales with ESTADO not 0, no detail lines and no CONVENTAS row are kept.
        ' ESTADO 1 gives ANULADO 1, while any other state, such as 2, gives 0. condicionesVentas
        ' goes before ORDER BY, so it must be empty or start with AND.
        sql = "SELECT V.CODVENTA AS CODVENTA, " & _
              "V.NUMVENTA AS NUMCOMPROBANTE, " & _
              "V.CODMONEDA AS CODMONEDA, " & _
              "V.CODSUCURSAL AS CODSUCURSAL, " & _
              "V.CODUSUARIO AS CODUSUARIO, " & _
              "V.CODEMPRESA AS CODEMPRESA, " & _
               "V.CODCLIENTE AS CODCLIENTE, " & _
               "V.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
                "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECCOMPROBANTE, " & _
                 "CL.CODPLANCUENTA AS CUENTADEBE, " & _
                  "TC.CODPLANCUENTA AS CUENTAHABER, " & _
                   "TOTALEXENTA AS IMPORTEEXENTA, " & _
                    " TOTALGRAVADA IMPORTEGRAVADA, " & _
                     "TOTALIVA AS IMPORTEIVA, " & _
                      "0 AS IMPORTERETENCION, " & _
                       "CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO, " & _
                        "V.COTIZACION1 AS COTIZACION1, " & _
                        "V.COTIZACION2 AS COTIZACION2, " & _
                        "ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, " & _
                        "ISNULL(V.MODALIDADPAGO, 1) AS MODALIDADPAGO, " & _
                        "(SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS MAGICIVA, " & _
                        " RTRIM (CL.APELLIDO)+ ' ' +" & _
                        " RTRIM(CL.NOMBRE) AS CLIENTE," & _
                        " ISNULL(V.IMPUTAIVA,0) AS IMPUTAIVA," & _
                        " ISNULL(IMPUTAIRE,0) AS IMPUTAIRE," & _
                        " ISNULL(V.IMPUTAIRP_RSP,0) AS IMPUTAIRP_RSP," & _
                        " ISNULL(V.NOIMPUTA,0) AS NOIMPUTA" & _
                         " FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE TC" & _
              " WHERE V.CODCLIENTE = CL.CODCLIENTE" & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL" & _
              " AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE" & _
              " AND V.CODEMPRESA = " & codEmpresa & _
              " AND TC.CODPLANCUENTA IS NOT NULL" & _
              " AND CL.CODPLANCUENTA IS NOT NULL" & _
              " AND V.ESTADO <> 0 " & _
              " AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0" & _
              " AND (SELECT COUNT(CV.CODVENTA) " & _
                     "FROM CONVENTAS CV" & _
                     " WHERE CV.CODVENTA = V.CODVENTA) = 0 " & _
               " " & condicionesVentas & " " & _
              " ORDER BY V.FECHAVENTA "

        Try

            ' Two connections are opened: dr keeps cnn busy for the whole loop, and the
            ' IVA-account and MAGICIVA readers run on cnn1.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' The first CONVENTAS key is read once here. Each sale then takes the next consecutive
            ' value in memory.
            Dim codConVenta As Long = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim codVenta As Long
            codVenta = venta.NuevaVenta(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            sql = ""
            Dim exenta As String
            Dim numDetalle, LongComentario, LongComentarioD As Integer
            ' Ledger accounts for the exempt and taxed credit lines of CONVENTASDETALLE, read once
            ' for all sales of the company.
            Dim cuentaExenta As String = CargarParametrosContables(codEmpresa, "CUENTAVENTAEXENTA")
            Dim cuentaGravada As String = CargarParametrosContables(codEmpresa, "CUENTAVENTAGRAVADA")

            ' An empty parameter becomes the literal NULL, so the detail INSERT reads, for
            ' example, "VALUES ( 7, 2, NULL, 200 ..." instead of leaving an empty slot in the
            ' value list.
            If cuentaExenta = "" Then
                cuentaExenta = "NULL"
            End If

            If cuentaGravada = "" Then
                cuentaGravada = "NULL"
            End If

            sql1 = ""
            ' ISNULL(MAX(...),0) makes the query return exactly one row, with 0 when the IVA table
            ' has no row for the shared codIva and this company. That codIva is also written as
            ' CODIVA below.
            sql1 = "SELECT ISNULL(MAX(CUENTAHABER),0) AS CUENTAIVA FROM IVA " & _
                   "WHERE CODIVA = " & codIva & _
                   " AND CODEMPRESA = " & codEmpresa & " "
            Try

                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader

                ' The single row sets cuentaIva, which then serves every sale in the loop.
                While dr1.Read
                    cuentaIva = dr1("CUENTAIVA")
                End While
            Catch ex As Exception
                Throw
            Finally
                ' Closing here frees cnn1 for the MAGICIVA queries inside the loop.
                dr1.Close()
            End Try

            ' A 0 from the ISNULL fallback becomes the literal NULL for CUENTAI and the IVA detail
            ' line.
            If cuentaIva = "0" Then
                cuentaIva = "NULL"
            End If

            ' One iteration per sale. Each one appends a CONVENTAS INSERT, any MAGICIVA copies,
            ' and one to four detail lines, then advances both counters.
            While dr.Read

                ' CStr uses the current culture, and the Replace pair expects "." thousands with
                ' "," decimals, so 1500,75 becomes "1500.75". Every amount and exchange rate below
                ' follows the same rule.
                importeExenta = CStr(dr("IMPORTEEXENTA"))
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = CStr(dr("IMPORTEGRAVADA"))
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                ' The taxable base keeps the net taxed amount before the gross value replaces
                ' importeGravada.
                importeBaseImponible = importeGravada

                ' Despite its name, exenta holds the normalized IVA amount. It is written to
                ' IMPORTEIVA and to the IVA detail line.
                exenta = CStr(dr("IMPORTEIVA"))
                exenta = exenta.Replace(".", "")
                exenta = exenta.Replace(",", ".")

                ' Adds the taxed total and the IVA total and stores the result as text. With
                ' numeric columns, 1000 and 100 give "1100" for IMPORTEGRABADA and the customer
                ' line, while the base stays "1000".
                importeGravada = dr("IMPORTEGRAVADA") + dr("IMPORTEIVA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeRetencion = "0"

                cotizacion1 = CStr(dr("COTIZACION1"))
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = CStr(dr("COTIZACION2"))
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                cuentaD = dr("CUENTADEBE")
                cuentaH = dr("CUENTAHABER")

                ' Both comments are the trimmed invoice number followed by the customer's trimmed
                ' surname and name.
                comentarioD = "FAC.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " _ "  & dr("CLIENTE")
                comentarioH = "FAC.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " _ "  & dr("CLIENTE")

                LongComentarioD = comentarioD.Length
                LongComentario = comentarioH.Length

                ' Truncation comes before doubling quotes, so no escaped quote pair is cut in
                ' half. A 95-character comment keeps its first 80, and one that contains quotes
                ' can grow past 80 afterwards.
                If LongComentarioD > 80 Then
                    comentarioD = comentarioD.Remove(80, LongComentarioD - 80)
                End If

                If LongComentario > 80 Then
                    comentarioH = comentarioH.Remove(80, LongComentario - 80)
                End If

                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")

                ' The number is quoted in the INSERT, so its quotes are doubled.
                Dim numComprobante As String = ("" & dr("NUMCOMPROBANTE")).Replace("'", "''")


                ' -------------------------------------------------------
                ' INSERTAMOS PARTE A PARTE EN CONVENTAS 
                ' -------------------------------------------------------
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then

                    ' Taken when the sale has no MAGICIVA rows yet and a nonzero taxed total. The
                    ' CONVENTAS row then carries its own IVA data: CUENTAI, codIva, porcentajeIva
                    ' and coheficienteIva. This method writes those shared fields as they stand,
                    ' so they must already be SQL numeric literals. VB's And evaluates both
                    ' comparisons.
                    sql = sql & "INSERT INTO CONVENTAS(" & _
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
                                           "CUENTAI, " & _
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
                                           "CODIVA, " & _
                                           "PORCENTAJEIVA, " & _
                                           "COHEFICIENTE, " & _
                                           "ANULADO, ACCION, " & _
                                           "IMPUTAIVA, " & _
                                           "IMPUTAIRE, " & _
                                           "IMPUTAIRP_RSP, " & _
                                           "NOIMPUTA" & _
                                           ")" & _
                                           " VALUES(" & CStr(codConVenta) & ", " & _
                                           dr("CODVENTA") & ", " & _
                                           CStr(codVenta) & ", " & _
                                           CStr(codUsuario) & " , " & _
                                           CStr(codEmpresa) & ", " & _
                                           "" & _
                                           dr("CODCOMPROBANTE") & ", " & _
                                           dr("CODSUCURSAL") & ",  " & _
                                           dr("CODMONEDA") & ",  " & _
                                           "" & _
                                           dr("CODCLIENTE") & ", " & _
                                           cuentaH & ", " & _
                                           cuentaD & ", " & _
                                           cuentaIva & ", " & _
                                           "'" & comentarioD & "', " & _
                                           "'" & comentarioH & "', " & _
                                           "'" & _
                                           numComprobante & "', " & _
                                           "'" & dr("FECCOMPROBANTE") & "', " & _
                                           dr("TIPOIVA") & ", " & _
                                           "" & _
                                           importeExenta & ", " & _
                                           importeRetencion & ", " & _
                                           importeGravada & ", " & _
                                           "" & _
                                           exenta & ", " & _
                                           cotizacion1 & ", " & _
                                           cotizacion2 & ", " & _
                                           "GETDATE(), " & _
                                           "" & _
                                           importeBaseImponible & ", " & _
                                           CodCentroCosto & ", " & _
                                           "0, " & _
                                           "0, " & _
                                           codIva & ", " & _
                                           "" & _
                                           porcentajeIva & ", " & _
                                           coheficienteIva & ", " & _
                                           dr("ANULADO") & ", " & _
                                           "0," & _
                                           dr("IMPUTAIVA") & ", " & _
                                           dr("IMPUTAIRE") & ", " & _
                                           dr("IMPUTAIRP_RSP") & ", " & _
                                           dr("NOIMPUTA") & " )"

                Else
                    ' Otherwise the row has no IVA columns. The sale's existing MAGICIVA rows are
                    ' copied below under the new CONVENTAS key. This branch also covers sales
                    ' whose taxed total is 0.
                    sql = sql & "INSERT INTO CONVENTAS(" & _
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
                                         "ANULADO, ACCION, " & _
                                         "IMPUTAIVA, " & _
                                         "IMPUTAIRE, " & _
                                         "IMPUTAIRP_RSP, " & _
                                         "NOIMPUTA" & _
                                         ")" & _
                                         " VALUES(" & CStr(codConVenta) & ", " & _
                                         dr("CODVENTA") & ", " & _
                                         CStr(codVenta) & ", " & _
                                         CStr(codUsuario) & " , " & _
                                         CStr(codEmpresa) & ", " & _
                                         "" & _
                                         dr("CODCOMPROBANTE") & ", " & _
                                         dr("CODSUCURSAL") & ",  " & _
                                         dr("CODMONEDA") & ",  " & _
                                         "" & _
                                         dr("CODCLIENTE") & ", " & _
                                         cuentaH & ", " & _
                                         cuentaD & ", " & _
                                         "'" & comentarioD & "', " & _
                                         "'" & comentarioH & "', " & _
                                         "'" & _
                                         numComprobante & "', " & _
                                         "'" & dr("FECCOMPROBANTE") & "', " & _
                                         dr("TIPOIVA") & ", " & _
                                         "" & _
                                         importeExenta & ", " & _
                                         importeRetencion & ", " & _
                                         importeGravada & ", " & _
                                         "" & _
                                         exenta & ", " & _
                                         cotizacion1 & ", " & _
                                         cotizacion2 & ", " & _
                                         "GETDATE(), " & _
                                         "" & _
                                         importeBaseImponible & ", " & _
                                         CodCentroCosto & ", " & _
                                         "0, " & _
                                         "0, " & _
                                         "" & dr("ANULADO") & ", 0,"
                    ' Closes the value list with the four IMPUTA flags, which the query turned
                    ' into 0 when null.
                    sql = sql & dr("IMPUTAIVA") & ", " & dr("IMPUTAIRE") & ", " & dr("IMPUTAIRP_RSP") & ", " & dr("NOIMPUTA") & " )"
                    sql1 = ""
                    ' Reads the rates already recorded for this sale by CODVENTA, so they can be
                    ' linked to the new CONVENTAS key.
                    sql1 = "SELECT CODIVA AS CODIVA, " & _
                           "IMPORTE AS IMPORTE, " & _
                           "IMPUESTO AS IMPUESTO " & _
                           "FROM MAGICIVA " & _
                           "WHERE CODVENTA = " & dr("CODVENTA") & ""
                    Try

                                    cmd1.Connection = cnn1
                                    cmd1.CommandText = sql1
                                    ' Runs on cnn1 because dr still holds cnn.
                                    dr1 = cmd1.ExecuteReader

                                    While dr1.Read
                                        ' exenta is overwritten here with each copied base amount.
                                        ' The IVA detail line reads exenta only when this branch
                                        ' was not taken, so there it still holds IMPORTEIVA.
                                        exenta = CStr(dr1("IMPORTE"))
                                        exenta = exenta.Replace(".", "")
                                        exenta = exenta.Replace(",", ".")

                                        impuesto = CStr(dr1("IMPUESTO"))
                                        impuesto = impuesto.Replace(".", "")
                                        impuesto = impuesto.Replace(",", ".")

                                        ' Each copy keeps the rate and amounts and points to
                                        ' CODCONVENTAS instead of the sale.
                                        sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & _
                                                    "VALUES(" & dr1("CODIVA") & ", " & _
                                                    exenta & ", " & _
                                                    codConVenta & ", " & _
                                                    "" & _
                                                    impuesto & ") " & _
                                                    vbNewLine
                                    End While

                            Catch ex As Exception
                                ' Hands the error to the outer handler, which shows it and returns
                                ' the error message.
                                Throw
                            Finally
                                ' Closing here lets the next sale reuse cnn1.
                                dr1.Close()
                    End Try
                End If

                numDetalle = 0
                numDetalle = numDetalle + 1

                '--------------------------------------------------------
                ' INSERTAMOS DETALLE PARA EL SUB DIARIO CONTABLE (VENTA)
                '--------------------------------------------------------
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                            " INSERT INTO CONVENTASDETALLE " & _
                            " ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                            " VALUES ( " & CStr(codConVenta) & ", " & CStr(numDetalle) & ", " & dr("CUENTADEBE") & "," & importeExenta & " , " & importeGravada & " , 0 , '" & comentarioD & "' )" & vbNewLine

                ' The exempt line goes to the CUENTAVENTAEXENTA account with tipomovimiento 1.
                ' When it is skipped, the following lines take the next numbers, so numbering has
                ' no gaps.
                If dr("IMPORTEEXENTA") <> 0 Then
                    numDetalle = numDetalle + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                                " INSERT INTO CONVENTASDETALLE " & _
                                " ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                                " VALUES ( " & CStr(codConVenta) & ", " & CStr(numDetalle) & ", " & cuentaExenta & ", " & importeExenta & " , 0, 1 , '" & comentarioH & "' )" & vbNewLine
                End If

                ' The taxed line posts the net base, not the gross, to the CUENTAVENTAGRAVADA
                ' account.
                If dr("IMPORTEGRAVADA") <> 0 Then
                    numDetalle = numDetalle + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                                " INSERT INTO CONVENTASDETALLE " & _
                                " ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                                " VALUES ( " & CStr(codConVenta) & ", " & CStr(numDetalle) & ", " & cuentaGravada & ", 0 , " & importeBaseImponible & " , 1 , '" & comentarioH & "' )" & vbNewLine
                End If

                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    ' The IVA line gets an empty comment. comentarioH is rebuilt for the next sale
                    ' before it is read again.
                    comentarioH = ""
                    numDetalle = numDetalle + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                                " INSERT INTO CONVENTASDETALLE " & _
                                " ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                                " VALUES ( " & CStr(codConVenta) & ", " & CStr(numDetalle) & ", " & cuentaIva & ", 0 , " & exenta & " , 1 , '" & comentarioH & "' )" & vbNewLine
                End If

                ' Each sale consumes exactly one CONVENTAS key and one NUMVENTA value.
                codConVenta = codConVenta + 1
                codVenta = codVenta + 1

            End While

            ' Any returned row adds text, so an empty batch means no sale matched.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception

            ' A reading failure is shown and stops the method before anything is written.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Runs on every exit from the reading phase, including the Return statements.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try

            ' Writing phase: the whole batch runs as one command in a named ReadCommitted
            ' transaction and is committed only if it completes.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableClientes")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            ' Unlike the reading phase, the exception is shown here before the rollback is tried.
            MsgBox(ex.ToString)
            Try
                ' If the rollback throws too, the same error message is returned either way.
                myTrans.Rollback("IntegracionContableClientes")
            Catch exRoll As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then

                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closes the write connection on success and on failure.
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"


    End Function

End Class
End Namespace
