Imports BD
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Exception

Imports Funcion.Cadenas
Imports Funcion.Funcion

Imports SentParametros
Imports GarnoVio
Imports SentLibroCompra
Imports SentAuditoria
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts unposted purchases to the accounting interface in two phases. The read phase walks
    ''' every qualifying COMPRAS row and only appends INSERT statements to the shared sql string.
    ''' The write phase then runs that whole string as one batch inside a transaction, so a failure
    ''' while reading leaves the database untouched. The class field sucursal must start with a
    ''' comparison operator, condiciones must be empty or start with AND, and tipoIva, codIva,
    ''' porcentajeIva, coheficienteIva and cenCosto supply values copied into the rows.
    ''' </summary>
    Public Function Proveedores(ByVal codEmpresa As Long,
                                ByVal codUsuario As Long,
                                ByVal canDecimales As Integer) As String
        Dim lCompra As New LibroCompra
        ' Selects status-5 purchases of the company whose expense type and supplier both have a
        ' ledger account and that have no CONCOMPRAS row yet, so a second run skips what the first
        ' posted. The comma-joined tables act as inner joins, so a purchase without a matching
        ' branch, currency, expense type or voucher type is left out. IMPORTERETENCION is 0 when
        ' there are no withholdings, and MAGICIVA counts the per-rate tax rows, which later picks
        ' the insert shape.
        sql = "SELECT C.CODCOMPRA AS CODCOMPRA, C.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
                                     " C.CODSUCURSAL AS CODSUCURSAL, C.CODMONEDA AS CODMONEDA, M.DECIMALES AS DECIMALES, C.CODUSUARIO AS CODUSUARIO, " & _
                                     " C.CODEMPRESA AS CODEMPRESA, C.CODPROVEEDOR AS CODPROVEEDOR, " & _
                                     " RTRIM(C.NUMCOMPRA) AS NUMCOMPROBANTE, C.FECHACOMPRA AS FECCOMPROBANTE, " & _
                                     " C.TOTALEXENTA AS IMPORTEEXENTA, " & _
                                     " ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & _
                                     " WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & _
                                     " C.TOTALGRAVADA AS IMPORTEGRAVADA, " & _
                                     " C.TOTALIVA AS IMPORTEIVA, C.COTIZACION1 AS COTIZACION1, C.COTIZACION2 AS COTIZACION2, " & _
                                     " TG.CODPLANCUENTA AS CUENTADEBE, " & _
                                     " PR.CODPLANCUENTA AS CUENTAHABER, " & _
                                     " ISNULL(C.CODTIPOGASTODET, 0) AS CODTIPOGASTODET, " & _
                                     " ISNULL(C.CODCENTRO, 0) AS CODCENTRO, " & _
                                     " (SELECT COUNT(MI.CODCOMPRA) FROM MAGICIVA MI WHERE MI.CODCOMPRA = C.CODCOMPRA) AS MAGICIVA, " & _
                                     " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR " & _
                                     " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T " & _
                                     " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
                                     " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                                     " AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
                                     " AND C.CODMONEDA = M.CODMONEDA " & _
                                     " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                                     " AND C.ESTADO = 5 " & _
                                     " AND C.CODEMPRESA = " & codEmpresa & _
                                     " AND S.NUMSUCURSAL " & sucursal & _
                                     " AND TG.CODPLANCUENTA IS NOT NULL " & _
                                     " AND PR.CODPLANCUENTA IS NOT NULL " & _
                                     " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones
        Try

            ' Two connections are needed because the MAGICIVA reader runs while the outer reader
            ' is still open, and without Multiple Active Result Sets one SqlConnection holds only
            ' one open reader.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            Dim codConCompra, codAsiento As Long
            ' Starting keys: codConCompra keys the CONCOMPRAS rows and their MAGICIVA copies, and
            ' codAsiento is written to NUMCOMPRA. Both rise by one per purchase, so three
            ' purchases starting at 100 get 100, 101 and 102.
            codConCompra = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            codAsiento = lCompra.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            ' From here sql is reused as the accumulator for the INSERT batch, and the empty check
            ' after the loop relies on this reset.
            sql = ""

            ' cuentaIva is written as CUENTAI only in single-rate rows. cenCosto is a field
            ' overwritten per row, so its incoming value is kept as the fallback centre.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            Dim cenCostoDefecto As Long = cenCosto

            While dr.Read()

                ' Each amount becomes a SQL numeric literal: its string form loses its dots, and
                ' the decimal comma then becomes a dot, so 1234,56 is written as 1234.56. The
                ' current culture must use a comma as the decimal separator.
                importeExenta = dr("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                ' The net taxable amount is captured before importeGravada is overwritten with net
                ' plus tax. With 1000 taxed and 100 tax, IMPORTEBASEIMPO gets 1000 and
                ' IMPORTEGRABADA gets 1100.
                importeBaseImponible = importeGravada

                importeIva = dr("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                ' The two column values are added as numbers before the text conversion, so the
                ' gross figure gets the same dot and comma handling.
                importeGravada = dr("IMPORTEGRAVADA") + dr("IMPORTEIVA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeRetencion = dr("IMPORTERETENCION")
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")

                cotizacion1 = dr("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dr("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                cuentaH = dr("CUENTAHABER")
                cuentaD = dr("CUENTADEBE")
                ' A zero type code keeps codTipoGastoDet from the previous purchase or earlier
                ' state, while a zero centre falls back to the default saved before the loop.
                If Not dr("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                End If
                If Not dr("CODCENTRO") = 0 Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoDefecto
                End If
                ' Comments are cut to 80 characters before single quotes are doubled, so the cut
                ' never splits a doubled quote; a 95-character text loses its last 15.
                comentarioD = "Compra s/ Doc.Nº: " + AllTrim(dr("NUMCOMPROBANTE")) + " del " & dr("FECCOMPROBANTE") & " " & dr("PROVEEDOR")
                comentarioH = "Compra s/ Doc.Nº: " + AllTrim(dr("NUMCOMPROBANTE")) + " del " & dr("FECCOMPROBANTE") & " " & dr("PROVEEDOR")
                Dim longCD As Integer = comentarioD.Length
                Dim longCH As Integer = comentarioH.Length
                If longCD > 80 Then comentarioD = comentarioD.Remove(80, longCD - 80)
                If longCH > 80 Then comentarioH = comentarioH.Remove(80, longCH - 80)
                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")
                Dim numComprobante As String = Convert.ToString(dr("NUMCOMPROBANTE")).Replace("'", "''")

                Dim contadorAsientoDetalle As Integer


                ' Single-rate path: with no MAGICIVA rows and a non-zero taxed amount, one
                ' CONCOMPRAS row carries the supplier, expense and tax accounts plus the rate
                ' fields, with CODASIENTO written as NULL. Every other case takes the else path,
                ' including a purely exempt purchase with no MAGICIVA rows.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    sql = sql + "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, CODCENTRO, CODASIENTO, CODMONEDA, " & _
                                   "CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD," & _
                                   " CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA," & _
                                   " IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                                   " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, CODIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & _
                                   ", " & codAsiento & _
                                   ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & "" & cenCosto & ", NULL, " & _
                                   dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & _
                                   ", " & "" & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", " & _
                                   "'" & comentarioD & "', " & "'" & comentarioH & "', " & "'" & numComprobante & _
                                   "', " & "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & _
                                   importeExenta & ", " & "" & importeRetencion & ", " & importeGravada & ", " & _
                                   importeIva & ", " & importeBaseImponible & ", " & "" & cotizacion1 & ", " & _
                                   cotizacion2 & ", " & "GETDATE(), " & "0, " & codTipoGastoDet & ", " & "" & codIva & _
                              ", " & porcentajeIva & ", " & coheficienteIva & ") " & vbCrLf
                Else

                    ' Multi-rate path: the accounts stay NULL, and the tax split is carried by
                    ' copies of the purchase's MAGICIVA rows, re-keyed to the new codConCompra.
                    sql = sql + "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, CODCENTRO, CODASIENTO, " & _
                                   "CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD," & _
                                   " CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA," & _
                                   " IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                                   " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & _
                                   ", " & codAsiento & _
                                   ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & "" & cenCosto & ", NULL, " & _
                                   dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & _
                                   ", " & "NULL, NULL, NULL, '" & comentarioD & "', " & "'" & comentarioH & "', " & "'" & numComprobante & _
                                   "', " & "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & _
                                   importeExenta & ", " & "" & importeRetencion & ", " & importeGravada & ", " & _
                                   importeIva & ", " & importeBaseImponible & ", " & "" & cotizacion1 & ", " & _
                                   cotizacion2 & ", " & "GETDATE(), " & "0, " & codTipoGastoDet & ") " & vbCrLf

                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO FROM MAGICIVA WHERE CODCOMPRA = " & dr("CODCOMPRA") & ""

                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        ' This reader runs on cnn1 while dr still sits on the current purchase.
                        ' Errors are rethrown to the outer Catch, and the Finally closes dr1 so
                        ' the next purchase can open a reader on the same connection.
                        dr1 = cmd1.ExecuteReader()

                        While dr1.Read()

                            importeIva = dr1("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")

                            ' Tax in a zero-decimal currency is rounded to whole units, and other
                            ' tax to canDecimales places. Math.Round sends halves to the even
                            ' neighbour, so 152.5 becomes 152 and 153.5 becomes 154.
                            If dr("DECIMALES") = 0
                                impuesto = Math.Round(dr1("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            Else
                                impuesto = Math.Round(dr1("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            End If

                            sql = sql + "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) VALUES(" & dr1("CODIVA") & _
                                          ", " & importeIva & ", " & codConCompra & ", " & "" & impuesto & _
                                          ") " & vbCrLf
                        End While

                    Catch ex As Exception
                        Throw
                    Finally
                        dr1.Close()

                    End Try
                End If


                contadorAsientoDetalle = 0
                contadorAsientoDetalle = contadorAsientoDetalle + 1

                ' The existence check lets the batch run on databases without CONCOMPRASDETALLE.
                ' The debit books the net amount on the expense account (tipomovimiento 0), and
                ' the credit books net plus tax on the supplier account (tipomovimiento 1). In the
                ' 1000 plus 100 example these are 1000 and 1100, and both lines also carry the
                ' exempt amount.
                sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                            " INSERT INTO CONCOMPRASDETALLE " & _
                            " ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                            " VALUES ( " & codConCompra & ", " & contadorAsientoDetalle & ", " & dr("CUENTADEBE") & ", " & importeExenta & " , " & importeBaseImponible & " , 0 , '" & comentarioD & "' )" & vbCrLf

                contadorAsientoDetalle = contadorAsientoDetalle + 1

                sql = sql + " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                                      " INSERT INTO CONCOMPRASDETALLE " & _
                                      " ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                                      " VALUES ( " & codConCompra & ", " & contadorAsientoDetalle & ", " & dr("CUENTAHABER") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & comentarioH & "' )" & vbCrLf

                codConCompra = codConCompra + 1
                codAsiento = codAsiento + 1

            End While

            ' An empty batch means no purchase qualified. Exit Function still runs the Finally, so
            ' both connections are closed.
            If sql = "" Then
                Proveedores = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch
            Proveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ' The whole batch runs on a fresh connection in one named transaction, so either every
            ' purchase is posted with its tax and detail rows or none is. cmd.Transaction must be
            ' set, because SqlClient rejects a command on a connection with a pending local
            ' transaction unless the command is enlisted in it.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableProveedores")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            ' The exception text is shown to the user. Rolling back by the transaction's own name
            ' undoes the whole batch, and a failed rollback ends with the same message.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionContableProveedores")
            Catch ex1 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Proveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally

            End Try
            Proveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after both phases finished and the commit succeeded.
        Proveedores = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
