#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports BD
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros
Imports SentAuditoria.Auditoria
Imports SentFuncion
Imports SentFuncion.funcion
#End Region

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Integración Contable - Método para integrar los comprobantes de compra"

    ''' <summary>
    ''' Integrates each pending purchase priced with tax-inclusive gross costs. For each one it
    ''' queues a CONCOMPRAS header, MAGICIVA rows per IVA rate, and CONCOMPRASDETALLE lines: one
    ''' debit line per merchandise account plus a closing credit line. The whole batch then runs in
    ''' one transaction. Amounts are rounded to candecimalesimporte places, or to none when the
    ''' purchase's currency has zero decimals. The result is a status message, not an exception.
    ''' </summary>
    Function ComprasPrecioBruto(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer) As String
        ' Used only to obtain the starting NUMCOMPRA value. The query below groups by purchase
        ' alone, so each purchase gives one row. Tax is taken out of gross cost by dividing by the
        ' rate's COHEFICIENTE: gross 110 with coefficient 1.1 and IVA 10 gives base 100 and tax
        ' 10. Exempt lines keep their gross total. TIPOCOMPROBANTE is joined to supply the
        ' cash-payment account.
        Dim objLibroCompra As New LibroCompra

        ' Obtener los datos de la cabecera y detalles de la compra
        sql = "SELECT " & _
                "MAX(C.CODCOMPRA) AS CODCOMPRA, " & _
                "MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
                "MAX(C.CODSUCURSAL) AS CODSUCURSAL, " & _
                "MAX(C.CODMONEDA) AS CODMONEDA, " & _
                "MAX(C.CODUSUARIO) AS CODUSUARIO, " & _
                "MAX(C.CODEMPRESA) AS CODEMPRESA, " & _
                "MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " & _
                "MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, " & _
                "MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, " & _
                "MAX(C.MODALIDADPAGO) AS MODALIDADPAGO," & _
                "ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & _
                        "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA = 0 AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
                        "), 0) AS IMPORTEEXENTA, " & _
                "ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & _
                        "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & _
                        "), 0) AS IMPORTEGRAVADA, " & _
                "ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) " & _
                        "AS IMPORTERETENCION, " & _
                "ISNULL((SELECT SUM(((COD.COSTOBRUTO * COD.CANTIDADCOMPRA)  / I.COHEFICIENTE) * COD.IVA / 100) FROM COMPRAS CO, COMPRASDETALLE COD, " & _
                        "PRODUCTOS PR, IVA I " & _
                        "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODIVA = I.CODIVA AND COD.IVA <> 0 AND CO.CODCOMPRA " & _
                        "= MAX(C.CODCOMPRA)), 0) AS IMPORTEIVA, " & _
                "ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODIVA = I.CODIVA AND CO.CODCOMPRA = MAX(C.CODCOMPRA) AND COD.IVA <> 0 ), 0) AS IMPORTEBASEIMPONIBLE, " & _
                "MAX(C.COTIZACION1) AS COTIZACION1, " & _
                "MAX(C.COTIZACION2) AS COTIZACION2, " & _
                "MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & _
                "MAX(PR.CODPLANCUENTA) AS CUENTAHABERCREDITO, " & _
                "MAX(T.CODPLANCUENTA) AS CUENTAHABERCONTADO, " & _
                "ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " & _
                "ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO " & _
                "FROM " & _
                "COMPRAS C, " & _
                "SUCURSAL S, " & _
                "PROVEEDOR PR, " & _
                "COMPRASDETALLE CD, " & _
                "PRODUCTOS P, " & _
                "TIPOCOMPROBANTE T " & _
                "WHERE " & _
                "C.CODPROVEEDOR = PR.CODPROVEEDOR AND " & _
                "C.CODSUCURSAL = S.CODSUCURSAL AND " & _
                "C.CODCOMPRA = CD.CODCOMPRA AND " & _
                "CD.CODPRODUCTO = P.CODPRODUCTO AND " & _
                "C.ESTADO IS NULL AND " & _
                "C.CODEMPRESA = " & codEmpresa & " AND " & _
                "S.NUMSUCURSAL " & sucursal & " AND " & _
                "P.CUENTAMERCADERIA IS NOT NULL AND " & _
                "PR.CODPLANCUENTA IS NOT NULL AND " & _
                "C.CODCOMPROBANTE = T.CODCOMPROBANTE AND " & _
                "(SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " &
                condiciones & _
                "GROUP BY C.CODCOMPRA ORDER BY FECCOMPROBANTE, CODCOMPROBANTE "

        ' Running keys for the new CONCOMPRAS row and its NUMCOMPRA; both start from values read
        ' before the loop and rise by 1 per purchase.
        Dim nuevoCodConCompra As Long, nuevoCodLibroCompra As Long
        ' Decimal places used for rounding the amounts of the purchase being processed.
        Dim CandecimalesMostrar As Integer

        Try
            ' Abrimos la conexion para traer los datos de compra
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New ABD
            cnn1 = New SqlConnection
            ' cnn1 serves the two per-purchase detail queries while dr keeps cnn occupied with the
            ' main result.
            cnn1 = ser.Abrir

            ' Adquirir el nuevo codigo de la tabla CONCOMPRAS
            nuevoCodConCompra = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            ' Starting NUMCOMPRA value, incremented together with nuevoCodConCompra at the end of
            ' each iteration.
            nuevoCodLibroCompra = objLibroCompra.NuevaCompra(codEmpresa)
            ' Ejecutar el comando sql
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            ' From here on sql accumulates the write batch, and it stays empty if the main query
            ' returns no rows.
            sql = ""
            ' Converts the culture-formatted value into a SQL literal, e.g. "1.234,56" becomes
            ' "1234.56".
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            Dim codCompra As Long = 0, numComprobante As String = ""
            ' Defaults are kept before the loop because cenCosto and codTipoGastoDet are
            ' overwritten per purchase; without them a purchase's own values would carry into the
            ' next one whose fields are 0.
            Dim codTipoGastoDetBase = codTipoGastoDet, cenCostoBase = cenCosto
            While dr.Read() ' Se ubica en el primer registro
                ' Obtenemos la cantidad de decimales para mostrar
                If sentFuncion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dr("CODMONEDA"), codEmpresa) = 0 Then
                    ' A currency whose DECIMALES value is 0 gets whole-number amounts; any other
                    ' currency uses the caller's candecimalesimporte.
                    CandecimalesMostrar = 0
                Else
                    CandecimalesMostrar = candecimalesimporte
                End If

                Dim importeExentaDecimal As Decimal
                Dim importeGravadaDecimal As Decimal
                Dim importeIvaDecimal As Decimal
                Dim importeBaseImponibleDecimal As Decimal

                ' Rounds to the chosen places, e.g. 12.3456 with 2 places gives 12.35.
                importeExentaDecimal = Round(dr("IMPORTEEXENTA"), CandecimalesMostrar)
                importeGravadaDecimal = Round(dr("IMPORTEGRAVADA"), CandecimalesMostrar)
                importeIvaDecimal = Round(dr("IMPORTEIVA"), CandecimalesMostrar)
                importeBaseImponibleDecimal = Round(dr("IMPORTEBASEIMPONIBLE"), CandecimalesMostrar)

                ' Assigning a Decimal to a String uses the current culture, and the swap then
                ' turns it into a SQL literal, e.g. "1234,5" becomes "1234.5".
                importeExenta = importeExentaDecimal
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = importeGravadaDecimal
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                importeIva = importeIvaDecimal
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                ' The base amount is the taxed total reduced by COHEFICIENTE, so unlike
                ' importeGravada it excludes the tax.
                importeBaseImponible = importeBaseImponibleDecimal
                importeBaseImponible = importeBaseImponible.Replace(".", "")
                importeBaseImponible = importeBaseImponible.Replace(",", ".")

                Dim importeTotal As Decimal
                ' These copies keep the purchase-wide taxed and exempt totals for the closing
                ' credit line, because importeGravadaDecimal and importeExentaDecimal are
                ' overwritten in the detail loops below; importeIvaAux holds the taxed subtotal,
                ' not tax.
                Dim importeIvaAux As Decimal = importeGravadaDecimal
                Dim importeExentaAux As Decimal = importeExentaDecimal
                importeTotal = importeGravadaDecimal + importeExentaDecimal

                ' Retention and exchange rates are not rounded, only converted to SQL literals.
                importeRetencion = dr("IMPORTERETENCION")
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")

                cotizacion1 = dr("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                ' A zero produced by ISNULL means the purchase has no value of its own, so the
                ' default saved before the loop applies.
                If Not dr("CODTIPOGASTODET") = 0 Then codTipoGastoDet = dr("CODTIPOGASTODET") Else codTipoGastoDet = codTipoGastoDetBase
                If Not dr("CODCENTRO") = 0 Then cenCosto = dr("CODCENTRO") Else cenCosto = cenCostoBase

                numComprobante = dr("NUMCOMPROBANTE")
                ' codCompra keys both detail queries below. The header queued next leaves CUENTAH,
                ' CUENTAD and CUENTAI NULL, since the accounts go into CONCOMPRASDETALLE. It
                ' refers to @comentarioD and @comentarioH, which are bound only when the batch
                ' executes.
                codCompra = dr("CODCOMPRA")
                ' Insertar la cabecera en la tabla CONCOMPRAS
                sql += "INSERT INTO CONCOMPRAS(" &
                                                "CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, CODCENTRO, CODASIENTO, " &
                                                "CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, " &
                                                "NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, " &
                                                " IMPORTEBASEIMPO, " &
                                                "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET" &
                                              ") VALUES( " &
                                                nuevoCodConCompra & ", " &          ' codConCompra
                                                    "" & dr("CODCOMPRA") & ", " &       ' codCompra
                                                    "" & nuevoCodLibroCompra & ", " &   ' nuevoCodLibroCompra 
                                                    "" & dr("CODCOMPROBANTE") & ", " &  ' codComprobante
                                                    "" & dr("CODSUCURSAL") & ", " &     ' codSucursal
                                                    "" & "" & cenCosto & ", " &      ' Centro de costo de la compra
                                                    "NULL, " &                          ' codAsiento
                                                    "" & dr("CODMONEDA") & ", " &       ' codMoneda
                                                    "" & codUsuario & ", " &            ' codUsuario
                                                    "" & codEmpresa & ", " &            ' codEmpresa
                                                    "" & dr("CODPROVEEDOR") & ", " &    ' codProveedor
                                                    " NULL, NULL, NULL, @comentarioD, @comentarioH, '" &
                                                    "" & numComprobante.Replace("'", "''") & "', " &      ' numComprobante
                                                    "'" & dr("FECCOMPROBANTE") & "', " & ' fecComprobante
                                                    "" & tipoIva & ", " &               ' tipoIva
                                                    "" & importeExenta & ", " &         ' importeExenta
                                                    "" & "" & importeRetencion & ", " &   ' importeRetencion
                                                    "" & importeGravada & ", " &        ' importeGravada
                                                    "" & importeIva & ", " &            ' importeIva
                                                    "" & importeBaseImponible & ", " &  ' importeBaseImponible
                                                    "" & "" & cotizacion1 & ", " &      ' Cotizacion 1
                                                    "" & cotizacion2 & ", " &           ' Cotizacion 2
                                                "GETDATE(), 0, " & codTipoGastoDet & ") " & vbCrLf

                ' The rate query groups by purchase and IVA percentage across all accounts.
                ' IMPORTE is the gross total including tax, while IMPUESTO is the tax taken out of
                ' it: gross 110 at coefficient 1.1 and rate 10 gives IMPORTE 110 and IMPUESTO 10.
                sql1 = ""

                ' Obtener los importes por IVA de la compra para archivarlos en la tabla MAGICIVA
                sql1 = "SELECT MAX(P.CODIVA) AS CODIVA, SUM(CD.COSTOBRUTO * CD.CANTIDADCOMPRA) AS IMPORTE, " &
                    "SUM(((CD.COSTOBRUTO * CD.CANTIDADCOMPRA) / I.COHEFICIENTE) * CD.IVA / 100) AS IMPUESTO FROM COMPRAS C, COMPRASDETALLE CD, " &
                    "PRODUCTOS P, IVA I WHERE C.CODCOMPRA = CD.CODCOMPRA AND CD.CODPRODUCTO = P.CODPRODUCTO AND CD.IVA <> 0 AND C.CODCOMPRA = " & codCompra &
                    " AND P.CODIVA = I.CODIVA " &
                    "GROUP BY C.CODCOMPRA, CD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    ' Opened on cnn1 while dr stays open on cnn.
                    dr1 = cmd1.ExecuteReader()
                    While dr1.Read ' Se ubica en el primer registro
                        ' Guardamos el monto en forma temporal
                        importeGravadaDecimal = Round(dr1("IMPORTE"), CandecimalesMostrar)
                        importeIvaDecimal = Round(dr1("IMPUESTO"), CandecimalesMostrar)

                        ' Here importeIva holds the gross amount of this rate, and impuesto holds
                        ' its tax.
                        importeIva = importeGravadaDecimal
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")
                        impuesto = importeIvaDecimal
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        ' Each rate row points at nuevoCodConCompra, linking it to the header
                        ' queued above.
                        sql += "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " &
                               "VALUES(" & dr1("CODIVA") & ", " & importeIva & ", " & nuevoCodConCompra & ", " & "" & impuesto & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    ' Rethrowing sends control to the outer Catch, which returns the error message
                    ' before any statement has been executed.
                    Throw
                Finally
                    ' Closing dr1 lets cmd1 open the next reader on cnn1.
                    If dr1 IsNot Nothing Then dr1.Close()
                End Try

                ' Line counter for CONCOMPRASDETALLE; debit lines take 1 to n in query order, and
                ' the credit line takes n + 1.
                Dim numLinea As Integer = 0
                sql1 = ""
                ' Per-account split of the same purchase, repeating the main query's filters so it
                ' matches the purchase selected there. Exempt lines keep their gross cost, while
                ' taxed lines are reduced to their net base through COHEFICIENTE.
                sql1 = "SELECT MAX(P.CUENTAMERCADERIA) AS CUENTAMERCADERIA, ISNULL((SELECT SUM(COD.COSTOBRUTO * COD.CANTIDADCOMPRA) FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " &
                "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA = 0 AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " &
                "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEEXENTA, " &
                "ISNULL((SELECT SUM((COD.COSTOBRUTO * COD.CANTIDADCOMPRA) / I.COHEFICIENTE) FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR, IVA I " &
                "WHERE CO.CODCOMPRA = COD.CODCOMPRA AND COD.CODPRODUCTO = PR.CODPRODUCTO AND COD.IVA <> 0 AND PR.CODIVA = I.CODIVA AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " &
                "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) ), 0) AS IMPORTEGRAVADA " &
                "FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR, COMPRASDETALLE CD, PRODUCTOS P WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR AND C.CODSUCURSAL = S.CODSUCURSAL " &
                "AND C.CODCOMPRA = CD.CODCOMPRA AND CD.CODPRODUCTO = P.CODPRODUCTO AND C.ESTADO IS NULL AND C.CODEMPRESA = " & codEmpresa & " AND S.NUMSUCURSAL " & sucursal & " " &
                "AND P.CUENTAMERCADERIA IS NOT NULL AND PR.CODPLANCUENTA IS NOT NULL AND C.CODCOMPRA = " & codCompra & " AND " &
                "(SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones &
                "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader()
                    While dr1.Read ' Se ubica en el primer registro
                        numLinea = numLinea + 1

                        ' Guardamos el monto en forma temporal
                        importeExentaDecimal = Round(dr1("IMPORTEEXENTA"), CandecimalesMostrar)
                        importeGravadaDecimal = Round(dr1("IMPORTEGRAVADA"), CandecimalesMostrar)

                        ' Adecuamos los decimales para poder archivar en la tabla detalles
                        importeExenta = importeExentaDecimal
                        importeExenta = importeExenta.Replace(".", "")
                        importeExenta = importeExenta.Replace(",", ".")
                        ' Debit lines are queued with tipomovimiento 0 and the account's exempt
                        ' and net taxed amounts; the closing credit line uses 1.
                        importeGravada = importeGravadaDecimal
                        importeGravada = importeGravada.Replace(".", "")
                        importeGravada = importeGravada.Replace(",", ".")

                        ' Ejecutar insert en la tabla detalles
                        sql += "INSERT INTO CONCOMPRASDETALLE  " &
                        "( codconcompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario)  " &
                               "VALUES ( " & nuevoCodConCompra & ", " & numLinea & ", " &
                               "" & dr1("CUENTAMERCADERIA") & ", " &
                               "" & importeExenta & " , " &
                               "" & importeGravada & " , " &
                               "0 , " &
                               "@comentarioH " &
                               ")" & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Throw
                Finally
                    ' Closing dr1 frees cnn1 for the next purchase's queries.
                    If dr1 IsNot Nothing Then dr1.Close()
                End Try

                ' The credit line takes the next number, e.g. 3 after two debit lines. It carries
                ' the purchase-wide exempt and taxed totals from the Aux copies, converted with
                ' the same dot/comma swap.
                numLinea = numLinea + 1

                ' Obtener la cuenta del haber segun la modalidad de pago
                Dim auxCodPlanCuenta As Long
                ' MODALIDADPAGO 0 credits the voucher type's account (CUENTAHABERCONTADO); any
                ' other value credits the provider's account (CUENTAHABERCREDITO).
                If dr("MODALIDADPAGO") = 0 Then
                    auxCodPlanCuenta = dr("CUENTAHABERCONTADO")
                Else
                    auxCodPlanCuenta = dr("CUENTAHABERCREDITO")
                End If

                ' Ejecutar insert en la tabla detalles
                sql += "INSERT INTO CONCOMPRASDETALLE  " &
                "( codConCompra, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario)  " &
                       "VALUES ( " & nuevoCodConCompra & ", " & numLinea & ", " &
                       "" & auxCodPlanCuenta & ", " &
                       "" & importeExentaAux.ToString().Replace(".", "").Replace(",", ".") & " , " &
                       "" & importeIvaAux.ToString().Replace(".", "").Replace(",", ".") & " , " &
                       "1 , " &
                       "@comentarioH " &
                       ")" & vbCrLf

                ' Incrementamos el codConCompra en 1
                nuevoCodConCompra = nuevoCodConCompra + 1
                ' Incrementamos el nuevo numero de libro compra
                nuevoCodLibroCompra = nuevoCodLibroCompra + 1
            End While

            ' Verificamos si no existen registros
            If sql = "" Then
                ' An empty batch means the main query returned no rows, so there is nothing to
                ' write.
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both read connections are closed before the write phase opens a new one.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Cleared so the rollback below can tell whether this phase actually started a
        ' transaction.
        myTrans = Nothing
        Try

            'Iniciamos la transaccion global
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' All queued statements run in this one transaction, so the headers, rate rows and
            ' detail lines are written together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' Clearing first keeps parameters left on cmd from earlier use from clashing with the
            ' two added here.
            cmd.Parameters.Clear()
            ' Nothing is replaced by an empty string so every reference to these parameters in the
            ' batch has a value.
            cmd.Parameters.AddWithValue("@comentarioD", If(comentarioD, String.Empty))
            cmd.Parameters.AddWithValue("@comentarioH", If(comentarioH, String.Empty))
            ' One execution runs every queued INSERT, and the same two values fill every
            ' occurrence of @comentarioD and @comentarioH.
            cmd.ExecuteNonQuery()
            ' Cleared so later uses of cmd start without these parameters.
            cmd.Parameters.Clear()

            myTrans.Commit()
        Catch ex As Exception
            Try
                ' Rolls back by the transaction's name, and only if one was started.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableCompras")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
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
#End Region

End Class
End Namespace
