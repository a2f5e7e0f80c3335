Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports Funcion.Cadenas
Imports Funcion.Fecha
Imports Funcion.Validacion

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Collects the company's purchases with ESTADO 5 that have no CONCOMPRAS row yet and turns
    ''' each into text for one batch of INSERTs into CONCOMPRAS, MAGICIVA and CONCOMPRASDETALLE. It
    ''' then runs that batch in a single transaction. Failures inside its two Try blocks end as one
    ''' of the Spanish messages returned, not as an exception. condicionesCompras is pasted verbatim
    ''' between two WHERE predicates, so it must be empty or start with AND.
    ''' </summary>
    Public Function ComprasProveedores(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal canDecimales As Integer, ByVal condicionesCompras As String) As String

        Dim prove As New SentLibroCompra.LibroCompra

        ' The joins in the WHERE clause act as inner joins. A purchase is skipped if it lacks its
        ' branch, supplier, expense detail, currency or voucher type row, or if its expense detail
        ' or supplier has no CODPLANCUENTA. IMPORTERETENCION is the purchase's PAGORETENFACTURA
        ' sum, or 0 when there is none. MAGICIVA counts the purchase's IVA breakdown rows, which
        ' later picks the INSERT form. The last predicate drops purchases already in CONCOMPRAS,
        ' so a second run skips what the first one integrated.
        sql = "SELECT C.CODCOMPRA AS CODCOMPRA, C.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
            " C.CODSUCURSAL AS CODSUCURSAL, C.CODMONEDA AS CODMONEDA, M.DECIMALES AS DECIMALES, C.CODUSUARIO AS CODUSUARIO, " & vbCrLf & _
            " C.CODEMPRESA AS CODEMPRESA, C.CODPROVEEDOR AS CODPROVEEDOR, " & vbCrLf & _
            " RTRIM(C.NUMCOMPRA) AS NUMCOMPROBANTE, C.FECHACOMPRA AS FECCOMPROBANTE, " & vbCrLf & _
            " C.TOTALEXENTA AS IMPORTEEXENTA, " & vbCrLf & _
            " ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & vbCrLf & _
            " WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & vbCrLf & _
            " C.TOTALGRAVADA AS IMPORTEGRAVADA, " & vbCrLf & _
            " C.TOTALIVA AS IMPORTEIVA, C.COTIZACION1 AS COTIZACION1, C.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
            " TG.CODPLANCUENTA AS CUENTADEBE, " & vbCrLf & _
            " PR.CODPLANCUENTA AS CUENTAHABER, " & vbCrLf & _
            " ISNULL(C.CODTIPOGASTODET, 0) AS CODTIPOGASTODET, " & vbCrLf & _
            " ISNULL(C.CODCENTRO, 0) AS CODCENTRO, " & vbCrLf & _
            " (SELECT COUNT(MI.CODCOMPRA) FROM MAGICIVA MI WHERE MI.CODCOMPRA = C.CODCOMPRA) AS MAGICIVA, " & vbCrLf & _
            " RTRIM(PR.APELLIDO)+ ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR " & vbCrLf & _
            " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, TIPOGASTODET TG, MONEDA M, TIPOCOMPROBANTE T " & vbCrLf & _
            " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
            " AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
            " AND C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & vbCrLf & _
            " AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
            " AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
            " AND C.ESTADO = 5 " & vbCrLf & _
            " " & condicionesCompras & " " & vbCrLf & _
            " AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            " AND TG.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 "

        ' Two connections are opened. cnn carries the outer reader over purchases, which stays
        ' open for the whole loop. cnn1 serves the per-purchase MAGICIVA query, since a connection
        ' normally allows only one open reader at a time. Each variable is overwritten with what
        ' ser.Abrir returns.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir

            Dim proximoCodigo As Long

            ' This is the first CONCOMPRAS key, taken from sentFuncion.MaximoMas1 over
            ' CODCONCOMPRA. It and codigoNumComprobante both rise by one at the end of each loop
            ' pass, so purchases get consecutive keys and numbers in reader order; a starting key
            ' of 41 gives 41, 42 and 43 for three purchases.
            proximoCodigo = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)

            Dim codigoNumComprobante As Long

            'obitne un nuevo codigo para numcompraobante de compras
            codigoNumComprobante = prove.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql

            dr = cmd.ExecuteReader

            ' From here sql accumulates the INSERT batch instead of the query, so an empty sql
            ' after the loop means no purchase was read.
            sql = ""

            ' cuentaIva is read once and written as CUENTAI only in the single-rate INSERT.
            ' cenCostoSinCentro keeps the centre held before the loop, so a purchase with
            ' CODCENTRO 0 falls back to it instead of inheriting the previous purchase's centre.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            Dim cenCostoSinCentro As Long = cenCosto

            While dr.Read

                ' Each amount is turned into text for a SQL literal: thousands dots are removed,
                ' then the decimal comma becomes a dot, so 1.234,50 becomes 1234,50 and then
                ' 1234.50.
                importeExenta = dr("IMPORTEEXENTA")
                'Elimina el punto de separador de miles
                importeExenta = importeExenta.Replace(".", "")
                'remplaza la coma separadora de miles por un punto separador de miles es decir coloca coma de miles
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                'Importe base imponible de la tabla magicivagasto
                importeBaseImponible = importeGravada

                importeIva = dr("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                'calcula el total de gravada mas iva (base imponible para restarle a la gravada los impuestos)
                importeGravada = dr("IMPORTEGRAVADA") + dr("IMPORTEIVA")
                ' importeGravada was just recomputed as gravada plus IVA and goes to
                ' IMPORTEGRABADA and the credit detail line. importeBaseImponible keeps gravada
                ' alone for IMPORTEBASEIMPO and the debit line; gravada 1000 and IVA 100 give 1100
                ' and 1000.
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

                ' A zero expense detail leaves codTipoGastoDet at whatever value it already held,
                ' such as the previous purchase's.
                If Not dr("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                End If

                If Not dr("CODCENTRO") = 0 Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoSinCentro
                End If

                ' Both comments join the trimmed voucher number and the supplier name and are cut
                ' to their first 80 characters, so a 95-character text loses its last 15.
                comentarioD = "Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")
                comentarioH = "Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")

                Dim longitudD As Integer
                Dim longitudH As Integer

                longitudD = comentarioD.Length
                longitudH = comentarioH.Length

                If longitudD > 80 Then
                    comentarioD = comentarioD.Remove(80, longitudD - 80)
                End If

                If longitudH > 80 Then
                    comentarioH = comentarioH.Remove(80, longitudH - 80)
                End If

                Dim contFila As Integer

                ' With no MAGICIVA rows and a nonzero gravada, the header carries the credit,
                ' debit and IVA accounts plus the single rate held in codIva, porcentajeIva and
                ' coheficienteIva. Otherwise the accounts are NULL and the purchase's MAGICIVA
                ' rows are copied under the new key. A purchase with no MAGICIVA rows and zero
                ' gravada also lands in that branch and copies nothing. Quotes in text values are
                ' doubled so they stay inside the SQL literals.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    sql = sql & _
                        "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
                        "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
                        "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
                        "FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & vbCrLf & _
                        "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA,  IMPORTEBASEIMPO, " & vbCrLf & _
                        "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, " & vbCrLf & _
                        "CODIVA, PORCENTAJEIVA, COHEFICIENTE) " & vbCrLf & _
                        "VALUES( " & proximoCodigo & ", " & dr("CODCOMPRA") & ", " & codigoNumComprobante & ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & vbCrLf & _
                        "" & cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & vbCrLf & _
                        "" & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & vbCrLf & _
                        "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & importeExenta & ", " & vbCrLf & _
                        "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & vbCrLf & _
                        "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & codTipoGastoDet & ", " & vbCrLf & _
                        "" & codIva & ", " & porcentajeIva & ", " & coheficienteIva & ") " & vbCrLf
                Else
                    sql = sql & _
                        "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
                        "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
                        "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
                        "FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & vbCrLf & _
                        "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA,  IMPORTEBASEIMPO, " & vbCrLf & _
                        "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) " & vbCrLf & _
                        "VALUES( " & proximoCodigo & ", " & dr("CODCOMPRA") & ", " & codigoNumComprobante & ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & vbCrLf & _
                        "" & cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & vbCrLf & _
                        "NULL, NULL, NULL, '" & comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & vbCrLf & _
                        "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & importeExenta & ", " & vbCrLf & _
                        "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & vbCrLf & _
                        "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & codTipoGastoDet & ") " & vbCrLf
                    ' Reads the purchase's IVA rows on cnn1 while the outer reader is still open
                    ' on cnn.
                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO " & vbCrLf & _
                        "FROM MAGICIVA WHERE CODCOMPRA = " & dr("CODCOMPRA") & ""
                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader
                        While dr1.Read
                            importeIva = dr1("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")
                            ' IMPUESTO is rounded to whole units for currencies with DECIMALES 0
                            ' and to canDecimales places otherwise, so 152.456 with two places
                            ' gives 152.46. Math.Round with no mode rounds halves to even, so 2.5
                            ' with zero places gives 2.
                            If dr("DECIMALES") = 0 Then
                                impuesto = Math.Round(dr1("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")

                            Else
                                impuesto = Math.Round(dr1("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")

                            End If
                            sql = sql & _
                                "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
                                "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & proximoCodigo & ", " & vbCrLf & _
                                "" & impuesto & ") " & vbCrLf

                        End While

                    Catch ex As Exception
                        Throw
                    Finally
                        ' Closing dr1 here, even after an error, frees cnn1 for the next purchase.
                        ' The rethrown error reaches the outer handler, which returns the error
                        ' message.
                        dr1.Close()
                    End Try
                End If

                contFila = 0

                contFila = contFila + 1
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                   " INSERT INTO CONCOMPRASDETALLE  ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                   " VALUES ( " & proximoCodigo & ", " & contFila & ", " & dr("CUENTADEBE") & ", " & importeExenta & " , " & importeBaseImponible & " , 0 , '" & comentarioD.Replace("'", "''") & "' )" & vbCrLf

                contFila = contFila + 1
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                        " INSERT INTO CONCOMPRASDETALLE  ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                        " VALUES ( " & proximoCodigo & ", " & contFila & ", " & dr("CUENTAHABER") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & comentarioH.Replace("'", "''") & "' )" & vbCrLf

                proximoCodigo = proximoCodigo + 1
                codigoNumComprobante = codigoNumComprobante + 1

            End While

            ' Returning here skips the write phase entirely; the Finally below still closes both
            ' connections.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            ' Any failure while reading or building the batch ends the call with this message and
            ' no database change.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try


        ' The whole batch runs as one command in one snapshot transaction on a fresh connection,
        ' so either every purchase is integrated or none is. Snapshot isolation needs
        ' ALLOW_SNAPSHOT_ISOLATION enabled on the database.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "ComprasProveedores")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' After the error is shown, a rollback of the named transaction is tried; whether or
            ' not it succeeds, the caller gets the same error message.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("ComprasProveedores")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Catch ex3 As Exception
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after Commit succeeds.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
