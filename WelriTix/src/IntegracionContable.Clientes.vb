Imports System.Data.SqlClient
Imports GarnoVio
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "INTEGRACION DE CLIENTES"
    ''' <summary>
    ''' Collects every pending sale of company codEmpresa into one SQL script, then executes it as a
    ''' single transaction. Each sale yields a CONVENTAS header, either an IVA detail line or copies
    ''' of its MAGICIVA rows, and CONVENTASDETALLE lines. All outcomes are reported as message
    ''' strings. The method depends on class-level fields (sql, sucursal, condiciones, codIva,
    ''' cenCosto, porcentajeIva, coheficienteIva, cuentaIva) and rewrites several of them.
    ''' </summary>
    Public Function Clientes(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String

        Dim nv As New LibroVenta()

        ' The shared sql field holds the selection query first and later the generated insert
        ' script.
        sql = ""
        ' Sales qualify when ESTADO is not 0, they have no VENTASDETALLE rows and no CONVENTAS
        ' row, and both the customer and the document type have an account. The last test means an
        ' already-posted sale is never picked again. sucursal follows S.NUMSUCURSAL directly, so
        ' it must include its comparison; condiciones is spliced before ORDER BY and so must be
        ' empty or begin with AND. Style 103 gives dd/mm/yyyy text, and ANULADO is 1 only for
        ' ESTADO = 1.
        sql = "SELECT V.CODVENTA AS CODVENTA, V.NUMVENTA AS NUMCOMPROBANTE, V.CODMONEDA AS CODMONEDA, " & vbCrLf & _
              "V.CODSUCURSAL AS CODSUCURSAL, V.CODUSUARIO AS CODUSUARIO, V.CODEMPRESA AS CODEMPRESA, " & vbCrLf & _
              "V.CODCLIENTE AS CODCLIENTE, V.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
              "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECCOMPROBANTE, " & vbCrLf & _
              "CL.CODPLANCUENTA AS CUENTADEBE, " & vbCrLf & _
              "TC.CODPLANCUENTA AS CUENTAHABER, " & vbCrLf & _
              "TOTALEXENTA AS IMPORTEEXENTA,  " & vbCrLf & _
              "TOTALGRAVADA IMPORTEGRAVADA, TOTALIVA AS IMPORTEIVA, 0 AS IMPORTERETENCION, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN V.ESTADO <> 1 THEN 0 " & vbCrLf & _
              "ELSE 1 " & vbCrLf & _
              "END AS ANULADO, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
              "ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, ISNULL(V.MODALIDADPAGO, 1) AS MODALIDADPAGO, " & vbCrLf & _
              "(SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS MAGICIVA, " & vbCrLf & _
              " RTRIM (CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE " & vbCrLf & _
              "FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE TC " & vbCrLf & _
              "WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
              "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              "AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              "AND V.ESTADO <> 0  AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 " & vbCrLf & _
              "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0 " & _
              " " & condiciones & " " & vbCrLf & _
              " ORDER BY V.FECHAVENTA "


        ' First phase: read and build. An exception here is shown and ends the method with nothing
        ' written.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()
            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            ' A second connection is opened because dr occupies cnn until the loop ends, and the
            ' IVA-account and MAGICIVA lookups must run meanwhile.
            cnn1 = ser.Abrir()

            ' codConventa starts at the highest CODCONVENTAS plus one and codNumVenta at
            ' NuevaVenta's value. Both grow by one per sale, so a batch of three sales starting at
            ' 50 uses 50, 51 and 52.
            Dim codConventa As Long = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim codNumVenta As Long = nv.NuevaVenta(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' sql now starts collecting INSERT statements; the empty-script test after the loop
            ' relies on this reset.
            sql = ""
            Dim Parametros As String

            ' Dropping points and turning the comma into a point converts comma-decimal text into
            ' a SQL literal, e.g. "21,5" becomes "21.5". The same steps are applied to each amount
            ' below.
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            ' Parametros and Parametros2 hold the accounts for exempt and taxed sales; an empty
            ' value is replaced by the literal NULL so the detail VALUES lists stay complete.
            Parametros = CargarParametrosContables(codEmpresa, "CUENTAVENTAEXENTA")
            Dim Parametros2 As String = CargarParametrosContables(codEmpresa, "CUENTAVENTAGRAVADA")

            If Parametros = "" Then
                Parametros = "NULL"
            End If
            If Parametros2 = "" Then
                Parametros2 = "NULL"
            End If

            sql1 = ""
            ' ISNULL around MAX guarantees one row, with 0 when no IVA entry matches codIva and
            ' the company.
            sql1 = "SELECT ISNULL(MAX(CUENTAHABER),0) AS CUENTAIVA " & vbCrLf & _
                   "FROM IVA WHERE CODIVA = " & codIva & " AND CODEMPRESA = " & codEmpresa & " "

            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader

                While dr1.Read()
                    cuentaIva = CType(dr1.Item("CUENTAIVA"), String)
                End While

            Catch ex As Exception
                Throw

            Finally
                ' The reader on cnn1 has to be closed before the per-sale MAGICIVA query can reuse
                ' that connection.
                dr1.Close()
            End Try

            ' The 0 returned for a missing IVA account is written as NULL in both
            ' CONVENTAS.CUENTAI and the IVA detail line.
            If cuentaIva = "0" Then
                cuentaIva = "NULL"
            End If
            While dr.Read


                ' Amounts are turned into text because they are spliced straight into the script.
                importeExenta = CType(dr.Item("IMPORTEEXENTA"), String)
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = CType(dr.Item("IMPORTEGRAVADA"), String)
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                ' The net taxed amount is kept as the base before importeGravada is overwritten
                ' with net plus IVA.
                importeBaseImponible = importeGravada

                ' importeIva is declared per sale and written into the header before the MAGICIVA
                ' loop reuses it for each copied row.
                Dim importeIva As String = CType(dr.Item("IMPORTEIVA"), String)
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                importeGravada = dr.Item("IMPORTEGRAVADA") + dr.Item("IMPORTEIVA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeRetencion = "0"

                cotizacion1 = CType(dr.Item("COTIZACION1"), String)
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = CType(dr.Item("COTIZACION2"), String)
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                cuentaD = dr.Item("CUENTADEBE")
                cuentaH = dr.Item("CUENTAHABER")

                comentarioD = "Venta s/ Doc.Nº: " + Funcion.Cadenas.AllTrim(CType(dr.Item("NUMCOMPROBANTE"), String)) + " del " & dr.Item("FECCOMPROBANTE") & " " & dr.Item("CLIENTE")
                comentarioH = "Venta s/ Doc.Nº: " + Funcion.Cadenas.AllTrim(CType(dr.Item("NUMCOMPROBANTE"), String)) + " del " & dr.Item("FECCOMPROBANTE") & " " & dr.Item("CLIENTE")

                Dim largoComD As Int32 = comentarioD.Length
                Dim largoComH As Int32 = comentarioH.Length

                ' Cuts each comment to its first 80 characters; quote doubling happens afterwards,
                ' so the stored text stays within 80 characters.
                If largoComD > 80 Then comentarioD = comentarioD.Remove(80, largoComD - 80)
                If largoComH > 80 Then comentarioH = comentarioH.Remove(80, largoComH - 80)

                ' Single quotes are doubled so a customer name containing one does not end the SQL
                ' string literal.
                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")

                ' The document number is inserted as a quoted string, so its quotes are doubled as
                ' well.
                Dim numComprobante As String = CType(dr.Item("NUMCOMPROBANTE"), String).Replace("'", "''")

                ' A sale without MAGICIVA rows and with a nonzero taxed amount is posted under the
                ' single codIva, with its account, percentage and coefficient in the header. Any
                ' other sale omits those columns and takes its IVA breakdown from MAGICIVA, which
                ' may be empty when the taxed amount is 0.
                If dr.Item("MAGICIVA") = 0 And dr.Item("IMPORTEGRAVADA") <> 0 Then
                    sql = sql + "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                                "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, " & vbCrLf & _
                                "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf & _
                                "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf & _
                                "CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, " & vbCrLf & _
                                "COHEFICIENTE, ANULADO, ACCION) " & vbCrLf & _
                                "VALUES(" & codConventa & ", " & dr.Item("CODVENTA") & ", " & codNumVenta & ", " & codUsuario & " , " & codEmpresa & ", " & vbCrLf & _
                                "" & dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & vbCrLf & _
                                "" & dr.Item("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & comentarioD & "', '" & comentarioH & "', " & vbCrLf & _
                                "'" & numComprobante & "', '" & dr.Item("FECCOMPROBANTE") & "', " & dr.Item("TIPOIVA") & ", " & vbCrLf & _
                                "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & vbCrLf & _
                                "" & importeIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & vbCrLf & _
                                "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & codIva & ", " & vbCrLf & _
                                "" & porcentajeIva & ", " & coheficienteIva & ", " & dr.Item("ANULADO") & ", 0)" & vbCrLf
                Else

                    sql = sql + "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                                "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & vbCrLf & _
                                "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf & _
                                "IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf & _
                                "CODCENTRO, DESDETICKET, HASTATICKET, " & vbCrLf & _
                                "ANULADO, ACCION) " & vbCrLf & _
                                "VALUES(" & codConventa & ", " & dr.Item("CODVENTA") & ", " & codNumVenta & ", " & codUsuario & " , " & codEmpresa & ", " & vbCrLf & _
                                "" & dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & vbCrLf & _
                                "" & dr.Item("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", '" & comentarioD & "', '" & comentarioH & "', " & vbCrLf & _
                                "'" & numComprobante & "', '" & dr.Item("FECCOMPROBANTE") & "', " & dr.Item("TIPOIVA") & ", " & vbCrLf & _
                                "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & vbCrLf & _
                                "" & importeIva & ", " & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & vbCrLf & _
                                "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & vbCrLf & _
                                "" & dr.Item("ANULADO") & ", 0)" & vbCrLf

                    ' Each MAGICIVA row of the sale is copied with the new CODCONVENTAS; these
                    ' inserts are only added to the script here.
                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO " & vbCrLf & _
                           "FROM MAGICIVA WHERE CODVENTA = " & dr.Item("CODVENTA") & ""
                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader

                        While dr1.Read()
                            importeIva = CType(dr1.Item("IMPORTE"), String)
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")

                            impuesto = CType(dr1.Item("IMPUESTO"), String)
                            impuesto = impuesto.Replace(".", "")
                            impuesto = impuesto.Replace(",", ".")

                            ' The copies appear in the script right after their header, so the
                            ' header row exists when they run.
                            sql = sql + "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & vbCrLf & _
                                  "VALUES(" & dr1.Item("CODIVA") & ", " & importeIva & ", " & codConventa & ", " & vbCrLf & _
                                  "" & impuesto & ") " & vbCrLf
                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        dr1.Close()
                    End Try

                End If

                Dim lineap As Integer = 0
                lineap = lineap + 1
                ' The existence check on CONVENTASDETALLE makes each detail insert a no-op where
                ' that table is absent, without failing the batch.
                sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                            " INSERT INTO CONVENTASDETALLE  ( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                            " VALUES ( " + CStr(codConventa) + ", " + CStr(lineap) + ", " & dr.Item("CUENTADEBE") & "," & importeExenta & " , " & importeGravada & " , 0 , '" & comentarioD & "' )" & vbCrLf

                If dr.Item("IMPORTEEXENTA") <> 0 Then
                    lineap = lineap + 1
                    sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                                " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                                " VALUES ( " + CStr(codConventa) + ", " + CStr(lineap) + ", " + Parametros + ", " + importeExenta + " , 0, 1 , '" + comentarioH + "' )" & vbCrLf
                End If
                If dr.Item("IMPORTEGRAVADA") <> 0 Then
                    lineap = lineap + 1
                    sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                                " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                                " VALUES ( " + CStr(codConventa) + ", " + CStr(lineap) + ", " + Parametros2 + ", 0 , " + importeBaseImponible + " , 1 , '" + comentarioH + "' )" & vbCrLf
                End If
                ' Uses the same test as the header, so only sales posted under the single IVA code
                ' get this line, and it is written with an empty comment.
                If dr.Item("MAGICIVA") = 0 And dr.Item("IMPORTEGRAVADA") <> 0 Then
                    comentarioH = ""
                    lineap = lineap + 1
                    sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                                " INSERT INTO CONVENTASDETALLE  ( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                                " VALUES ( " + CStr(codConventa) + ", " + CStr(lineap) + ", " + cuentaIva + ", 0 , " + importeIva + " , 1 , '" + comentarioH + "' )" & vbCrLf

                End If

                ' Both keys advance for the next sale.
                codConventa = codConventa + 1
                codNumVenta = codNumVenta + 1

            End While
            ' Each sale appends at least one statement, so an empty script can only mean no sales
            ' were selected.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' The Finally closes both connections even when the method returns early from the Try
            ' or Catch.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Second phase: the complete script runs as one batch inside one transaction, so all sales
        ' are posted together or not at all.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()
            ' Snapshot isolation works only on a database that allows it; otherwise the batch
            ' fails and is rolled back.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableClientes")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                ' If the rollback also fails, the same error message is still returned.
                myTrans.Rollback("IntegracionContableClientes")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ser.Cerrar(cnn)
        End Try

        ' Only reached after the commit succeeds.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function
#End Region


End Class
End Namespace
