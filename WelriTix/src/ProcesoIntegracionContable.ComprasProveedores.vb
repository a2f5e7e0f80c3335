Option Strict Off
Option Explicit On
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

#Region "COMPRAS-PROVEEDORES"

    ''' <summary>
    ''' Integrates posted purchase invoices (ESTADO = 5) of one company into CONCOMPRAS in two
    ''' phases. The first phase reads the candidate rows and builds one SQL batch in sql. The second
    ''' phase runs that batch and an audit record inside one transaction. The method returns a
    ''' user-facing message instead of throwing, and every failure path returns the same generic
    ''' error text.
    ''' </summary>
    Function ComprasProveedores(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
                                ByVal canDecimales As Integer, _
                                ByVal condicionesCompras As String, _
                                ByVal CODSUCURSAL As Long) As String

        Dim sentLibroComp As New SentLibroCompra.LibroCompra

        Dim codConCompra As Long
        Dim codAsiento As Long
        Dim longD As Integer
        Dim longH As Integer
        Dim canFilas As Integer = 0

        ' condicionesCompras is spliced in as written, after each FECHA becomes C.FECHACOMPRA,
        ' between two AND clauses, so it must be empty or begin with AND. A purchase already
        ' present in CONCOMPRAS is skipped, so a second run does not duplicate it.
        ' IMPORTERETENCION is 0 when there are no PAGORETENFACTURA rows, and MAGICIVA counts the
        ' IVA breakdown rows already stored, which picks the insert branch below.
        sql = "SELECT C.CODCOMPRA AS CODCOMPRA, C.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
              " C.CODSUCURSAL AS CODSUCURSAL, C.CODMONEDA AS CODMONEDA, M.DECIMALES AS DECIMALES, " & _
              "C.CODUSUARIO AS CODUSUARIO, " & _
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
              " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & _
              " ISNULL(C.IMPUTAIVA,0) AS IMPUTAIVA, ISNULL(C.IMPUTAIRE,0) AS IMPUTAIRE, " & _
              "ISNULL(C.IMPUTAIRP_RSP,0) AS IMPUTAIRP_RSP, ISNULL(C.NOIMPUTA,0) AS NOIMPUTA " & vbCrLf & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T " & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
              " AND C.CODMONEDA = M.CODMONEDA " & _
              " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
              " AND C.ESTADO = 5  " & _
              condicionesCompras.Replace("FECHA", "C.FECHACOMPRA") & _
              "  AND C.CODEMPRESA = " & codEmpresa & _
              "  AND TG.CODPLANCUENTA IS NOT NULL " & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & _
              " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & _
              " AND C.CODCOMPRADIF IS NULL " & _
              " AND C.CODPAGODIF IS NULL "

        Try

            ' Two connections are needed because dr keeps cnn busy while the inner MAGICIVA query
            ' runs. A SqlDataReader ties up its connection until it is closed.
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir

            ' Keys are assigned in memory. codConCompra starts here and codAsiento starts from
            ' NuevaCompra, and both grow by one per row at the end of the loop. Nothing reserves
            ' these numbers in the database until the batch runs.
            codConCompra = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            codAsiento = sentLibroComp.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' sql is cleared once the reader has used it and then serves as the accumulator for
            ' the INSERT batch, so an empty sql after the loop means no row was read.
            sql = ""

            cuentaIva = Me.CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            ' cenCosto holds a value set before this call. It is saved here and restored on every
            ' row so that a CODCENTRO from one purchase does not carry over to the next purchase
            ' that has none.
            Dim cenCostoSinCentro As Long = cenCosto

            Do While dr.Read()

                canFilas = canFilas + 1

                ' Each amount is turned into text with the current culture, then rewritten as a
                ' SQL numeric literal by dropping dots and turning the comma into a dot. For
                ' example, 1234.5 shown as "1234,5" becomes "1234.5". Every amount below follows
                ' the same pattern.
                importeExenta = dr.Item("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr.Item("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The base is captured before IVA is added. With IMPORTEGRAVADA 1000 and
                ' IMPORTEIVA 100, importeBaseImponible is "1000" and importeGravada becomes
                ' "1100".
                importeBaseImponible = importeGravada
                importeIva = dr.Item("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                importeGravada = (dr.Item("IMPORTEGRAVADA") + dr.Item("IMPORTEIVA"))
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                importeRetencion = dr.Item("IMPORTERETENCION")
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")
                cotizacion1 = dr.Item("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr.Item("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                ' The IMPUTA flags default to 0 in the query and are inserted without quotes, so
                ' they must hold numeric text.
                Dim imputaIvaCompras As String = dr.Item("IMPUTAIVA")
                Dim imputaIreCompras As String = dr.Item("IMPUTAIRE")
                Dim imputaIrpRspCompras As String = dr.Item("IMPUTAIRP_RSP")
                Dim noImputaCompras As String = dr.Item("NOIMPUTA")

                cuentaH = dr.Item("CUENTAHABER")
                cuentaD = dr.Item("CUENTADEBE")

                ' Unlike cenCosto, codTipoGastoDet is not reset per row, so a row with 0 keeps the
                ' value left by an earlier row.
                If Not dr.Item("CODTIPOGASTODET") = 0 Then codTipoGastoDet = dr.Item("CODTIPOGASTODET")
                cenCosto = cenCostoSinCentro
                If Not dr.Item("CODCENTRO") = 0 Then cenCosto = dr.Item("CODCENTRO")

                ' Both comments start as the same "Nº: number - provider" text and are cut to
                ' their first 80 characters below, so a 95-character text loses its last 15.
                comentarioD = "Nº: " & Funcion.Cadenas.AllTrim(dr.Item("NUMCOMPROBANTE")) & " - " & dr.Item("PROVEEDOR")
                comentarioH = "Nº: " & Funcion.Cadenas.AllTrim(dr.Item("NUMCOMPROBANTE")) & " - " & dr.Item("PROVEEDOR")

                longD = comentarioD.Length
                longH = comentarioH.Length

                If longD > 80 Then comentarioD = comentarioD.Remove(80, (longD - 80))
                If longH > 80 Then comentarioH = comentarioH.Remove(80, (longH - 80))

                ' With no stored breakdown and a non-zero taxed amount, the row gets the provider
                ' (haber), gasto detail (debe) and IVA accounts plus the IVA code, rate and
                ' coefficient fields. Otherwise the three accounts are NULL and the existing
                ' MAGICIVA rows are copied under the new codConCompra.
                If (dr.Item("MAGICIVA") = 0) And dr.Item("IMPORTEGRAVADA") <> 0 Then

                    ' codAsiento goes into the NUMCOMPRA column while CODASIENTO is NULL. Text
                    ' values have their single quotes doubled. FECCOMPROBANTE is the reader's date
                    ' converted to text with the current culture.
                    sql = sql & "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                            " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, CODIVA, PORCENTAJEIVA, COHEFICIENTE, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) VALUES( " & _
                        codConCompra & ", " & dr.Item("CODCOMPRA") & ", " & codAsiento & ", " & _
                        dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ", " & _
                        "" & cenCosto & ", NULL, " & dr.Item("CODMONEDA") & ", " & _
                        codUsuario & ", " & _
                        codEmpresa & ", " & dr.Item("CODPROVEEDOR") & ", " & _
                        "" & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & _
                        comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & CStr(dr.Item("NUMCOMPROBANTE")).Replace("'", "''") & "', " & _
                        "'" & dr.Item("FECCOMPROBANTE") & "', " & tipoIva & ", " & _
                        importeExenta & ", " & "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & _
                        "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & _
                        "" & codTipoGastoDet & ", " & "" & codIva & ", " & porcentajeIva & ", " & coheficienteIva & ", " & _
                        "" & imputaIvaCompras & ", " & "" & imputaIreCompras & ", " & imputaIrpRspCompras & ", " & "" & noImputaCompras & ") " & "" & vbCrLf

                Else

                    sql = sql & "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                         " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) VALUES( " & _
                         codConCompra & ", " & dr.Item("CODCOMPRA") & ", " & codAsiento & ", " & _
                         dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ", " & _
                         "" & cenCosto & ", NULL, " & dr.Item("CODMONEDA") & ", " & _
                         codUsuario & ", " & _
                         codEmpresa & ", " & dr.Item("CODPROVEEDOR") & ", " & _
                         "" & "NULL, NULL, NULL, '" & comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & CStr(dr.Item("NUMCOMPROBANTE")).Replace("'", "''") & "', " & _
                         "'" & dr.Item("FECCOMPROBANTE") & "', " & tipoIva & ", " & _
                         importeExenta & ", " & "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & _
                         "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & _
                         "" & codTipoGastoDet & ", " & imputaIvaCompras & ", " & imputaIreCompras & ", " & imputaIrpRspCompras & ", " & noImputaCompras & ") " & "" & vbCrLf

                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO FROM MAGICIVA WHERE CODCOMPRA = " & dr.Item("CODCOMPRA") & ""
                    Try

                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader

                        Do While dr1.Read()

                            ' importeIva is overwritten for each breakdown row. The CONCOMPRAS
                            ' insert for this purchase was already appended, so it keeps the
                            ' purchase-level IVA.
                            importeIva = dr1.Item("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")
                            ' IMPUESTO is rounded to whole units when the purchase currency has no
                            ' decimals, and to canDecimales otherwise. With canDecimales 2,
                            ' 152.456 becomes the literal "152.46".
                            If dr.Item("DECIMALES") = 0 Then
                                impuesto = Math.Round(dr1.Item("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            Else
                                impuesto = Math.Round(dr1.Item("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            End If

                            sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) VALUES(" & dr1.Item("CODIVA") & _
                                         ", " & importeIva & ", " & codConCompra & ", " & "" & impuesto & ") " & "" & vbCrLf

                        Loop

                    Catch ex As Exception
                        ' The rethrow reaches the outer Catch, which turns it into the generic
                        ' error message.
                        Throw

                    Finally

                        ' dr1 must be closed before the next purchase reuses cmd1 on cnn1.
                        dr1.Close()

                    End Try

                End If

                Dim canDetallesComp As Integer

                'DETALLE createconcompradetalle

                canDetallesComp = 0
                canDetallesComp = canDetallesComp + 1

                ' The sysobjects check turns each insert into a no-op where no CONCOMPRASDETALLE
                ' table exists, so the same batch runs on either schema.
                sql = sql & _
                " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                " INSERT INTO CONCOMPRASDETALLE " & _
                " ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                " VALUES ( " & codConCompra & ", " & canDetallesComp & ", " & dr.Item("CUENTADEBE") & _
                ", " & importeExenta & " , " & importeBaseImponible & " , 0 , '" & comentarioD.Replace("'", "''") & "' )" & vbCrLf

                canDetallesComp = canDetallesComp + 1

                sql = sql & _
                " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                " INSERT INTO CONCOMPRASDETALLE " & _
                " ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                " VALUES ( " & codConCompra & ", " & canDetallesComp & ", " & dr.Item("CUENTAHABER") & _
                ", " & importeExenta & " , " & importeGravada & " , 1 , '" & comentarioH.Replace("'", "''") & "' )" & vbCrLf

                ' Advancing both counters here gives each purchase its own CONCOMPRAS key and
                ' NUMCOMPRA value within the batch.
                codConCompra = codConCompra + 1
                codAsiento = codAsiento + 1

            Loop

            If sql = "" Then
                ComprasProveedores = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch ex As Exception
            ' Any failure while reading ends the call here, including one rethrown from the
            ' MAGICIVA loop. The Finally still closes both connections.
            ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try

            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ' The batch and the audit record share one named transaction, so either every purchase
            ' read above is integrated or none is.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprasProveedores")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Passing cmd writes the audit row inside the same transaction. cotizacion1 and
            ' cotizacion2 are those of the last row read, and canFilas is the number of purchases
            ' in the batch.
            auditoria.InsertarMovimiento("INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", _
                                          "CODSUCURSAL", CODSUCURSAL, codEmpresa), "INTEGRACION COMPRAS-PROVEEDORES", "", _
                                         "", cotizacion1, cotizacion2, fechaasiento, Date.Now, fechaDesde + " - " + _
                                         fechaHasta, "", canFilas, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rollback uses the name given to BeginTransaction. Whether or not the rollback
                ' succeeds, the caller receives the same error message.
                If myTrans IsNot Nothing Then myTrans.Rollback("ComprasProveedores")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally

            End Try
            ComprasProveedores = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
        End Try

        ' This line is reached only after the batch and the audit record have been committed.
        ComprasProveedores = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

End Class
End Namespace
