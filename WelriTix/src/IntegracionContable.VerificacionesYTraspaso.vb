Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Atributos"
    ''' <summary>
    ''' Shared by the Verifica methods: each call replaces it with a new adapter bound to that
    ''' call's query and connection, so nothing in it is carried from one call to the next.
    ''' </summary>
    Dim da As SqlDataAdapter
#End Region

#Region "Propiedades Publicas"
#End Region

#Region "Methods Publicos"

    ''' <summary>
    ''' Verifica Que los proveedores que intervienen en un proceso contable tenga asociado una cuenta.
    ''' </summary>
    ''' <param name="codEmpresa">Codigo de la Empresa.</param>
    ''' <param name="dt">DataTable que se va Almacenar los Proveedores</param>
    ''' <remarks></remarks>
    Public Sub VerificaProveedores(ByVal codEmpresa As Long, ByVal dt As DataTable, ByVal tipo As Integer)
        ' The connection is opened before the Try, so a failure while opening it goes to the
        ' caller rather than to the message box below; only the query and the fill are covered by
        ' the Catch.
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' When tipo is 0, only purchases with ESTADO = 5 are checked. Any other value drops the
        ' status test, so suppliers on purchases in every state are listed.
        If tipo = 0 Then
            ' The text in sucursal follows the column name directly, so it must carry its own
            ' comparison (an operator and value, or a range). The text in condiciones is appended
            ' last and must start with its own AND. Every query in these methods returns the same
            ' NUMERO and DESCRIPCION columns, so one DataTable layout fits each of them.
            sql = "SELECT DISTINCT RTRIM(P.NUMPROVEEDOR) AS NUMERO, " _
            & "(RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS DESCRIPCION " & vbNewLine _
            & "FROM COMPRAS C, PROVEEDOR P, SUCURSAL S " & vbNewLine _
            & "WHERE C.CODPROVEEDOR = P.CODPROVEEDOR " & vbNewLine _
            & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
            & "AND P.CODPLANCUENTA IS NULL " & vbNewLine _
            & "AND C.ESTADO = 5 " & vbNewLine _
            & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
            & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Else
            sql = ""
            sql = "SELECT DISTINCT RTRIM(P.NUMPROVEEDOR) AS NUMERO, " _
                        & "(RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS DESCRIPCION " & vbNewLine _
                        & "FROM COMPRAS C, PROVEEDOR P, SUCURSAL S " & vbNewLine _
                        & "WHERE C.CODPROVEEDOR = P.CODPROVEEDOR " & vbNewLine _
                        & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                        & "AND P.CODPLANCUENTA IS NULL " & vbNewLine _
                        & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                        & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        End If


        ' DISTINCT removes duplicates only within this one query. This method does not clear dt
        ' first, so calling it twice on the same table lists each supplier twice.
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            ' The error is shown and then swallowed. dt keeps any rows loaded before the failure,
            ' so the caller cannot tell a failed check from one that found nothing.
            MsgBox(ex.ToString)

        Finally
            ' Runs on both success and failure, so the connection opened above is always handed
            ' back to ABD.
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaComprobantesCompras(ByVal codEmpresa As Long, ByVal estado As Integer, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Estado 0 or 5 lists each comprobante type that has no account of its own, once. Any
        ' other estado moves to a check on each purchase instead.
        If estado = 0 Or estado = 5 Then
            sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, " _
                        & "RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & vbNewLine _
                        & "FROM COMPRAS C, TIPOCOMPROBANTE TC, SUCURSAL S " & vbNewLine _
                        & "WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine _
                        & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                        & "AND TC.CODPLANCUENTA IS NULL " & vbNewLine _
                        & "AND C.ESTADO = " & estado & " " & vbNewLine _
                        & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                        & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Else
            ' There is no DISTINCT here and the test is on the purchase's own CODPLANCUENTADEBE.
            ' So, for example, estado 3 with three such purchases of one type gives three rows,
            ' each with its NUMCOMPRA.
            sql = "SELECT C.NUMCOMPRA AS NUMERO, " _
                        & "RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & vbNewLine _
                        & "FROM COMPRAS C, TIPOCOMPROBANTE TC, SUCURSAL S " & vbNewLine _
                        & "WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine _
                        & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                        & "AND C.CODPLANCUENTADEBE IS NULL " & vbNewLine _
                        & "AND C.ESTADO = " & estado & " " & vbNewLine _
                        & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                        & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        End If


        Try
            da = New SqlDataAdapter(sql, cnn)
            ' Clearing first leaves only this query's rows in dt while its columns are kept,
            ' unlike the methods that append.
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaTipoGastoCompras(ByVal codEmpresa As Long, ByVal estado As Integer, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' ESTADO is compared with =, so purchases whose ESTADO is NULL never match here, whatever
        ' estado is passed, because a comparison with NULL is never true in SQL.
        sql = "SELECT DISTINCT RTRIM(TG.NUMTIPOGASTODET) AS NUMERO, " _
                        & "RTRIM(TG.DESTIPOGASTODET) AS DESCRIPCION " & vbNewLine _
                        & "FROM COMPRAS C, TIPOGASTODET TG, SUCURSAL S " & vbNewLine _
                        & "WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & vbNewLine _
                        & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                        & "AND TG.CODPLANCUENTA IS NULL " & vbNewLine _
                        & "AND C.ESTADO = " & estado & " " & vbNewLine _
                        & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                        & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosCompras(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' This checks the merchandise account of the products on purchase lines, and only on
        ' purchases whose ESTADO IS NULL. That is the opposite of the ESTADO = 5 filter used in
        ' VerificaProveedores.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P " & vbNewLine _
                    & "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbNewLine _
                    & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND P.CUENTAMERCADERIA IS NULL " & vbNewLine _
                    & "AND C.ESTADO IS NULL " & vbNewLine _
                    & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                    & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaClientes(ByVal codEmpresa As Long, ByVal dt As DataTable, ByVal estado As String)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' estado is placed between the sucursal text and "AND" with no space added after it. It
        ' must either add nothing or open with its own connective and end with a space, or the SQL
        ' text runs together.
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, " _
                & "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION " & vbNewLine _
                & "FROM VENTAS V, SUCURSAL S, CLIENTES CL " & vbNewLine _
                & "WHERE V.CODCLIENTE = CL.CODCLIENTE " & vbNewLine _
                & "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                & "AND CL.CODPLANCUENTA IS NULL " & vbNewLine _
                & "AND S.NUMSUCURSAL " & sucursal & " " & estado _
                & "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            ' No clear before Fill, so rows add to whatever dt already holds.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaTipoFormaCobro(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' The company filter is on the collection type's CODEMPRESA, not on the collections. No
        ' sucursal text is applied, so the SU join narrows rows only through whatever condiciones
        ' adds.
        sql = "SELECT DISTINCT RTRIM(TC.NUMFORCOBRO) AS NUMERO, " _
                    & "RTRIM(TC.DESFORCOBRO) AS DESCRIPCION " & vbNewLine _
                    & "FROM TIPOFORMACOBRO TC, COBRANZAS CO, SUCURSAL SU " & vbNewLine _
                    & "WHERE TC.CODPLANCUENTA IS NULL " & vbNewLine _
                    & "AND TC.CODFORCOBRO = CO.CODFORCOBRO " & vbNewLine _
                    & "AND SU.CODSUCURSAL = CO.CODSUCURSAL " & vbNewLine _
                    & "AND TC.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaComprobantesVentas(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' This has no status filter: comprobante types used on sales in any state are checked.
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, " _
                & "RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & vbNewLine _
                & "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC " & vbNewLine _
                & "WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine _
                & "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                & "AND TC.CODPLANCUENTA IS NULL " & vbNewLine _
                & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                & "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosVentas(ByVal codEmpresa As Long, ByVal cuenta As String, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' cuenta is inserted as raw SQL before IS NULL, so the caller chooses which product
        ' account column is tested. It must be a column reachable through the aliases V, S, VD or
        ' P. Only sales with ESTADO = 0 are considered.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbNewLine _
                    & "WHERE V.CODVENTA = VD.CODVENTA " & vbNewLine _
                    & "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND " & cuenta & "  IS NULL " & vbNewLine _
                    & "AND V.ESTADO = 0 " & vbNewLine _
                    & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                    & "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaCuentaBancaria(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' The account is matched on bank and number together, so the same account number at two
        ' banks is treated as two accounts.
        sql = "SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & vbNewLine _
                & "FROM DEBITOS D, CUENTABANCARIA CB " & vbNewLine _
                & "WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & vbNewLine _
                & "AND CB.CODPLANCUENTA IS NULL " & vbNewLine _
                & "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaCuentaBancariaCredito(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' This is the same check as VerificaCuentaBancaria, driven by credits instead of debits.
        ' No branch table is joined, so condiciones may only refer to C and CB.
        sql = "SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & vbNewLine _
                & "FROM CREDITOS C, CUENTABANCARIA CB " & vbNewLine _
                & "WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) " & vbNewLine _
                & "AND CB.CODPLANCUENTA IS NULL " & vbNewLine _
                & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaTipoDebito(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' Only DEBITOS and TIPODEBITO are joined, so the sucursal text is not used here and
        ' condiciones may refer only to D and TD.
        sql = "SELECT DISTINCT RTRIM(TD.NUMTIPODEBITO) AS NUMERO, " _
                & "RTRIM(TD.DESTIPODEBITO) AS DESCRIPCION " & vbNewLine _
                & "FROM DEBITOS D, TIPODEBITO TD " & vbNewLine _
                & "WHERE D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine _
                & "AND TD.CODPLANCUENTA IS NULL " & vbNewLine _
                & "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaTipoCredito(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' Only CREDITOS and TIPOCREDITO are joined, so condiciones may refer only to C and TC.
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCREDITO) AS NUMERO, " _
                    & "RTRIM(TC.DESTIPOCREDITO) AS DESCRIPCION " & vbNewLine _
                    & "FROM CREDITOS C, TIPOCREDITO TC " & vbNewLine _
                    & "WHERE C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbNewLine _
                    & "AND TC.CODPLANCUENTA IS NULL " & vbNewLine _
                    & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosCuentaCostoCompra(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' This has the same purchase filter as VerificaProductosCompras (ESTADO IS NULL), but it
        ' tests the cost account instead of the merchandise account.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P " & vbNewLine _
                    & "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbNewLine _
                    & "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND P.CUENTACOSTO IS NULL " & vbNewLine _
                    & "AND C.ESTADO IS NULL " & vbNewLine _
                    & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                    & "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosCuentaCostoVenta(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' This uses the same sales filter as VerificaProductosVentas (ESTADO = 0), with the cost
        ' account column fixed.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbNewLine _
                    & "WHERE V.CODVENTA = VD.CODVENTA " & vbNewLine _
                    & "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND P.CUENTACOSTO IS NULL " & vbNewLine _
                    & "AND V.ESTADO = 0 " & vbNewLine _
                    & "AND S.NUMSUCURSAL " & sucursal & " " & vbNewLine _
                    & "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosCuentaCostoDev(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Returns are not filtered by status, and no sucursal text is applied; the SUCURSAL join
        ' only affects rows through condiciones.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & vbNewLine _
                    & "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine _
                    & "AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND P.CUENTACOSTO IS NULL " & vbNewLine _
                    & "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Sub VerificaProductosCuentaMercaderiaDev(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' This is the same returns query as VerificaProductosCuentaCostoDev, testing the
        ' merchandise account instead.
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " _
                    & "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & vbNewLine _
                    & "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & vbNewLine _
                    & "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbNewLine _
                    & "AND D.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine _
                    & "AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine _
                    & "AND P.CUENTAMERCADERIA IS NULL " & vbNewLine _
                    & "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    Public Function CargarParametrosContables(ByVal codEmpresa As Long, ByVal parametro As String) As String
        Dim par As New SentParametros.ConParametros
        Dim valorParametro As String
        Try
            ' dr1 is a shared reader field, so it must be closed here before another method reuses
            ' it.
            dr1 = par.BuscarParametro(codEmpresa)
            Try
                ' Every row returned for the company is read, and each one overwrites the value,
                ' so the last row wins.
                While dr1.Read
                    ' The parameter name is used as a column name, upper-cased. A missing column
                    ' throws a non-cast exception, which skips to the outer Catch after the reader
                    ' is closed. A NULL value cannot be cast to String; that InvalidCastException
                    ' is ignored and keeps the value from earlier rows, or Nothing.
                    valorParametro = dr1(parametro.ToUpper)
                End While
            Catch ex As InvalidCastException
            Finally
                ' Closes the reader even when the cast fails, before any outer error handling
                ' runs.
                dr1.Close()
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' Nothing is returned when there are no rows, when the only value is NULL, or after an
        ' error.
        Return valorParametro
    End Function

    Public Function FechaCostoPP(ByVal codEmpresa As Long) As String
        Dim fecha As String
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' MAX with no GROUP BY always gives exactly one row. Style 103 formats the latest FECHAPP
        ' of the company's products as dd/mm/yyyy, and gives NULL when no product has one.
        sql = "SELECT CONVERT(VARCHAR(10), MAX(P.FECHAPP), 103) AS FECHAPP " & vbNewLine _
            & "FROM PRODUCTOS P " & vbNewLine _
            & "WHERE P.CODEMPRESA = " & codEmpresa & "" _
            & ""
        Try
            ' The shared cmd is not created here, so it must already hold an instance, such as the
            ' one TraspasoContabilidad creates.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr1 = cmd.ExecuteReader
            While dr1.Read
                ' Only the single aggregate row matters, so the loop stops after it. fecha stays
                ' Nothing when MAX came back NULL.
                If Not IsDBNull(dr1("FECHAPP")) Then fecha = dr1("FECHAPP")
                Exit While
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
        Return fecha
    End Function

    Public Function TraspasoContabilidad(ByVal empCodigo As Long, _
                                       ByVal usuCodigo As Long, _
                                       ByVal FECHADESDE As String, _
                                       ByVal FECHAHASTA As String, _
                                       ByVal sucursaldesde As String, _
                                       ByVal sucursalhasta As String, _
                                       ByVal tipo As String) As String
        Try

            Dim FECHAD As Object
            Dim FECHAH As Object
            Dim sucursald As Object
            Dim sucursalh As Object
            ' A blank date is sent as NULL instead of an empty string, so the procedure receives
            ' no value for that bound.
            If FECHADESDE.Trim = "" Then
                FECHAD = DBNull.Value
            Else
                ' Times are added so the range covers whole days: the start bound begins at
                ' midnight and the end bound runs to 23:59:59 of its day, so movements late on the
                ' last day are included.
                FECHAD = FECHADESDE & " 00:00:00"
            End If
            If FECHAHASTA.Trim = "" Then
                FECHAH = DBNull.Value
            Else
                FECHAH = FECHAHASTA & " 23:59:59"
            End If


            ' Branch bounds are passed through as text; only blanks are turned into NULL.
            If sucursaldesde.Trim = "" Then
                sucursald = DBNull.Value
            Else
                sucursald = sucursaldesde
            End If
            If sucursalhasta.Trim = "" Then
                sucursalh = DBNull.Value
            Else
                sucursalh = sucursalhasta
            End If

            ' A new command each run keeps the AddWithValue calls below from adding parameters on
            ' top of ones left from an earlier run.
            cmd = New SqlCommand
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            'Begin a transaction
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionMovimientos")
            ' With a local transaction open on the connection, SqlClient runs a command on it only
            ' if the command is enlisted in that transaction.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            sql = ""

            ' One batch declares @RV, calls the procedure with positional arguments, and selects
            ' @RV back as MENSAJE. The argument order must match the procedure's parameter list.
            ' Company and user codes are inlined as numbers; the other values are sent as
            ' parameters.
            sql = "DECLARE @RV VARCHAR(500) " & vbNewLine _
            & "" & vbNewLine _
            & "EXEC [DBO].[P_GeneracionAsientosMovimientos] " & vbNewLine _
            & "     @FECHAD, " & vbNewLine _
            & "     @FECHAH, " & vbNewLine _
            & "     @SUCURSALD, " & vbNewLine _
            & "     @SUCURSALH, " & vbNewLine _
            & "     " & empCodigo & ", " & vbNewLine _
            & "     " & usuCodigo & ", " & vbNewLine _
            & "     @RV OUTPUT, " & vbNewLine _
            & "     @TIPO " & vbNewLine _
            & "" & vbNewLine _
            & "SELECT @RV AS MENSAJE "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHAD", FECHAD)
            cmd.Parameters.AddWithValue("@FECHAH", FECHAH)
            cmd.Parameters.AddWithValue("@SUCURSALD", sucursald)
            cmd.Parameters.AddWithValue("@SUCURSALH", sucursalh)
            cmd.Parameters.AddWithValue("@TIPO", tipo)
            ' The large timeout keeps a long generation run from being cut off at the 30-second
            ' default.
            cmd.CommandTimeout = 999999999
            Dim mensaje As String = ""
            Dim dr As SqlDataReader
            dr = cmd.ExecuteReader
            ' The procedure's reply is read from the single SELECT. A NULL reply leaves mensaje
            ' empty.
            If dr.Read = True Then
                If IsDBNull(dr("MENSAJE")) = False Then
                    mensaje = dr("MENSAJE").ToString
                End If
            End If
            ' The reader must be closed before Commit, because the connection cannot commit while
            ' a reader is still open on it.
            dr.Close()
            'Commit your transaction
            myTrans.Commit()
            ' The reply is built from the raw inputs, so a blank date appears empty in the text.
            Return "El proceso de integración del " & FECHADESDE & " hasta el " & FECHAHASTA & " ha culminado satisfactoriamente!"

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' After a commit or a finished transaction, Connection is Nothing, so this guard
                ' skips a rollback that would throw. Rollback uses the same name the transaction
                ' was started with.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    myTrans.Rollback("IntegracionMovimientos")
                End If
            Catch exRollback As SqlException
                MsgBox(exRollback.ToString)
            End Try
            ' Every failure returns this same text; the exception itself is only shown in the
            ' message box above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parámetros!"

        Finally
            ' The connection is closed whether the run committed or rolled back.
            If cnn IsNot Nothing Then ser.Cerrar(cnn)
        End Try
    End Function

#End Region


End Class
End Namespace
