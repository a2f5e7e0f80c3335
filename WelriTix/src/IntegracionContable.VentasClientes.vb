Imports System.Data.SqlClient
Imports BD.ABD
Imports SentParametros.Parametros
Imports Funcion


Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Turns a company's sales into accounting entries in two phases. The first phase reads the
    ''' eligible sales and builds one SQL batch as text. For each sale, the batch inserts a
    ''' CONVENTAS header, copies the sale's MAGICIVA rows when needed, and adds numbered
    ''' CONVENTASDETALLE lines for the client debit and the exempt, taxed and IVA credits. The
    ''' second phase runs the whole batch in one Snapshot transaction, so every entry is written or
    ''' none is. The method reads the shared fields codIva, porcentajeIva and coheficienteIva
    ''' without setting them, and it reports the outcome only as a message string.
    ''' </summary>
    Public Function VentasClientes(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodCentroCosto As Long, ByVal condicionesVentas As String) As String
        Dim oLibroVenta As New GarnoVio.LibroVenta
        sql = ""
        ' FECCOMPROBANTE uses SQL Server style 103 (dd/mm/yyyy) and is later embedded as a quoted
        ' literal. ANULADO is 1 only when ESTADO is 1. The MAGICIVA column counts the sale's rows
        ' in that table and decides which insert form is used below.
        sql = "SELECT V.CODVENTA AS CODVENTA, V.NUMVENTA AS NUMCOMPROBANTE, V.CODMONEDA AS CODMONEDA, " + vbCrLf
        sql = sql + "V.CODSUCURSAL AS CODSUCURSAL, V.CODUSUARIO AS CODUSUARIO, V.CODEMPRESA AS CODEMPRESA, " + vbCrLf
        sql = sql + "V.CODCLIENTE AS CODCLIENTE, V.CODCOMPROBANTE AS CODCOMPROBANTE, " + vbCrLf
        sql = sql + "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECCOMPROBANTE, " + vbCrLf
        sql = sql + "CL.CODPLANCUENTA AS CUENTADEBE, " + vbCrLf
        sql = sql + "TC.CODPLANCUENTA AS CUENTAHABER, " + vbCrLf
        sql = sql + "TOTALEXENTA AS IMPORTEEXENTA,  " + vbCrLf
        sql = sql + "TOTALGRAVADA IMPORTEGRAVADA, TOTALIVA AS IMPORTEIVA, 0 AS IMPORTERETENCION, " + vbCrLf
        sql = sql + "CASE " + vbCrLf
        sql = sql + "WHEN V.ESTADO <> 1 THEN 0 " + vbCrLf
        sql = sql + "ELSE 1 " + vbCrLf
        sql = sql + "END AS ANULADO, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " + vbCrLf
        sql = sql + "ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, ISNULL(V.MODALIDADPAGO, 1) AS MODALIDADPAGO, " + vbCrLf
        sql = sql + "(SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS MAGICIVA, " + vbCrLf
        sql = sql + " RTRIM (CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE " + vbCrLf
        sql = sql + "FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE TC " + vbCrLf
        sql = sql + "WHERE V.CODCLIENTE = CL.CODCLIENTE " + vbCrLf
        sql = sql + "AND V.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf
        sql = sql + "AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " + vbCrLf
        ' codEmpresa is a Long, so concatenating it cannot add anything beyond digits and a sign.
        sql = sql + "AND V.CODEMPRESA = " & codEmpresa & " " & vbCrLf
        sql = sql + "AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf
        sql = sql + "AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
        ' A sale qualifies only if its ESTADO is not 0, it has no VENTASDETALLE rows, and its
        ' voucher type and client both have an account.
        sql = sql + "AND V.ESTADO <> 0  AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 " + vbCrLf
        ' Sales already present in CONVENTAS are skipped, so a second run does not duplicate
        ' entries. condicionesVentas is appended verbatim after this last condition, so it must be
        ' empty or a fragment that fits there, such as one starting with AND.
        sql = sql + "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & " " + condicionesVentas + " " + vbCrLf
        sql = sql + " ORDER BY V.FECHAVENTA "

        Try
            ' Two connections are opened because dr stays open on cnn while the lookups run
            ' through cmd1. An ADO.NET connection holds only one open reader unless MARS is
            ' enabled.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' Keys are assigned in memory. codConVentas starts from the value returned here and
            ' codVenta starts from NuevaVenta, and both are incremented once per sale read.
            Dim codConVentas As Long = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim codVenta As Long = oLibroVenta.NuevaVenta(codEmpresa)


            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' sql is cleared after the reader starts, so from here it collects only the insert
            ' batch. It stays empty when no sale matched.
            sql = ""
            Dim tamComentarioH As Integer
            Dim tamComentarioD As Integer
            Dim ImporteIva As String
            Dim int As Integer
            Dim numComprobante As String

            Dim CuentaVentaExenta As String = CargarParametrosContables(codEmpresa, "CUENTAVENTAEXENTA")
            Dim CuentaVentaGravada As String = CargarParametrosContables(codEmpresa, "CUENTAVENTAGRAVADA")

            ' An unset account parameter becomes the SQL literal NULL, so the generated VALUES
            ' list stays syntactically valid.
            If CuentaVentaExenta = "" Then
                CuentaVentaExenta = "NULL"
            End If


            If CuentaVentaGravada = "" Then
                CuentaVentaGravada = "NULL"
            End If


            sql1 = ""
            ' ISNULL over MAX always returns exactly one row. A missing IVA account therefore
            ' arrives as 0 and is mapped to NULL below.
            sql1 = "SELECT ISNULL(MAX(CUENTAHABER),0) AS CUENTAIVA " + vbCrLf
            sql1 = sql1 & "FROM IVA WHERE CODIVA = " & codIva & " AND CODEMPRESA = " & codEmpresa & " "

            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                While dr1.Read
                    cuentaIva = dr1.Item("CUENTAIVA")
                End While
            Catch ex As Exception
                Throw
            Finally
                dr1.Close()
            End Try

            If cuentaIva = "0" Then
                cuentaIva = "NULL"
            End If

            ' Each amount goes through two replacements so that a comma-decimal string becomes a
            ' SQL numeric literal. For example, "1.234,50" becomes "1234,50" and then "1234.50".
            While dr.Read
                importeExenta = dr("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                ' importeBaseImponible keeps the net taxed amount before importeGravada is
                ' overwritten with the gross figure.
                importeBaseImponible = importeGravada

                ImporteIva = dr("IMPORTEIVA")
                ImporteIva = ImporteIva.Replace(".", "")
                ImporteIva = ImporteIva.Replace(",", ".")

                ' This takes the numeric sum of taxed and IVA, which then goes through the same
                ' conversion. For example, taxed 1000 and IVA 100 store 1100 as IMPORTEGRABADA and
                ' 1000 as IMPORTEBASEIMPO.
                importeGravada = dr("IMPORTEGRAVADA") + dr("IMPORTEIVA")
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
                comentarioD = "FAC.Nº: " + Cadenas.AllTrim(dr("NUMCOMPROBANTE")) + " _ " & dr("CLIENTE")
                comentarioH = "FAC.Nº: " + Cadenas.AllTrim(dr("NUMCOMPROBANTE")) + " _ " & dr("CLIENTE")

                tamComentarioD = comentarioD.Length
                tamComentarioH = comentarioH.Length


                ' Truncation to 80 characters happens before quotes are doubled, so a cut can
                ' never split a '' pair and leave a lone quote in the literal.
                If tamComentarioD > 80 Then
                    comentarioD = comentarioD.Remove(80, tamComentarioD - 80)
                End If

                If tamComentarioH > 80 Then
                    comentarioH = comentarioH.Remove(80, tamComentarioH - 80)
                End If

                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")
                numComprobante = Convert.ToString(dr("NUMCOMPROBANTE")).Replace("'", "''")


                ' A sale with no MAGICIVA rows but a nonzero taxed amount is recorded with one IVA
                ' account, using cuentaIva, codIva, porcentajeIva and coheficienteIva. Every other
                ' sale omits those columns.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf
                    sql = sql & "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, " & vbCrLf
                    sql = sql & "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf
                    sql = sql & "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf
                    sql = sql & "CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, " & vbCrLf
                    sql = sql & "COHEFICIENTE, ANULADO, ACCION) " & vbCrLf
                    sql = sql & "VALUES(" & codConVentas & ", " & dr("CODVENTA") & ", " & codVenta & ", " & codUsuario & " , " & codEmpresa & ", " & vbCrLf & "" & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ",  " & dr("CODMONEDA") & ",  " & vbCrLf & "" & dr("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & comentarioD & "', '" & comentarioH & "', " & vbCrLf & "'" & numComprobante & "', '" & dr("FECCOMPROBANTE") & "', " & dr("TIPOIVA") & ", " & vbCrLf & "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & vbCrLf & "" & ImporteIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & vbCrLf & "" & importeBaseImponible & ", " & CodCentroCosto & ", 0, 0, " & codIva & ", " & vbCrLf & "" & porcentajeIva & ", " & coheficienteIva & ", " & dr("ANULADO") & ", 0)" & vbCrLf
                Else
                    ' This form also covers fully exempt sales. Their MAGICIVA query returns no
                    ' rows, so only the header is inserted.
                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf
                    sql = sql & "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & vbCrLf
                    sql = sql & "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf
                    sql = sql & "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf
                    sql = sql & "CODCENTRO, DESDETICKET, HASTATICKET, " & vbCrLf
                    sql = sql & "ANULADO, ACCION) " & vbCrLf
                    sql = sql & "VALUES(" & codConVentas & ", " & dr("CODVENTA") & ", " & codVenta & ", " & codUsuario & " , " & codEmpresa & ", " & vbCrLf & "" & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ",  " & dr("CODMONEDA") & ",  " & vbCrLf & "" & dr("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", '" & comentarioD & "', '" & comentarioH & "', " & vbCrLf & "'" & numComprobante & "', '" & dr("FECCOMPROBANTE") & "', " & dr("TIPOIVA") & ", " & vbCrLf & "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & vbCrLf & "" & ImporteIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & vbCrLf & "" & importeBaseImponible & ", " & CodCentroCosto & ", 0, 0, " & vbCrLf & "" & dr("ANULADO") & ", 0)" & vbCrLf
                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO " & vbCrLf
                    sql1 = sql1 & "FROM MAGICIVA WHERE CODVENTA = " & dr("CODVENTA") & ""

                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader
                        ' Each MAGICIVA row of the sale is re-inserted with the same amount
                        ' conversion, linked to the new header through codConVentas.
                        While dr1.Read
                            ImporteIva = dr1("IMPORTE")
                            ImporteIva = ImporteIva.Replace(".", "")
                            ImporteIva = ImporteIva.Replace(",", ".")

                            impuesto = dr1("IMPUESTO")
                            impuesto = impuesto.Replace(".", "")
                            impuesto = impuesto.Replace(",", ".")

                            sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & vbCrLf
                            sql = sql & "VALUES(" & dr1("CODIVA") & ", " & ImporteIva & ", " & codConVentas & ", " & vbCrLf & "" & impuesto & ") " & vbCrLf

                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        dr1.Close()
                    End Try

                End If

                ' Line numbering restarts at 1 for every sale. The client debit line is always
                ' first, with tipomovimiento 0, and carries the exempt amount and the gross taxed
                ' amount.
                int = 0
                int = int + 1
                ' Each detail insert is guarded by an existence check on CONVENTASDETALLE, so the
                ' batch still runs on databases without that table.
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf
                sql = sql & " INSERT INTO CONVENTASDETALLE  ( codconventas, conlinea, codplancuenta," & _
                       "importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf
                sql = sql & " VALUES ( " & codConVentas & ", " & int & ", " & dr("CUENTADEBE") & "," & _
                            "" & importeExenta & " , " & importeGravada & " , 0 , '" & comentarioD & "' )" & vbCrLf


                If dr("IMPORTEEXENTA") <> 0 Then
                    int = int + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf
                    sql = sql & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta," & _
                       "importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf
                    sql = sql & " VALUES ( " & codConVentas & ", " & int & ", " & CuentaVentaExenta & ", " & _
                                "" & importeExenta & " , 0, 1 , '" & comentarioH & "' )" & vbCrLf
                End If

                If dr("IMPORTEGRAVADA") <> 0 Then
                    int = int + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf
                    sql = sql & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta," & _
                       "importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf
                    sql = sql & " VALUES ( " & codConVentas & ", " & int & ", " & CuentaVentaGravada & ", " & _
                                "0 , " & importeBaseImponible & " , 1 , '" & comentarioH & "' )" & vbCrLf
                End If

                ' The IVA credit line uses the same condition as the single-IVA header, so sales
                ' with MAGICIVA rows get no IVA detail line here. Its comment is cleared first.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    comentarioH = ""
                    int = int + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf
                    sql = sql & " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta," & _
                        "importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf
                    sql = sql & " VALUES ( " & codConVentas & ", " & int & ", " & cuentaIva & ", 0 , " & ImporteIva & " , " & _
                        "1 , '" & comentarioH & "' )" & vbCrLf
                End If

                codConVentas = codConVentas + 1
                codVenta = codVenta + 1

            End While



            ' The batch is empty only when the reader returned no rows, so this message means no
            ' sale qualified.
            If sql = "" Then 'No hay comprobantes nuevos para hacer la Integracion
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' Any failure while building the batch returns before anything is written, and Finally
            ' closes both read connections.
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
            ' Nothing has been persisted until this point. SQL Server accepts Snapshot isolation
            ' only when the database allows it; otherwise this call fails and the error message is
            ' returned.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableClientes")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' All headers, MAGICIVA copies and detail lines run as one command, so a failing
            ' statement rolls back every sale in the run.
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                ' The rollback names the same transaction that was started above. Whether or not
                ' the rollback itself fails, the caller receives the same error message.
                myTrans.Rollback("IntegracionContableClientes")
            Catch ex1 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' The connection is closed on both the commit path and the error path.
            ser.Cerrar(cnn)
        End Try

        ' This message is reached only after a successful commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"


    End Function


End Class
End Namespace
