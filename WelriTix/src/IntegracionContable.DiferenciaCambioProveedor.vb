Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable
#Region "DIFERENCIA DE CAMBIO"

    ''' <summary>
    ''' Reads purchase vouchers of type 'DC' that are in state 5, carry both CODCOMPRADIF and
    ''' CODPAGODIF, have expense and supplier accounts set and have no CONCOMPRAS row yet. Each one
    ''' becomes one CONCOMPRAS row, copies of its MAGICIVA rows and two CONCOMPRASDETALLE lines. All
    ''' statements are first collected into the sql string while reading, then run as one batch in a
    ''' single transaction, so a failure leaves nothing written. Errors come back as the returned
    ''' message rather than being thrown. condicionesCompras is pasted into the WHERE clause after
    ''' C.ESTADO = 5, so it must be empty or begin with AND.
    ''' </summary>
    Public Function DiferenciaCambioProveedor(ByVal codEmpresa As Int64, ByVal codUsuario As Int64, ByVal canDecimales As Integer, ByVal condicionesCompras As String) As String
        Dim aux As String
        ' Used only to obtain the first NUMCOMPRA value through NuevaCompra.
        Dim compras As New SentLibroCompra.LibroCompra
        'cargar los comprobantes de compras para la diferencia de cambio
        sql = "SELECT C.CODCOMPRA AS CODCOMPRA, C.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
            " C.CODSUCURSAL AS CODSUCURSAL, C.CODMONEDA AS CODMONEDA, M.DECIMALES AS DECIMALES, C.CODUSUARIO AS CODUSUARIO, " & _
            " C.CODEMPRESA AS CODEMPRESA, C.CODPROVEEDOR AS CODPROVEEDOR, " & _
            " RTRIM(C.NUMCOMPRA) AS NUMCOMPROBANTE, C.FECHACOMPRA AS FECCOMPROBANTE, " & _
            " C.TOTALEXENTA AS IMPORTEEXENTA, " & _
            " ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & _
            " WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & _
            " C.TOTALGRAVADA AS IMPORTEGRAVADA, " & _
            " C.TOTALIVA AS IMPORTEIVA, C.COTIZACION1 AS COTIZACION1, C.COTIZACION2 AS COTIZACION2, " & _
            " TG.CODPLANCUENTA AS CUENTAGASTO, " & _
            " PR.CODPLANCUENTA AS CUENTAPROVEEDOR, " & _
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
            " " & condicionesCompras & " " & _
            " AND C.CODEMPRESA = " & codEmpresa & " " & _
            " AND TG.CODPLANCUENTA IS NOT NULL " & _
            " AND PR.CODPLANCUENTA IS NOT NULL " & _
            " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & _
            " AND T.NUMTIPOCOMPRO = 'DC' " & _
            " AND C.CODCOMPRADIF IS NOT NULL " & _
            " AND C.CODPAGODIF IS NOT NULL "
        ' Phase one reads the candidate vouchers and builds the insert batch; nothing is written
        ' here. The query excludes purchases that already have a CONCOMPRAS row, so a run after a
        ' successful commit picks up only vouchers not yet integrated.
        Try

            'abrir la conexion
            ser = New BD.ABD
            ' Two connections are opened because dr stays open on cnn while the nested MAGICIVA
            ' reader runs, and SqlClient does not allow a second open reader on one connection
            ' unless multiple active result sets are enabled. The SqlConnection created on each
            ' New line is replaced by the one Abrir returns.
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' Keys are numbered in memory from this starting value and raised once per voucher at
            ' the end of the loop. For example, a start of 42 gives the first voucher 42 and the
            ' third 44, and each voucher's MAGICIVA and detail rows reuse its key.
            Dim CodConCompra As Int64 = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            ' NUMCOMPRA values follow the same pattern, one per voucher, starting from the number
            ' NuevaCompra returns.
            Dim numComp As Int64 = compras.NuevaCompra(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' From here sql holds the accumulated insert batch. It stays empty if the reader
            ' yields no rows, and the check after the loop uses that to report that there was
            ' nothing to integrate.
            sql = ""
            ' cuentaIva fills CUENTAI only in the single-rate branch; the MAGICIVA branch writes
            ' NULL there.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            ' The class-level cost centre is saved before the loop because cenCosto is overwritten
            ' per voucher. A voucher whose CODCENTRO is 0 goes back to this saved value instead of
            ' keeping the previous voucher's centre.
            Dim cenCostoDefecto As Long = cenCosto

            While dr.Read
                ' Amounts pass through string fields and become SQL literals by deleting '.' and
                ' replacing ',' with '.'. This assumes the current culture formats numbers with a
                ' comma decimal separator, so '1.234,50' becomes '1234.50'. The same conversion is
                ' applied to every amount and rate below.
                importeExenta = dr("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The taxable base keeps the net amount. It has to be copied before importeGravada
                ' is overwritten with the gross amount a few steps later.
                importeBaseImponible = importeGravada
                importeIva = dr("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                ' IMPORTEGRABADA is stored as net plus IVA, so 1000 + 100 gives 1100. The credit
                ' detail line uses this gross figure, while the debit line uses the net base.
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
                'comprobar si existe diferencia de cambio a favor ó en contra la cuenta debito varia
                If sentFuncion.Descripcion_Tabla("LTRIM(NUMTIPOGASTODET)", "TIPOGASTODET", "CODTIPOGASTODET", dr("CODTIPOGASTODET"), codEmpresa) = "DCP" Then
                    cuentaD = dr("CUENTAGASTO")
                    cuentaH = dr("CUENTAPROVEEDOR")
                ElseIf sentFuncion.Descripcion_Tabla("LTRIM(NUMTIPOGASTODET)", "TIPOGASTODET", "CODTIPOGASTODET", dr("CODTIPOGASTODET"), codEmpresa) = "DCN" Then
                    cuentaH = dr("CUENTAGASTO")
                    cuentaD = dr("CUENTAPROVEEDOR")
                End If
                ' codTipoGastoDet is replaced only by a nonzero value, so a 0 keeps the value
                ' already held in the field.
                If Not (dr("CODTIPOGASTODET") = 0) Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                End If
                If Not (dr("CODCENTRO") = 0) Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoDefecto
                End If
                'cargar los comentarios del comprobante
                comentarioD = "Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")
                comentarioH = "Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " - " & dr("PROVEEDOR")
                Dim longC_1, longC_2 As Integer
                longC_1 = comentarioD.Length
                longC_2 = comentarioH.Length
                If longC_1 > 80 Then
                    comentarioD = comentarioD.Remove(80, (longC_1 - 80))
                End If
                If longC_2 > 80 Then
                    comentarioH = comentarioH.Remove(80, (longC_2 - 80))
                End If
                Dim cont As Integer
                ' Vouchers with no MAGICIVA breakdown and a nonzero taxable amount get a
                ' single-rate row whose CUENTAI, CODIVA, PORCENTAJEIVA and COHEFICIENTE come from
                ' class fields not set in this method. All other vouchers take the second branch,
                ' including those with neither a breakdown nor a taxable amount. That branch
                ' leaves the three accounts NULL and copies the breakdown rows, and with no
                ' breakdown rows the copy adds nothing.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    ' CODASIENTO is written as NULL and ACCION as 0. Each statement ends with a
                    ' line break so the whole batch can be sent as one command text.
                    sql = sql & "INSERT INTO CONCOMPRAS(" & _
                        "CODCONCOMPRA, " & _
                        "CODCOMPRA, " & _
                        "NUMCOMPRA, " & _
                        "CODCOMPROBANTE, " & _
                        "CODSUCURSAL, " & _
                        "CODCENTRO, " & _
                        "CODASIENTO, " & _
                        "CODMONEDA, " & _
                        "CODUSUARIO, " & _
                        "CODEMPRESA, " & _
                        "CODPROVEEDOR, " & _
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
                        " IMPORTEBASEIMPO, " & _
                        "COTIZACION1, " & _
                        "COTIZACION2, " & _
                        "FECGRA, " & _
                        "ACCION, " & _
                        "CODTIPOGASTODET, " & _
                        "CODIVA, " & _
                        "PORCENTAJEIVA, " & _
                        "COHEFICIENTE) VALUES( " & _
                        CodConCompra & ", " & _
                        dr("CODCOMPRA") & ", " & _
                        numComp & ", " & _
                        dr("CODCOMPROBANTE") & ", " & _
                        dr("CODSUCURSAL") & ", " & _
                        "" & cenCosto & ", NULL, " & _
                        dr("CODMONEDA") & ", " & _
                        codUsuario & ", " & _
                        codEmpresa & ", " & _
                        dr("CODPROVEEDOR") & ", " & _
                        "" & cuentaH & ", " & _
                        cuentaD & ", " & _
                        cuentaIva & ", '" & _
                        comentarioD.Replace("'", "''") & "', '" & _
                        comentarioH.Replace("'", "''") & "', '" & _
                        CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & _
                        "'" & dr("FECCOMPROBANTE") & "', " & _
                        tipoIva & ", " & _
                        importeExenta & ", " & _
                        "" & importeRetencion & ", " & _
                        importeGravada & ", " & _
                        importeIva & ", " & _
                        importeBaseImponible & ", " & _
                        "" & cotizacion1 & ", " & _
                        cotizacion2 & ", " & _
                        "GETDATE(), " & _
                        "0, " & _
                        codTipoGastoDet & ", " & _
                        "" & codIva & ", " & _
                        porcentajeIva & ", " & _
                        coheficienteIva & ") " & _
                        vbCrLf
                Else

                    ' This insert has the same columns as the single-rate insert without CODIVA,
                    ' PORCENTAJEIVA and COHEFICIENTE, and with CUENTAH, CUENTAD and CUENTAI set to
                    ' NULL. The detail lines appended after this branch still carry cuentaD and
                    ' cuentaH.
                    sql = sql & "INSERT INTO CONCOMPRAS(" & _
                        "CODCONCOMPRA, " & _
                        "CODCOMPRA, " & _
                        "NUMCOMPRA, " & _
                        "CODCOMPROBANTE, " & _
                        "CODSUCURSAL, " & _
                        "CODCENTRO, " & _
                        "CODASIENTO, " & _
                        "CODMONEDA, " & _
                        "CODUSUARIO, " & _
                        "CODEMPRESA, " & _
                        "CODPROVEEDOR, " & _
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
                        " IMPORTEBASEIMPO, " & _
                        "COTIZACION1, " & _
                        "COTIZACION2, " & _
                        "FECGRA, " & _
                        "ACCION, " & _
                        "CODTIPOGASTODET) VALUES( " & _
                        CodConCompra & ", " & _
                        dr("CODCOMPRA") & ", " & _
                        numComp & ", " & _
                        dr("CODCOMPROBANTE") & ", " & _
                        dr("CODSUCURSAL") & ", " & _
                        "" & cenCosto & ", NULL, " & _
                        dr("CODMONEDA") & ", " & _
                        codUsuario & ", " & _
                        codEmpresa & ", " & _
                        dr("CODPROVEEDOR") & ", " & _
                        "" & _
                        "NULL, NULL, NULL, '" & _
                        comentarioD.Replace("'", "''") & "', '" & _
                        comentarioH.Replace("'", "''") & "', '" & _
                        CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & _
                        "'" & dr("FECCOMPROBANTE") & "', " & _
                        tipoIva & ", " & _
                        importeExenta & ", " & _
                        "" & importeRetencion & ", " & _
                        importeGravada & ", " & _
                        importeIva & ", " & _
                        importeBaseImponible & ", " & _
                        "" & cotizacion1 & ", " & _
                        cotizacion2 & ", " & _
                        "GETDATE(), " & _
                        "0, " & _
                        codTipoGastoDet & ") " & _
                        vbCrLf
                    sql1 = ""
                    ' Reads the IVA breakdown of the original purchase on the second connection
                    ' while dr is still positioned on the current voucher.
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO FROM MAGICIVA WHERE CODCOMPRA = " & dr("CODCOMPRA") & ""
                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader
                        While dr1.Read
                            'verificar si existe variacion en el decimal
                            importeIva = dr1("IMPORTE")
                            importeIva = importeIva.Replace(".", "")
                            importeIva = importeIva.Replace(",", ".")

                            ' Tax is rounded to whole units for currencies with DECIMALES = 0 and
                            ' to canDecimales places otherwise. Math.Round rounds half to even by
                            ' default, so 12.5 becomes 12 and 13.5 becomes 14.
                            If dr("DECIMALES") = 0 Then
                                impuesto = Math.Round(dr1("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            Else
                                impuesto = Math.Round(dr1("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "")
                                impuesto = impuesto.Replace(",", ".")
                            End If
                            ' Copied breakdown rows are attached to the new CodConCompra rather
                            ' than to the original purchase code.
                            sql = sql & "INSERT INTO MAGICIVA(" & _
                            "CODIVA, " & _
                            "IMPORTE, " & _
                            "CODCONCOMPRA, " & _
                            "IMPUESTO) VALUES(" & _
                            dr1("CODIVA") & ", " & _
                            importeIva & ", " & _
                            CodConCompra & ", " & _
                            "" & impuesto & ") " & _
                            vbCrLf
                        End While
                    Catch ex As Exception
                        ' The error is shown and rethrown, so the outer handler returns the
                        ' generic error message and the write phase never runs.
                        MsgBox(ex.ToString)
                        Throw
                    Finally
                        dr1.Close()
                    End Try
                End If
                ' cont restarts for every voucher, so its two detail lines are numbered 1 and 2.
                cont = 0
                cont = cont + 1
                ' Each detail insert is guarded by a T-SQL check that CONCOMPRASDETALLE exists as
                ' a user table, so the batch still runs on a database without it. The debit line
                ' (tipomovimiento 0) carries the net base and the credit line (tipomovimiento 1)
                ' carries the gross amount. For a voucher of 1000 net and 100 IVA that is 1000 and
                ' 1100, with the same exempt amount on both lines.
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                        " INSERT INTO CONCOMPRASDETALLE " & _
                        " ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                        " VALUES ( " & CodConCompra & ", " & cont & ", " & _
                        cuentaD & ", " & _
                        importeExenta & " , " & _
                        importeBaseImponible & " , 0 , '" & _
                        comentarioD.Replace("'", "''") & "' )" & vbCrLf
                cont = cont + 1
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                        " INSERT INTO CONCOMPRASDETALLE " & _
                        " ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                        " VALUES ( " & CodConCompra & ", " & cont & ", " & _
                        cuentaH & ", " & _
                        importeExenta & " , " & _
                        importeGravada & " , 1 , '" & _
                        comentarioH.Replace("'", "''") & "' )" & vbCrLf
                ' Advancing both counters after each voucher keeps keys and numbers distinct
                ' within the batch.
                CodConCompra = CodConCompra + 1
                numComp = numComp + 1
            End While
            ' An empty batch means no voucher was read, so the method returns before opening the
            ' write transaction.
            If sql = "" Then
                aux = "No existen comprobantes para la integración!"
                Return aux
            End If
        Catch ex As Exception
            ' Any failure while reading or building returns this message, and nothing has been
            ' written at that point. The Finally closes both connections either way.
            aux = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Return aux
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Phase two runs the whole batch as one command inside a named ReadCommitted
            ' transaction, so the inserts for all vouchers commit together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprasProveedores")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' If the rollback itself fails while the transaction still has a connection, the
                ' message is returned from inside the handler; otherwise it is returned just
                ' after. Every failure path therefore ends with the same text.
                myTrans.Rollback("ComprasProveedores")
            Catch exn As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    aux = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Return aux
                End If
            Finally
            End Try
            aux = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Return aux
        Finally
            ser.Cerrar(cnn)
        End Try
        aux = "El proceso de integración ha culminado satisfactoriamente!"
        Return aux
    End Function
#End Region
End Class
End Namespace
