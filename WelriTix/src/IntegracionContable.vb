#Region "IMPORTS"

Imports System.Data.SqlClient

#End Region

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "PROVEEDORES"

    ''' <summary>
    ''' Turns each purchase with ESTADO 5, a ledger account on both its expense type and its
    ''' supplier, and no CONCOMPRAS row yet, into a batch of INSERT statements, then runs that batch
    ''' in one transaction. It returns a message string for the user instead of throwing. Reading
    ''' happens in the first Try on two connections and writing in the second Try on a fresh
    ''' connection, so a failure while the batch is being built leaves the database untouched.
    ''' </summary>
    Function Proveedores(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal canDecimales As Integer) As String

        'I: Compras
        Dim objCompra As New SentLibroCompra.LibroCompra
        'F: Compras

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
              " AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              " AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
              " AND TG.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones
        Try
            ' Two connections are opened because the outer reader keeps cnn busy while the
            ' per-purchase MAGICIVA query runs on cnn1. SqlClient allows one open reader per
            ' connection unless multiple active result sets are enabled.
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir

            ' The starting key is read once here and then raised by one per purchase at the end of
            ' the loop.
            Dim codConCompra As Long = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            ' codAsiento is written into the NUMCOMPRA column, while CODASIENTO is inserted as
            ' NULL. It also advances by one per purchase.
            Dim codAsiento As Long = objCompra.NuevaCompra(codEmpresa)
            With cmd
                .Connection = cnn
                .CommandText = sql
            End With
            dr = cmd.ExecuteReader
            ' From here on, sql no longer holds the query but collects the INSERT batch. It stays
            ' empty when the reader returns no rows, which is how the check after the loop knows
            ' that nothing is pending.
            sql = ""
            ' The IVA ledger account is read once and written as CUENTAI only by the first INSERT
            ' branch.
            cuentaIva = CargarParametrosContables(codEmpresa, "CUENTAIVADEBE")
            ' The centre of cost held before the loop is kept so that a row with CODCENTRO 0 gets
            ' this default rather than the centre of the previous row.
            Dim cenCostoDefecto As Long = cenCosto
            Do While dr.Read
                ' Amounts become SQL numeric literals by dropping dots and then turning commas
                ' into dots. This expects the current culture to print them with dot thousands and
                ' comma decimals: "1.234,56" becomes "1234.56".
                importeExenta = dr("IMPORTEEXENTA") : importeExenta = importeExenta.Replace(".", "") : importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr("IMPORTEGRAVADA") : importeGravada = importeGravada.Replace(".", "") : importeGravada = importeGravada.Replace(",", ".")
                importeBaseImponible = importeGravada
                importeIva = dr("IMPORTEIVA") : importeIva = importeIva.Replace(".", "") : importeIva = importeIva.Replace(",", ".")
                ' importeGravada now holds net plus IVA, e.g. 1000 + 100 = 1100. This gross figure
                ' goes to IMPORTEGRABADA and to the haber detail line, while importeBaseImponible,
                ' taken just before, keeps 1000.
                importeGravada = dr("IMPORTEGRAVADA") + dr("IMPORTEIVA") : importeGravada = importeGravada.Replace(".", "") : importeGravada = importeGravada.Replace(",", ".")
                importeRetencion = dr("IMPORTERETENCION") : importeRetencion = importeRetencion.Replace(".", "") : importeRetencion = importeRetencion.Replace(",", ".")
                cotizacion1 = dr("COTIZACION1") : cotizacion1 = cotizacion1.Replace(".", "") : cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr("COTIZACION2") : cotizacion2 = cotizacion2.Replace(".", "") : cotizacion2 = cotizacion2.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                cuentaD = dr("CUENTADEBE")
                ' A zero CODTIPOGASTODET leaves codTipoGastoDet at the value it already held.
                If Not dr("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                End If
                If Not dr("CODCENTRO") = 0 Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoDefecto
                End If
                ' The date is concatenated in the current culture's date format.
                comentarioD = "Compra s/ Doc.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECCOMPROBANTE") & " " & dr("PROVEEDOR")
                comentarioH = "Compra s/ Doc.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECCOMPROBANTE") & " " & dr("PROVEEDOR")
                Dim length As Integer = comentarioD.Length
                Dim lengthH As Integer = comentarioH.Length
                ' Remove(80, length - 80) keeps the first 80 characters, e.g. a 95-character text
                ' loses its last 15.
                If length > 80 Then comentarioD = comentarioD.Remove(80, length - 80)
                If lengthH > 80 Then comentarioH = comentarioH.Remove(80, lengthH - 80)

                ' A purchase with no MAGICIVA rows and a non-zero taxed amount gets one row
                ' carrying the accounts and the single IVA code, rate and coefficient from shared
                ' fields. Otherwise the row gets NULL accounts, and the purchase's MAGICIVA lines
                ' are copied under the new CODCONCOMPRA. The test reads the raw taxed amount, not
                ' the gross value built above.
                If dr("MAGICIVA") = 0 And dr("IMPORTEGRAVADA") <> 0 Then
                    sql = sql & _
                    "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
                    "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
                    "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
                    "FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & vbCrLf & _
                    "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA,  IMPORTEBASEIMPO, " & vbCrLf & _
                    "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET, " & vbCrLf & _
                    "CODIVA, PORCENTAJEIVA, COHEFICIENTE) " & vbCrLf & _
                    "VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & ", " & codAsiento & ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & vbCrLf & _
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
                    "VALUES( " & codConCompra & ", " & dr("CODCOMPRA") & ", " & codAsiento & ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & vbCrLf & _
                    "" & cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & vbCrLf & _
                    "NULL, NULL, NULL, '" & comentarioD.Replace("'", "''") & "', '" & comentarioH.Replace("'", "''") & "', '" & CStr(dr("NUMCOMPROBANTE")).Replace("'", "''") & "', " & vbCrLf & _
                    "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & importeExenta & ", " & vbCrLf & _
                    "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & vbCrLf & _
                    "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & codTipoGastoDet & ") " & vbCrLf

                    ' The query interpolates the purchase code and runs on cnn1 while dr is still
                    ' open on cnn.
                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO " & vbCrLf & _
                           "FROM MAGICIVA WHERE CODCOMPRA = " & dr("CODCOMPRA") & ""

                    Try
                        With cmd1
                            .Connection = cnn1
                            .CommandText = sql1
                        End With
                        dr1 = cmd1.ExecuteReader
                        Do While dr1.Read
                            importeIva = dr1("IMPORTE") : importeIva = importeIva.Replace(".", "") : importeIva = importeIva.Replace(",", ".")
                            ' A currency with zero DECIMALES rounds the tax to whole units; any
                            ' other currency uses canDecimales, e.g. 12.346 with canDecimales 2
                            ' gives 12.35.
                            If dr("DECIMALES") = 0 Then
                                impuesto = Math.Round(dr1("IMPUESTO"), 0)
                                impuesto = impuesto.Replace(".", "") : impuesto = impuesto.Replace(",", ".")
                            Else
                                impuesto = Math.Round(dr1("IMPUESTO"), canDecimales)
                                impuesto = impuesto.Replace(".", "") : impuesto = impuesto.Replace(",", ".")
                            End If
                            sql = sql & _
                            "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
                            "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & codConCompra & ", " & vbCrLf & _
                                   "" & impuesto & ") " & vbCrLf
                        Loop
                    Catch ex As Exception
                        ' Rethrowing sends the error to the outer Catch, which ends the whole
                        ' integration with the generic message.
                        Throw
                    Finally
                        ' Closing dr1 frees cnn1 for the next purchase's query.
                        dr1.Close()
                    End Try
                End If

                Dim cantLinea As Integer = 0
                cantLinea = cantLinea + 1
                ' The existence check makes the batch skip the detail inserts on databases without
                ' a CONCOMPRASDETALLE table instead of failing.
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                            " INSERT INTO CONCOMPRASDETALLE  ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                            " VALUES ( " & codConCompra & ", " & cantLinea & ", " & dr("CUENTADEBE") & ", " & importeExenta & " , " & importeBaseImponible & " , 0 , '" & comentarioD.Replace("'", "''") & "' )" & vbCrLf

                cantLinea = cantLinea + 1
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & vbCrLf & _
                          " INSERT INTO CONCOMPRASDETALLE  ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                          " VALUES ( " & codConCompra & ", " & cantLinea & ", " & dr("CUENTAHABER") & ", " & importeExenta & " , " & importeGravada & " , 1 , '" & comentarioH.Replace("'", "''") & "' )" & vbCrLf


                ' Advancing both counters only here keeps each purchase's CONCOMPRAS, MAGICIVA and
                ' detail rows under one key.
                codConCompra = codConCompra + 1
                codAsiento = codAsiento + 1
            Loop
            ' An empty batch means the reader returned no purchase, so the method returns before
            ' opening a write connection.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' Any error while reading or building the batch lands here; nothing has been written
            ' yet.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        'I: Ejecuta SQL
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ' Snapshot isolation needs the database to allow it; otherwise the batch fails and the
            ' rollback path runs. The batch is sent as one command, so the rows of every purchase
            ' commit or roll back together.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableProveedores")
            With cmd
                .Connection = cnn
                .Transaction = myTrans
                .CommandText = sql
            End With
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback.
            MsgBox(ex.ToString)
            Try
                ' The rollback is done by the transaction's name; whether it succeeds or fails,
                ' the same generic message is returned.
                myTrans.Rollback("IntegracionContableProveedores")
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
        'F: Ejecuta SQL

        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

#End Region

End Class
End Namespace
