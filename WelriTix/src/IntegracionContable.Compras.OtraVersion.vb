Imports System.Data.SqlClient
Imports BD.ABD
Imports System.Resources
Imports GarnoVio
Imports Funcion.Funcion
Imports SentAuditoria
Imports SentLibroCompra

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one SQL batch that copies each purchase not yet integrated into CONCOMPRAS, with one
    ''' row per purchase and merchandise account plus its MAGICIVA rows. It then runs the whole
    ''' batch in a single transaction and returns a status message instead of throwing. The filters
    ''' sucursal and condiciones are spliced in as raw SQL text. sucursal follows S.NUMSUCURSAL
    ''' directly, so it must carry its own operator and value. condiciones must be empty or start
    ''' with a connective such as AND, and must end with a space before GROUP BY.
    ''' </summary>
    Public Function Compras(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String
        ' Suffix number for the next row of the same purchase; it is set to 2 at each new purchase
        ' and only read on a repeated one.
        Dim numSucesivos As Integer
        Dim sentLibroCompra As New LibroCompra
        ' Grouping by purchase and merchandise account means a purchase whose products post to two
        ' accounts yields two rows. The subqueries split each group's lines into an exempt total
        ' (IVA = 0), a taxed total and its tax. The retention total is per purchase, so it repeats
        ' on every row of that purchase. Purchases already in CONCOMPRAS or with a non-null ESTADO
        ' are excluded. Ordering by date and voucher, then CODCOMPRA, keeps all rows of one
        ' purchase adjacent, which the suffix logic below relies on.
        sql = "SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, " + _
                    "MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " + _
                    "MAX(C.CODSUCURSAL) AS CODSUCURSAL, " + _
                    "MAX(C.CODMONEDA) AS CODMONEDA, " + _
                    "MAX(C.CODUSUARIO) AS CODUSUARIO, " + _
                    "MAX(C.CODEMPRESA) AS CODEMPRESA, " + _
                    "MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " + _
                    "MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, " + _
                    "MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, " + _
                    "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA) " + _
                    "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " + _
                    "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA = 0 " + _
                    "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " + _
                    "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " + _
                    "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA) " + _
                    "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " + _
                    "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 " + _
                    "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " + _
                    "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA, " + _
                    "ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) " + _
                    "FROM PAGORETENFACTURA P " + _
                    "WHERE P.CODCOMPRA = C.CODCOMPRA " + _
                    "GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " + _
                    "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA * COD.IVA / 100) " + _
                    "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " + _
                    "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 " + _
                     "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " + _
                    "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEIVA, " + _
                    "MAX(C.COTIZACION1) AS COTIZACION1, " + _
                    "MAX(C.COTIZACION2) AS COTIZACION2, " + _
                    "MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " + _
                    "MAX(PR.CODPLANCUENTA) AS CUENTAHABER, " + _
                    "ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " + _
                    "ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO " + _
                "FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P " + _
                "WHERE " + _
                    "C.CODPROVEEDOR = PR.CODPROVEEDOR AND " + _
                    "C.CODSUCURSAL = S.CODSUCURSAL AND " + _
                    "C.CODCOMPRA = CD.CODCOMPRA AND " + _
                    "CD.CODPRODUCTO = P.CODPRODUCTO AND " + _
                    "C.ESTADO IS NULL AND " + _
                    "C.CODEMPRESA = " & codEmpresa & " AND " + _
                    "S.NUMSUCURSAL " & sucursal & " AND " + _
                    "P.CUENTAMERCADERIA IS NOT NULL AND " + _
                    "PR.CODPLANCUENTA IS NOT NULL AND " + _
                    "(SELECT COUNT(CC.CODCOMPRA) " + _
                    "FROM CONCOMPRAS CC " + _
                    "WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " + _
                    condiciones + _
                    "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA " + _
                    "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE, C.CODCOMPRA "

        Try
            ser = New BD.ABD()
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' cnn1 carries the per-row IVA query while dr still holds cnn with the main result
            ' open.
            ser = New BD.ABD()
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' Starting key for the new CONCOMPRAS rows, read before any insert; each processed row
            ' takes the current value and then adds 1, so keys come out consecutive.
            Dim codConCompra As Long = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            ' Starting NUMCOMPRA value, advanced by 1 per inserted row together with codConCompra.
            Dim codNuevaCompra As Long = sentLibroCompra.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' From here on sql accumulates the INSERT/UPDATE batch, so an empty string after the
            ' loop means no row was read.
            sql = ""
            ' Turns a culture-formatted number into a SQL literal by dropping dots used as
            ' thousands separators and then making the decimal comma a dot, e.g. "1.234,56"
            ' becomes "1234.56".
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            Dim codCompra As Long = 0
            Dim numCompra As String = ""
            ' The defaults are copied before the loop because cenCosto and codTipoGastoDet are
            ' overwritten per row; without the copies, a purchase with its own centre would pass
            ' that value on to the next purchase whose CODCENTRO is 0.
            Dim cenCostoDefecto As Long = cenCosto
            Dim codTipoGastoDetDefecto As Long = codTipoGastoDet
            While dr.Read
                ' Every amount goes through CStr and the same dot/comma swap, so the literal
                ' written depends on the current culture using a comma as decimal separator.
                importeExenta = CStr(dr.Item("IMPORTEEXENTA"))
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = CStr(dr.Item("IMPORTEGRAVADA"))
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The header's base amount is the taxed subtotal of this account.
                importeBaseImponible = importeGravada
                importeIva = CStr(dr.Item("IMPORTEIVA"))
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                importeRetencion = CStr(dr.Item("IMPORTERETENCION"))
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")
                cotizacion1 = CStr(dr.Item("COTIZACION1"))
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = CStr(dr.Item("COTIZACION2"))
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                ' CUENTAHABER is the provider's plan account and CUENTADEBE the products'
                ' merchandise account; the query filters guarantee both are non-null.
                cuentaH = CLng(dr.Item("CUENTAHABER"))
                cuentaD = CLng(dr.Item("CUENTADEBE"))
                ' A zero produced by ISNULL means the purchase has no value of its own, so the
                ' default saved before the loop is used.
                If Not dr.Item("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = CLng(dr.Item("CODTIPOGASTODET"))
                Else
                    codTipoGastoDet = codTipoGastoDetDefecto
                End If
                If Not dr.Item("CODCENTRO") = 0 Then
                    cenCosto = CLng(dr.Item("CODCENTRO"))
                Else
                    cenCosto = cenCostoDefecto
                End If
                ' The same CODCOMPRA as the previous row means another account line of one
                ' purchase, which gets a numbered suffix. With voucher 0001 and three accounts,
                ' the first row keeps 0001. The second row queues an UPDATE turning the first into
                ' 0001/1 and takes 0001/2. The third row takes 0001/3.
                If codCompra = dr.Item("CODCOMPRA") Then
                    If numSucesivos = 2 Then
                        ' Runs only on the second row of a purchase. The UPDATE targets
                        ' codConCompra - 1, the first row's key, because keys advance by one per
                        ' row. It sits after that row's INSERT in the batch, so the row exists
                        ' when it runs.
                        numCompra = dr.Item("NUMCOMPROBANTE") & "/" & 1
                        sql = sql & "UPDATE CONCOMPRAS SET NUMCOMPROBANTE = '" & Replace(numCompra, "'", "''") & "' " & _
                        "WHERE CODCONCOMPRA = " & CStr(codConCompra - 1) & " " & vbCrLf
                    End If
                    numCompra = dr.Item("NUMCOMPROBANTE") & "/" & numSucesivos.ToString
                    numSucesivos = numSucesivos + 1
                Else
                    ' A new purchase keeps its plain voucher number and resets the suffix counter.
                    codCompra = dr.Item("CODCOMPRA")
                    numCompra = CStr(dr.Item("NUMCOMPROBANTE"))
                    numSucesivos = 2
                End If
                ' Header row: NUMCOMPRA gets codNuevaCompra, CODASIENTO and CUENTAI stay NULL,
                ' IMPORTEBASEIMPO repeats the taxed amount and ACCION is 0. Text values are
                ' escaped by doubling single quotes, and the date is written in the reader's
                ' string form.
                sql = sql & "INSERT INTO " & _
                        "CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, " & _
                        "CODSUCURSAL, CODCENTRO, CODASIENTO, CODMONEDA, " & _
                        "CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, CUENTAI, " & _
                        "COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, " & _
                        "TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " & _
                        " IMPORTEBASEIMPO, COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) VALUES( " & _
                         codConCompra & ", " & _
                         dr.Item("CODCOMPRA") & ", " & _
                         codNuevaCompra & ", " & _
                         dr.Item("CODCOMPROBANTE") & ", " & _
                         dr.Item("CODSUCURSAL") & ", " & _
                         "" & cenCosto & ", " & _
                         "NULL, " & _
                         dr.Item("CODMONEDA") & ", " & _
                         codUsuario & ", " & _
                         codEmpresa & ", " & _
                         dr.Item("CODPROVEEDOR") & ", " & _
                         "" & cuentaH & ", " & _
                         "" & cuentaD & ", " & _
                         "NULL, " & _
                         "'" & Replace(comentarioD, "'", "''") & "', " & _
                         "'" & Replace(comentarioH, "'", "''") & "', " & _
                         "'" & Replace(numCompra, "'", "''") & "', " & _
                         "'" & dr.Item("FECCOMPROBANTE") & "', " & _
                         "" & tipoIva & ", " & _
                         "" & importeExenta & ", " & _
                         "" & importeRetencion & ", " & _
                         "" & importeGravada & ", " & _
                         "" & importeIva & ", " & _
                         "" & importeGravada & ", " & _
                         "" & cotizacion1 & ", " & _
                        "" & cotizacion2 & ", " & _
                          "GETDATE(), " & _
                         "0, " & _
                          "" & codTipoGastoDet & ") " & _
                        vbCrLf
                sql1 = ""
                ' Per-rate breakdown of the taxed lines of this purchase and account, one row per
                ' distinct IVA percentage; CUENTADEBE is the same account the header row was
                ' grouped on.
                sql1 = "SELECT " + _
                        "MAX(P.CODIVA) AS CODIVA, " + _
                        "SUM(CD.COSTOUNITARIO * CD.CANTIDADCOMPRA) AS IMPORTE, " + _
                        "SUM(CD.COSTOUNITARIO * CD.CANTIDADCOMPRA * CD.IVA / 100) AS IMPUESTO " + _
                    "FROM COMPRAS C, COMPRASDETALLE CD, PRODUCTOS P " + _
                    "WHERE " + _
                        "C.CODCOMPRA = CD.CODCOMPRA AND " + _
                        "CD.CODPRODUCTO = P.CODPRODUCTO AND " + _
                        "CD.IVA <> 0 AND " + _
                        "C.CODCOMPRA = " & codCompra & " AND " + _
                        "P.CUENTAMERCADERIA = " & dr.Item("CUENTADEBE") & " " + _
                    "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA, CD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    ' Runs on cnn1, so the outer reader dr can stay open.
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        ' importeIva is reused here to hold the untaxed amount of the rate, not
                        ' the tax; the header INSERT has already taken its earlier value.
                        importeIva = CStr(dr1.Item("IMPORTE"))
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")
                        impuesto = CStr(dr1.Item("IMPUESTO"))
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        ' Each MAGICIVA row carries the current codConCompra, linking it to the
                        ' header row queued just above.
                        sql = sql & "INSERT INTO " + _
                                "MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " + _
                                "VALUES(" & dr1.Item("CODIVA") & ", " & _
                                            "" & importeIva & ", " & _
                                            "" & codConCompra & ", " & _
                                            "" & "" & impuesto & ") " & _
                                vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString())
                    ' Leaving here returns before any statement has been executed, because the
                    ' batch only runs in the write phase below.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    ' dr1 has to be closed before the next outer iteration reuses cmd1 and cnn1
                    ' for another reader.
                    dr1.Close()
                End Try
                ' Both counters advance once per header row, which the codConCompra - 1 in the
                ' suffix UPDATE depends on.
                codConCompra = codConCompra + 1
                codNuevaCompra = codNuevaCompra + 1
            End While
            ' An empty batch means the main query returned no rows.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both read connections are closed before the write phase opens its own connection.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ser = New BD.ABD()
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Every statement queued above runs as one command inside one transaction, so either
            ' all the CONCOMPRAS and MAGICIVA rows are written or none are.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The commit is the only point where the integration becomes visible.
            myTrans.Commit()
        Catch ex As Exception
            Try
                ' Rolls back using the same transaction name passed to BeginTransaction.
                myTrans.Rollback("IntegracionContableCompras")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Any failure in the write phase ends with the same error message, whether or not the
            ' rollback succeeded.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try
        ' Reached only after a successful commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

End Class
End Namespace
