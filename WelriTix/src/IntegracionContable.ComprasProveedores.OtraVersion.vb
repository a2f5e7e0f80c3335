Imports System.Data.SqlClient
Imports System.Math
Imports Funcion.Cadenas


Namespace WelriTix
Partial Public Class IntegracionContable


    'Comprobantes de Compras de Proveedores(asientos de compras)
    Public Function ComprasProveedores(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal canDecimales As Integer, ByVal condicionesCompras As String) As String
        Dim Compra As New SentLibroCompra.LibroCompra
        ' The query selects purchases with ESTADO 5 for the company that are not yet in
        ' CONCOMPRAS, are not linked through CODCOMPRADIF or CODPAGODIF, and whose expense type
        ' and supplier both have an account. condicionesCompras is appended as raw SQL, so it must
        ' be empty or begin with AND. IMPORTERETENCION is the sum of PAGORETENFACTURA rows, or 0
        ' when there are none. MAGICIVA counts that purchase's VAT breakdown rows.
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
        " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, ISNULL(C.IMPUTAIVA,0) AS IMPUTAIVA, ISNULL(C.IMPUTAIRE,0) AS IMPUTAIRE, ISNULL(IMPUTAIRP_RSP, 0) AS IMPUTAIRP_RSP, ISNULL(NOIMPUTA,0) AS NOIMPUTA " & vbNewLine & _
        " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T " & _
        " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
        " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
        " AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
        " AND C.CODMONEDA = M.CODMONEDA " & _
        " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        " AND C.ESTADO = 5  " & condicionesCompras & _
        "  AND C.CODEMPRESA = " & codEmpresa & " " & _
        " AND TG.CODPLANCUENTA IS NOT NULL " & _
        " AND PR.CODPLANCUENTA IS NOT NULL " & _
        " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & _
        " AND C.CODCOMPRADIF IS NULL " & _
        " AND C.CODPAGODIF IS NULL "

        Try

            ' Two connections are opened because dr stays open on cnn while the MAGICIVA breakdown
            ' is read through cmd1 on cnn1. A connection normally allows only one open reader at a
            ' time.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' Both keys are read once, before any insert, and then raised by one for each purchase
            ' in the loop. All rows built in one run therefore get consecutive CODCONCOMPRA and
            ' NUMCOMPRA values.
            Dim codConCompra As Long = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            Dim numConCompra As Long = Compra.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' From here sql stops holding the query and collects every INSERT statement. Nothing
            ' is written until the second Try block runs them as one batch.
            sql = ""
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            ' The class-level cost center is saved first, so a purchase without CODCENTRO falls
            ' back to it rather than to the previous row's center.
            Dim cenCostoSinCentro As Long = cenCosto
            While dr.Read


                ' Each amount is turned into a SQL literal by dropping dots and then turning the
                ' comma into a dot. This relies on the text form using a comma as the decimal
                ' mark, e.g. "1234,50" becomes "1234.50".
                importeExenta = dr("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The net taxable amount is kept here before importeGravada is overwritten with
                ' the gross total below.
                importeBaseImponible = importeGravada

                importeIva = dr("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                ' importeGravada becomes net plus VAT. For example, 1000 and 100 give "1100",
                ' while importeBaseImponible stays "1000".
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

                ' ISNULL in the query makes these flags 0 rather than NULL, so they can be placed
                ' unquoted into the VALUES list.
                Dim iva As String = dr("IMPUTAIVA")
                Dim irent As String = dr("IMPUTAIRE")
                Dim irpRsp As String = dr("IMPUTAIRP_RSP")
                Dim nota As String = dr("NOIMPUTA")

                ' When the row has no expense subtype, codTipoGastoDet keeps whatever value it
                ' already held, which may come from an earlier purchase.
                If Not dr("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                End If


                If Not dr("CODCENTRO") = 0 Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoSinCentro
                End If




                ' Comments are cut to 80 characters. A 95-character text goes through Remove(80,
                ' 15) and keeps its first 80.
                comentarioD = "Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")
                comentarioH = "Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")

                Dim lenD As Integer = comentarioD.Length
                Dim lenH As Integer = comentarioH.Length
                If lenD > 80 Then
                    comentarioD = comentarioD.Remove(80, lenD - 80)
                End If
                If lenH > 80 Then
                    comentarioH = comentarioH.Remove(80, lenH - 80)
                End If

                Dim cont3 As Integer

                ' A purchase with no MAGICIVA rows and a non-zero taxed amount gets a single
                ' header that carries the credit, debit and VAT accounts and the class-level VAT
                ' code, percentage and coefficient. Every other purchase gets a header with NULL
                ' accounts, and its VAT lines are copied from MAGICIVA.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    sql = sql & _
                         "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & _
                         "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, " & _
                         "CUENTAI, COMENTARIOD, COMENTARIOH, " & _
                         "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & _
                         "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                         " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, " & _
                         "CODIVA, PORCENTAJEIVA, COHEFICIENTE, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & _
                         "VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & ", " & numConCompra & ", " & _
                         dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & "" & _
                         cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & _
                         codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & "" & _
                         cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & _
                         comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & _
                         CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & "'" & dr("FECCOMPROBANTE") & "', " & _
                         tipoIva & ", " & importeExenta & ", " & _
                         "" & importeRetencion & ", " & importeGravada & ", " & _
                         importeIva & ", " & importeBaseImponible & ", " & "" & _
                         cotizacion1 & ", " & cotizacion2 & ", " & _
                         "GETDATE(), 0, " & codTipoGastoDet & ", " & "" & _
                         codIva & ", " & porcentajeIva & ", " & coheficienteIva & ", " & iva & ", " & irent & ", " & irpRsp & ", " & nota & ") " & vbNewLine
                Else

                    sql = sql & _
                         "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & _
                         "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, " & _
                         "CUENTAI, COMENTARIOD, COMENTARIOH, " & _
                         "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & _
                         "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                         " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, " & _
                         "IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & _
                         "VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & ", " & numConCompra & ", " & _
                         dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & "" & _
                         cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & _
                         codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & _
                         "NULL, NULL, NULL, '" & _
                         comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & _
                         CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & "'" & dr("FECCOMPROBANTE") & "', " & _
                         tipoIva & ", " & importeExenta & ", " & _
                         "" & importeRetencion & ", " & importeGravada & ", " & _
                         importeIva & ", " & importeBaseImponible & ", " & "" & _
                         cotizacion1 & ", " & cotizacion2 & ", " & _
                         "GETDATE(), 0, " & codTipoGastoDet & ", " & _
                         iva & ", " & irent & ", " & irpRsp & ", " & nota & ") " & vbNewLine

                    sql1 = ""


                    ' This branch also covers a purchase with no MAGICIVA rows and a zero taxed
                    ' amount. In that case the reader returns nothing and no VAT lines are added.
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO FROM MAGICIVA WHERE CODCOMPRA = " & dr("CODCOMPRA") & ""

                    Try
                        cmd1.Connection = cnn1

                        cmd1.CommandText = sql1
                        ' Each breakdown row is written again as a MAGICIVA insert keyed by the
                        ' new codConCompra instead of the purchase code.
                        dr1 = cmd1.ExecuteReader
                        While dr1.Read
                            importeIva = dr1("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")
                            ' The tax is rounded to whole units when the currency has zero
                            ' decimals, e.g. 10.6 becomes 11. Otherwise it is rounded to
                            ' canDecimales.
                            If dr("DECIMALES") = 0 Then
                                impuesto = Round(dr1("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            Else
                                impuesto = Round(dr1("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            End If
                            sql = sql & "" & _
                                     "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & _
                                     "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & _
                                     codConCompra & ", " & "" & impuesto & ") " & vbNewLine
                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        ' The reader is closed even on error, so cnn1 and cmd1 can be reused for
                        ' the next purchase.
                        dr1.Close()
                    End Try
                End If


                ' The line counter starts again for each purchase, so its detail lines are always
                ' numbered 1 and 2.
                cont3 = 0
                cont3 = cont3 + 1
                'detalle

                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                      " INSERT INTO CONCOMPRASDETALLE " & _
                      " ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                      " VALUES ( " & codConCompra & ", " & cont3 & ", " & dr("CUENTADEBE") & ", " & importeExenta & " , " & importeBaseImponible & " , 0 , '" & comentarioD.Replace("'", "''") & "' )" & vbNewLine


                cont3 = cont3 + 1
                'detalle

                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                      " INSERT INTO CONCOMPRASDETALLE " & _
                      " ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                      " VALUES ( " & codConCompra & ", " & cont3 & ", " & dr("CUENTAHABER") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & comentarioH.Replace("'", "''") & "' )" & vbNewLine


                ' Both keys advance only after all statements for this purchase are built, so the
                ' header, VAT lines and detail lines share one codConCompra.
                codConCompra = codConCompra + 1
                numConCompra = numConCompra + 1

            End While

            ' An empty sql means the reader returned no rows, so the function returns this message
            ' and opens no transaction.
            If sql = "" Then
                ComprasProveedores = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch ex As Exception
            ' Any failure while reading or building statements returns this message. The Finally
            ' block still closes both connections before the function exits.
            ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' A fresh connection runs the whole batch in one named transaction. Either every
        ' purchase's rows are committed or none are.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprasProveedores")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' The full exception text is shown in a message box before the rollback is tried.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("ComprasProveedores")
            Catch ex2 As Exception
                ' If the rollback itself throws while the transaction still has a connection, the
                ' function returns here. Otherwise it falls through to the same message below.
                If myTrans.Connection IsNot Nothing Then
                    ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Catch ex3 As Exception
            Finally
            End Try
            ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' The connection is closed on every path, including the early Exit Function calls.
            ser.Cerrar(cnn)
        End Try
        ' The success text is returned only after the commit has finished without an exception.
        ComprasProveedores = "El proceso de integración ha culminado satisfactoriamente!"
    End Function

End Class
End Namespace
