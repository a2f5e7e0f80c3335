Imports System.Data.SqlClient
Imports Funcion
Imports System.Math
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds the accounting entries for purchases that have not been integrated yet and writes
    ''' them to the database in a single batch. One connection streams one header row per pending
    ''' purchase from COMPRAS, with totals for exempt, taxed, tax, taxable base and retention. A
    ''' second connection runs two queries per purchase: one for tax amounts by rate and one for the
    ''' debit amount of each merchandise account. Every INSERT is appended to the shared sql string
    ''' instead of being run right away. After both connections close, a new connection runs that
    ''' whole string once inside a snapshot transaction, and the function returns a message for the
    ''' user.
    ''' </summary>
    Function ComprasPrecioBruto(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String

        ' A LibroCompra instance, used once below to reserve the first purchase-book number.
        Dim objLibroCompra As New LibroCompra

        ' Returns one row per purchase, grouped by CODCOMPRA, with ESTADO null and no CONCOMPRAS
        ' row yet. Gross line value is COSTOBRUTO * CANTIDADCOMPRA. Lines with IVA 0 add up to the
        ' exempt total and the other lines to the taxed total. Base is gross divided by the rate's
        ' COHEFICIENTE, and tax is that base times IVA/100. For example, gross 110 with
        ' coefficient 1.1 and IVA 10 gives a base of 100 and a tax of 10. The class values
        ' sucursal and condiciones are pasted into the text as they are, so sucursal must already
        ' hold a comparison operator and its value.
        sql = "SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
              "MAX(C.CODSUCURSAL) AS CODSUCURSAL, MAX(C.CODMONEDA) AS CODMONEDA, MAX(C.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
              "MAX(C.CODEMPRESA) AS CODEMPRESA, MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " & vbCrLf & _
              "MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, MAX(C.MODALIDADPAGO) AS MODALIDADPAGO," & vbCrLf & _
              "ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf & _
              "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND COD.IVA = 0 " & vbCrLf & _
              "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              "), 0) AS IMPORTEEXENTA, " & vbCrLf & _
              "ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf & _
              "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
              "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND COD.IVA <> 0 " & vbCrLf & _
              "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              "), 0) AS IMPORTEGRAVADA, " & vbCrLf & _
              "ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & vbCrLf & _
              "WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & vbCrLf & _
              "ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)  / I.COHEFICIENTE) * COD.IVA / 100) " & vbCrLf & _
              "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf & _
              "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND PR.CODIVA = I.CODIVA " & vbCrLf & _
              "AND COD.IVA <> 0 " & vbCrLf & _
              "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              "), 0) AS IMPORTEIVA, " & vbCrLf & _
              "ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) " & vbCrLf & _
              "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf & _
              "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
              "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
              "AND PR.CODIVA = I.CODIVA " & vbCrLf & _
              "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
              "AND COD.IVA <> 0 ), 0) AS IMPORTEBASEIMPONIBLE, " & vbCrLf & _
              "MAX(C.COTIZACION1) AS COTIZACION1, MAX(C.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
              "MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf & _
              "MAX(PR.CODPLANCUENTA) AS CUENTAHABERCREDITO, " & vbCrLf & _
              "MAX(T.CODPLANCUENTA) AS CUENTAHABERCONTADO, " & vbCrLf & _
              "ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " & vbCrLf & _
              "ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
              "WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
              "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
              "AND C.ESTADO IS NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
              "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
              "AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              "AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & _
              "GROUP BY C.CODCOMPRA " & vbCrLf & _
              "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE "

        ' Two connections are opened because dr keeps cnn busy for the whole loop, while the
        ' per-purchase queries need their own connection (cnn1) for dr1.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' Next free CONCOMPRAS key, read once before anything is inserted. It is raised by one
            ' for each purchase locally, because no insert runs until the batch at the end.
            Dim codconcompra As Long = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)

            ' The first purchase-book number is stored in the NUMCOMPRA column and raised by one
            ' for each purchase, in step with codconcompra.
            Dim codigoLibroCompra As Long = objLibroCompra.NuevaCompra(codEmpresa)

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' The header query text has already been handed to the command. sql now becomes the
            ' accumulator for the insert batch, so if it is still empty after the loop, no
            ' purchase qualified.
            sql = ""

            ' Drops "." and turns "," into ".", which changes comma-decimal text into the
            ' dot-decimal form that SQL literals need. For example, "1234,56" becomes "1234.56".
            ' The same two Replace calls are used for every amount below.
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")

            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")

            Dim codCompra As Long = 0
            Dim numCompra As String = ""
            ' The class defaults are kept so that a purchase with a cost centre or expense type of
            ' 0 falls back to the default, and not to the value left by the previous row.
            Dim cenCostoInicial As Long = cenCosto
            Dim codTipoGastoDetInicial As Long = codTipoGastoDet

            While dr.Read

                ' The number of rounding digits is set per purchase, from that purchase's
                ' currency.
                Dim canDecimales As Integer

                'Verificar si la moneda permite decimales
                If sentFuncion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr("CODMONEDA"), codEmpresa) = 0 Then
                    ' A currency whose DECIMALES is 0 rounds every amount to whole units. Any
                    ' other value uses the caller's candecimalesimporte.
                    canDecimales = 0
                Else
                    canDecimales = candecimalesimporte
                End If

                '---------------------------------------------------------------------------
                'Flujo normal de la integración partiendo con el comprobante
                '---------------------------------------------------------------------------
                Dim importeExentaCero As Decimal = Math.Round(dr("IMPORTEEXENTA"), canDecimales)
                ' Values are rounded before they are turned into text, so header and detail
                ' amounts use the same precision.
                Dim importeGravadaCero As Decimal = Math.Round(dr("IMPORTEGRAVADA"), canDecimales)
                Dim importeIvaCero As Decimal = Math.Round(dr("IMPORTEIVA"), canDecimales)
                Dim importeBaseImponibleCero As Decimal = Math.Round(dr("IMPORTEBASEIMPONIBLE"), canDecimales)
                '---------------------------------------------------------------------------


                'Solo es para la cabecera
                importeExenta = importeExentaCero
                ' Assigning the Decimal to this text field converts it with the current culture.
                ' The two Replace calls then make the text fit for SQL.
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")

                importeGravada = importeGravadaCero
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                importeIva = importeIvaCero
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")

                importeBaseImponible = importeBaseImponibleCero
                importeBaseImponible = importeBaseImponible.Replace(".", "")
                importeBaseImponible = importeBaseImponible.Replace(",", ".")

                ' Holds the gross exempt plus taxed total of the header.
                Dim toggleImportes As Decimal

                toggleImportes = importeGravadaCero + importeExentaCero

                ' Copies of the header totals are kept because importeGravadaCero and
                ' importeExentaCero are overwritten inside both inner reader loops. The credit
                ' line at the end needs the original header values.
                Dim importeGravadaCero2 As Decimal = importeGravadaCero
                Dim importeExentaCero2 As Decimal = importeExentaCero

                ' Retention and the two exchange rates are only converted to SQL text and are not
                ' rounded.
                importeRetencion = dr("IMPORTERETENCION")
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")

                cotizacion1 = dr("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dr("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                ' A non-zero expense type on the purchase overrides the class default for this row
                ' only.
                If Not dr("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr("CODTIPOGASTODET")
                Else
                    codTipoGastoDet = codTipoGastoDetInicial
                End If

                ' A non-zero cost centre on the purchase overrides the default in the same way.
                If Not dr("CODCENTRO") = 0 Then
                    cenCosto = dr("CODCENTRO")
                Else
                    cenCosto = cenCostoInicial
                End If

                numCompra = dr("NUMCOMPROBANTE")
                ' codCompra limits both inner queries to the purchase currently being read.
                codCompra = dr("CODCOMPRA")

                sql = sql & _
                    "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
                    "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
                    "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
                    "FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & vbCrLf & _
                    "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA,  IMPORTEBASEIMPO, " & vbCrLf & _
                    "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) " & vbCrLf & _
                    "VALUES( " & codconcompra & ", " & dr("CODCOMPRA") & ", " & codigoLibroCompra & ", " & dr("CODCOMPROBANTE") & ", " & dr("CODSUCURSAL") & ", " & vbCrLf & _
                    "" & cenCosto & ", NULL, " & dr("CODMONEDA") & ", " & codUsuario & ", " & codEmpresa & ", " & dr("CODPROVEEDOR") & ", " & vbCrLf & _
                    " NULL, NULL, NULL, '" & Replace(comentarioD, "'", "''") & "', '" & Replace(comentarioH, "'", "''") & "', '" & Replace(numCompra, "'", "''") & "', " & vbCrLf & _
                    "'" & dr("FECCOMPROBANTE") & "', " & tipoIva & ", " & importeExenta & ", " & vbCrLf & _
                    "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeBaseImponible & ", " & vbCrLf & _
                    "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & codTipoGastoDet & ") " & vbCrLf

                ' Groups by CD.IVA, which gives one row per tax percentage used on the purchase,
                ' taxed lines only. Each row becomes one MAGICIVA record tied to the same
                ' codconcompra as the header.
                sql1 = ""

                sql1 = "SELECT " & vbCrLf & _
                       "MAX(P.CODIVA) AS CODIVA, " & vbCrLf & _
                       "SUM(CD.COSTOBRUTO * CD.CANTIDADCOMPRA) AS IMPORTE, " & vbCrLf & _
                       "SUM(((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100) AS IMPUESTO " & vbCrLf & _
                       "FROM COMPRAS C, COMPRASDETALLE CD, PRODUCTOS P, IVA I " & vbCrLf & _
                       "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                       "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                       "AND CD.IVA <> 0 " & vbCrLf & _
                       "AND C.CODCOMPRA = " & codCompra & " " & vbCrLf & _
                       "AND P.CODIVA = I.CODIVA " & vbCrLf & _
                       "GROUP BY C.CODCOMPRA, CD.IVA "

                ' The inner queries run on cnn1 because cnn is still held by the open dr reader.
                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        ' IMPORTE is the gross taxed sum for this rate, and IMPUESTO is the tax
                        ' computed with that rate's coefficient.
                        importeGravadaCero = Math.Round(dr1("IMPORTE"), canDecimales)
                        importeIvaCero = Math.Round(dr1("IMPUESTO"), canDecimales)

                        ' importeIva is reused here to hold the gross amount that goes into
                        ' MAGICIVA.IMPORTE. The header insert has already been built, so changing
                        ' it does not alter the header.
                        importeIva = importeGravadaCero
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")

                        impuesto = importeIvaCero
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        sql = sql & _
                              "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
                              "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & codconcompra & ", " & vbCrLf & _
                              "" & impuesto & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    ' Returning from inside the outer Try still runs the outer Finally, so both
                    ' connections are closed.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    ' dr1 is closed even when the query fails, so that cnn1 is free for the next
                    ' command or for Cerrar.
                    dr1.Close()
                End Try

                ' Line numbers for this purchase's CONCOMPRASDETALLE rows start at 1. The debit
                ' lines are numbered first and the credit line takes the next number.
                Dim contadorLinea As Integer = 0

                sql1 = ""


                ' Gives one row per merchandise account on this purchase. For each account, the
                ' exempt amount is the gross sum of its IVA 0 lines and the taxed amount is the
                ' net base, which is gross divided by the coefficient. The filters repeat the
                ' header query's, so only purchases that passed there are matched here.
                sql1 = "SELECT MAX(P.CUENTAMERCADERIA) AS CUENTAMERCADERIA, " & vbCrLf & _
                        "ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) " & vbCrLf & _
                        "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
                        "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
                        "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
                        "AND COD.IVA = 0 " & vbCrLf & _
                        "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
                        "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                        "ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) " & vbCrLf & _
                        "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " & vbCrLf & _
                        "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
                        "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
                        "AND COD.IVA <> 0 " & vbCrLf & _
                        "AND PR.CODIVA = I.CODIVA " & vbCrLf & _
                        "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
                        "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
                        "FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P " & vbCrLf & _
                        "WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
                        "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                        "AND C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                        "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                        "AND C.ESTADO IS NULL " & vbCrLf & _
                        "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                        "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                        "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                        "AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        "AND C.CODCOMPRA = " & codCompra & " " & vbCrLf & _
                        "AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & _
                        "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA "


                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read

                        ' Each merchandise account becomes one debit line, with tipomovimiento 0.
                        contadorLinea = contadorLinea + 1

                        ' These values overwrite the header totals, which is why the copies made
                        ' earlier are used for the credit line.
                        importeExentaCero = Math.Round(dr1("IMPORTEEXENTA"), canDecimales)
                        importeGravadaCero = Math.Round(dr1("IMPORTEGRAVADA"), canDecimales)

                        importeExenta = importeExentaCero
                        importeExenta = importeExenta.Replace(".", "")
                        importeExenta = importeExenta.Replace(",", ".")

                        importeGravada = importeGravadaCero
                        importeGravada = importeGravada.Replace(".", "")
                        importeGravada = importeGravada.Replace(",", ".")


                        sql = sql & _
                            "INSERT INTO CONCOMPRASDETALLE  ( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                            " VALUES ( " & codconcompra & ", " & contadorLinea & ", " & _
                            "" & dr1("CUENTAMERCADERIA") & ", " & importeExenta & " , " & _
                            "" & importeGravada & " , 0 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf
                    End While
                Catch ex As Exception
                    ' The error message is the same one used for every failure in this function.
                    MsgBox(ex.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    dr1.Close()
                End Try

                'Fin cabecera proveedor


                contadorLinea = contadorLinea + 1
                ' The credit line's account depends on the payment mode: 0 uses the comprobante
                ' type's account (CUENTAHABERCONTADO) and any other value uses the supplier's
                ' account (CUENTAHABERCREDITO).
                Dim codPlanCuenta As Long

                If dr("MODALIDADPAGO") = 0 Then
                    codPlanCuenta = dr("CUENTAHABERCONTADO")
                Else
                    codPlanCuenta = dr("CUENTAHABERCREDITO")
                End If

                ' A single credit line, with tipomovimiento 1, carries the header's gross exempt
                ' and taxed totals. It is formatted with the invariant culture, so it needs no
                ' Replace calls.
                sql = sql & _
                        "INSERT INTO CONCOMPRASDETALLE  ( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & vbCrLf & _
                        " VALUES ( " & codconcompra & ", " & contadorLinea & ", " & _
                        "" & codPlanCuenta & ", " & importeExentaCero2.ToString(Globalization.CultureInfo.InvariantCulture) & " , " & _
                        "" & importeGravadaCero2.ToString(Globalization.CultureInfo.InvariantCulture) & " , 1 , '" & Replace(comentarioH, "'", "''") & "' )" & vbCrLf


                'Incremento de Código de compras integradas
                codconcompra = codconcompra + 1
                'Incremento de Código de compras de la librería
                codigoLibroCompra = codigoLibroCompra + 1

            End While


            ' An empty batch means no purchase matched, so nothing is written.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both connections are closed here whether the loop ended normally or left through one
            ' of the Returns.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The write phase opens a new connection, because the read connections were closed above.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' Snapshot isolation only works when the database allows it. If it does not, the
            ' failure goes to the Catch and returns the error message.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCompras")

            cmd.Connection = cnn
            cmd.Transaction = myTrans

            ' The whole accumulated batch (headers, tax rows and detail lines for every purchase)
            ' runs as one command, so all of it is committed or none of it is.
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()

            myTrans.Commit()


        Catch ex As Exception
            ' Rollback can fail by itself, for example on a closed connection. Both failure paths
            ' end in the same error message.
            Try
                ' Attempt to roll back the transaction
                myTrans.Rollback("IntegracionContableCompras")
            Catch ex2 As SqlException
                ' This catch block will handle any errors that may have occurred
                ' on the server that would cause the rollback to fail, such as
                ' a closed connection.
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Catch ex3 As Exception
            Finally

            End Try

            ' Reached after a successful rollback or after an ex3 failure, so the caller always
            ' sees a failure message once the batch has failed.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The write connection is closed on success and on every error return.
            ser.Cerrar(cnn)
        End Try

        ' Reached only after Commit has succeeded.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function


End Class
End Namespace
