Imports BD
Imports System.Data.SqlClient
Imports Funcion
Imports SentLibroCompra
Imports GarnoVio
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' These connection, reader, transaction and SQL fields are shared by every method of the
    ''' class, so one instance must run only one integration at a time.
    ''' </summary>
    Private ser As ABD
    Private cnn As SqlConnection
    Private cnn1 As SqlConnection
#If False Then ' Declarados con New en IntegracionContable.VariablesYObjetos.vb
    Private cmd As SqlCommand
    Private cmd1 As SqlCommand
#End If
    Private myTrans As SqlTransaction
    Private dr As SqlDataReader
    Private dr1 As SqlDataReader
    ''' <summary>
    ''' sql and sql1 hold the queries and also the batches of insert and update text that a method
    ''' builds up before running them in one transaction.
    ''' </summary>
    Private sql As String
    Private sql1 As String
#If False Then ' Declarados con New en IntegracionContable.VariablesYObjetos.vb
    Private sentFuncion As Funcion.Funcion
#End If
    ''' <summary>
    ''' These are inputs the caller sets before calling Compras. sucursal is raw SQL placed right
    ''' after S.NUMSUCURSAL, such as "= 3". condiciones is raw SQL placed just before GROUP BY, so
    ''' it must start with a connector and end with a space or line break.
    ''' </summary>
    Public sucursal, condiciones As String
    ''' <summary>
    ''' cenCosto and codTipoGastoDet act as defaults, but Compras overwrites them on each row, so
    ''' after a call they hold the last row's values. cuentaD and cuentaH are always taken from each
    ''' row.
    ''' </summary>
    Public cenCosto, cuentaD, cuentaH, codTipoGastoDet As Long
    Public comentarioD, comentarioH As String
    Public tipoIva As Long
    ''' <summary>
    ''' Compras rewrites these two texts in place into dot-decimal form, so they must be set again
    ''' before each call.
    ''' </summary>
    Public porcentajeIva, coheficienteIva As String
    ''' <summary>
    ''' These hold the per-row amounts as SQL literal text, after the same dot and comma rewrite
    ''' used for the rates.
    ''' </summary>
    Private importeExenta, importeGravada, importeIva, importeRetencion, importeBaseImponible, impuesto As String
    Private cotizacion1, cotizacion2 As String

    ''' <summary>
    ''' Starts from purchases not yet present in CONCOMPRAS. It builds one CONCOMPRAS row for each
    ''' purchase and merchandise account, carrying exempt, taxed, VAT and retention amounts, plus
    ''' one MAGICIVA row per VAT rate under it. The rows are gathered as text while reading on two
    ''' connections and written only afterwards, in one snapshot transaction.
    ''' </summary>
    Function Compras(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String
        Dim sentComprasVenta As New LibroCompra
        Dim seq2 As Long
        ' Grouping by purchase and by the product's CUENTAMERCADERIA gives one row per account
        ' used in a purchase. The subqueries split line totals into IVA = 0 (exempt) and IVA <> 0
        ' (taxed and its VAT), while the retention total is per purchase and repeats on each
        ' account row. Outside the subqueries PR is the provider, whose CODPLANCUENTA becomes the
        ' credit account. Sorting ends on C.CODCOMPRA, so rows of one purchase come out next to
        ' each other.
        sql = "SELECT MAX(C.CODCOMPRA) AS CODCOMPRA, MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
                "MAX(C.CODSUCURSAL) AS CODSUCURSAL, MAX(C.CODMONEDA) AS CODMONEDA, MAX(C.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
                "MAX(C.CODEMPRESA) AS CODEMPRESA, MAX(C.CODPROVEEDOR) AS CODPROVEEDOR, " & vbCrLf & _
                "MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPROBANTE, MAX(C.FECHACOMPRA) AS FECCOMPROBANTE, " & vbCrLf & _
                "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA) " & vbCrLf & _
                "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
                "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
                "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
                "AND COD.IVA = 0 " & vbCrLf & _
                "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
                "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " & vbCrLf & _
                "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA) " & vbCrLf & _
                "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
                "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
                "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
                "AND COD.IVA <> 0 " & vbCrLf & _
                "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
                "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " & vbCrLf & _
                "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEGRAVADA, " & vbCrLf & _
                "ISNULL((SELECT SUM(P.IMPMONEDACOMPRA) FROM PAGORETENFACTURA P " & vbCrLf & _
                "WHERE P.CODCOMPRA = C.CODCOMPRA GROUP BY P.CODCOMPRA), 0) AS IMPORTERETENCION, " & vbCrLf & _
                "ISNULL((SELECT SUM(COD.COSTOUNITARIO * COD.CANTIDADCOMPRA * COD.IVA / 100) " & vbCrLf & _
                "FROM COMPRAS CO, COMPRASDETALLE COD, PRODUCTOS PR " & vbCrLf & _
                "WHERE CO.CODCOMPRA = COD.CODCOMPRA " & vbCrLf & _
                "AND COD.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf & _
                "AND COD.IVA <> 0 " & vbCrLf & _
                "AND CO.CODCOMPRA = MAX(C.CODCOMPRA) " & vbCrLf & _
                "AND PR.CUENTAMERCADERIA = MAX(P.CUENTAMERCADERIA) " & vbCrLf & _
                "GROUP BY PR.CUENTAMERCADERIA), 0) AS IMPORTEIVA, " & vbCrLf & _
                "MAX(C.COTIZACION1) AS COTIZACION1, MAX(C.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
                "MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf & _
                "MAX(PR.CODPLANCUENTA) AS CUENTAHABER, " & vbCrLf & _
                "ISNULL(MAX(C.CODTIPOGASTODET), 0) AS CODTIPOGASTODET, " & vbCrLf & _
                "ISNULL(MAX(C.CODCENTRO), 0) AS CODCENTRO " & vbCrLf & _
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
                "AND (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) = 0 " & _
                condiciones & _
                "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA " & vbCrLf & _
                "ORDER BY FECCOMPROBANTE, CODCOMPROBANTE, C.CODCOMPRA "

        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir()
            ' seq is the next CONCOMPRAS key and seq2 the first NUMCOMPRA value from LibroCompra.
            ' Both rise by one per row.
            Dim seq As Long = sentFuncion.MaximoMas1("CODCONCOMPRA", "CONCOMPRAS", cnn)
            seq2 = sentComprasVenta.NuevaCompra(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            sql = ""
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            Dim buscaCodVenta As Long = 0
            Dim buscaNumComprobante As String = ""
            Dim cantComprobantes As Integer
            ' The caller's defaults are saved because cenCosto and codTipoGastoDet are overwritten
            ' per row. A row with 0 (the query turns NULL into 0) falls back to them.
            Dim cenCostoDefecto As Long = cenCosto
            Dim codTipoGastoDetDefecto As Long = codTipoGastoDet
            While dr.Read
                importeExenta = dr.Item("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr.Item("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                ' The taxable base equals the taxed amount, which is why importeGravada fills both
                ' IMPORTEGRABADA and IMPORTEBASEIMPO.
                importeBaseImponible = importeGravada
                importeIva = dr.Item("IMPORTEIVA")
                importeIva = importeIva.Replace(".", "")
                importeIva = importeIva.Replace(",", ".")
                importeRetencion = dr.Item("IMPORTERETENCION")
                importeRetencion = importeRetencion.Replace(".", "")
                importeRetencion = importeRetencion.Replace(",", ".")
                cotizacion1 = dr.Item("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr.Item("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                cuentaD = dr.Item("CUENTADEBE")
                If Not dr.Item("CODTIPOGASTODET") = 0 Then
                    codTipoGastoDet = dr.Item("CODTIPOGASTODET")
                Else
                    codTipoGastoDet = codTipoGastoDetDefecto
                End If
                If Not dr.Item("CODCENTRO") = 0 Then
                    cenCosto = dr.Item("CODCENTRO")
                Else
                    cenCosto = cenCostoDefecto
                End If
                ' A purchase that spans several accounts gets numbered receipts. With number
                ' "0005" on three rows, the first row keeps "0005" and sets the counter to 2. The
                ' second row appends an update renaming the first row (key seq - 1) to "0005/1"
                ' and takes "0005/2". The third row takes "0005/3". A single-account purchase
                ' keeps its plain number. This relies on the sort keeping a purchase's rows
                ' together.
                If buscaCodVenta = dr.Item("CODCOMPRA") Then
                    If cantComprobantes = 2 Then
                        buscaNumComprobante = dr.Item("NUMCOMPROBANTE") & "/" & 1
                        'actualiza el primer registro, asi le pone numero de comprobante acompañado de una barra diagonal y el numero 1
                        sql = sql & "UPDATE CONCOMPRAS SET NUMCOMPROBANTE = '" & Replace(buscaNumComprobante, "'", "''") & "' " & vbCrLf & _
                        "WHERE CODCONCOMPRA = " & seq - 1 & " " & vbCrLf
                    End If
                    'concatena al numero de comprobante una barra diagonal y un numero correlativo
                    buscaNumComprobante = dr.Item("NUMCOMPROBANTE") & "/" & cantComprobantes.ToString
                    cantComprobantes = cantComprobantes + 1
                Else
                    buscaCodVenta = dr.Item("CODCOMPRA")
                    buscaNumComprobante = dr.Item("NUMCOMPROBANTE")
                    cantComprobantes = 2
                End If
                ' CODASIENTO and CUENTAI are left NULL and ACCION is 0. Quotes in the comments and
                ' in the receipt number are doubled for the literals.
                sql = sql & "INSERT INTO CONCOMPRAS(CODCONCOMPRA, CODCOMPRA, NUMCOMPRA, CODCOMPROBANTE, CODSUCURSAL, " & vbCrLf & _
                "CODCENTRO, CODASIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, CODPROVEEDOR, " & vbCrLf & _
                "CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, COMENTARIOH, NUMCOMPROBANTE, " & vbCrLf & _
                "FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, " & vbCrLf & _
                "IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA,  IMPORTEBASEIMPO, " & vbCrLf & _
                "COTIZACION1, COTIZACION2, FECGRA, ACCION, CODTIPOGASTODET) " & vbCrLf & _
                "VALUES( " & seq & ", " & dr.Item("CODCOMPRA") & ", " & seq2 & ", " & dr.Item("CODCOMPROBANTE") & ", " & _
                dr.Item("CODSUCURSAL") & ", " & vbCrLf & _
                "" & cenCosto & ", NULL, " & dr.Item("CODMONEDA") & ", " & _
                codUsuario & ", " & codEmpresa & ", " & dr.Item("CODPROVEEDOR") & ", " & vbCrLf & _
                "" & cuentaH & ", " & cuentaD & ", NULL, '" & Replace(comentarioD, "'", "''") & "', '" & Replace(comentarioH, "'", "''") & "', '" & _
                Replace(buscaNumComprobante, "'", "''") & "', " & vbCrLf & _
                "'" & dr.Item("FECCOMPROBANTE") & "', " & tipoIva & ", " & importeExenta & ", " & vbCrLf & _
                "" & importeRetencion & ", " & importeGravada & ", " & importeIva & ", " & importeGravada & ", " & vbCrLf & _
                "" & cotizacion1 & ", " & cotizacion2 & ", GETDATE(), 0, " & codTipoGastoDet & ") " & vbCrLf
                sql1 = ""
                ' This groups the current purchase's taxed lines for this account by rate. Lines
                ' of 1000 at 10% and 500 at 5% give two MAGICIVA rows, (1000, 100) and (500, 25),
                ' both tied to this row's seq. Reusing importeIva for the base does not affect the
                ' CONCOMPRAS insert, whose text is already built.
                sql1 = "SELECT " & vbCrLf & _
                        "MAX(P.CODIVA) AS CODIVA, " & vbCrLf & _
                        "SUM(CD.COSTOUNITARIO * CD.CANTIDADCOMPRA) AS IMPORTE, " & vbCrLf & _
                        "SUM(CD.COSTOUNITARIO * CD.CANTIDADCOMPRA * CD.IVA / 100) AS IMPUESTO " & vbCrLf & _
                        "FROM COMPRAS C, COMPRASDETALLE CD, PRODUCTOS P " & vbCrLf & _
                        "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                        "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                        "AND CD.IVA <> 0 " & vbCrLf & _
                        "AND C.CODCOMPRA = " & buscaCodVenta & " " & vbCrLf & _
                        "AND P.CUENTAMERCADERIA = " & dr.Item("CUENTADEBE") & " " & vbCrLf & _
                        "GROUP BY C.CODCOMPRA, P.CUENTAMERCADERIA, CD.IVA "

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        importeIva = dr1.Item("IMPORTE")
                        importeIva = importeIva.Replace(".", "")
                        importeIva = importeIva.Replace(",", ".")
                        impuesto = dr1.Item("IMPUESTO")
                        impuesto = impuesto.Replace(".", "")
                        impuesto = impuesto.Replace(",", ".")

                        sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONCOMPRA, IMPUESTO) " & vbCrLf & _
                        "VALUES(" & dr1.Item("CODIVA") & ", " & importeIva & ", " & seq & ", " & vbCrLf & _
                        "" & impuesto & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    ' Leaving here writes nothing, because the batch has not run yet. The Finally
                    ' blocks close the reader and both connections.
                    Return ("Ha ocurrido un error al iniciar la integración. Verifique los parametros!")
                Finally
                    dr1.Close()
                End Try

                seq = seq + 1
                seq2 = seq2 + 1
            End While
            ' No rows read means the batch is empty and nothing is written.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ("Ha ocurrido un error al iniciar la integración. Verifique los parametros!")
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ' Clearing myTrans keeps a failure while opening the connection from rolling back a
            ' transaction left by an earlier call. All CONCOMPRAS inserts, receipt renames and
            ' MAGICIVA rows then commit together.
            myTrans = Nothing
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            Try
                If myTrans IsNot Nothing Then
                    myTrans.Rollback("IntegracionContableCompras")
                End If
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return ("Ha ocurrido un error al iniciar la integración. Verifique los parametros!")
                End If
            Finally

            End Try
            Return ("Ha ocurrido un error al iniciar la integración. Verifique los parametros!")
        Finally
            ser.Cerrar(cnn)
        End Try
        ' This line is reached only after Commit, because every failure path above returns
        ' earlier.
        Return ("El proceso de integración ha culminado satisfactoriamente!")
    End Function
End Class
End Namespace
