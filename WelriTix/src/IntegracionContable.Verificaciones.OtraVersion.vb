Imports System.Data.SqlClient
Imports BD
Imports GarnoVio
Imports SentLibroCompra
Imports SentAuditoria
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Atributos"

#End Region

    ''' <summary>
    ''' Fills dt, after clearing it, with NUMERO/DESCRIPCION pairs for purchases that still lack an
    ''' account, using the class-level sucursal and condiciones fragments. For estado 0 or 5 it
    ''' lists each voucher type without CODPLANCUENTA once. For any other estado it lists every
    ''' purchase whose CODPLANCUENTADEBE is null.
    ''' </summary>
    Public Sub VerificaComprobantesCompras(ByVal codEmpresa As Long, _
                                     ByVal estado As Integer, _
                                    ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' sucursal is pasted right after S.NUMSUCURSAL, so it must hold an operator and a value
        ' such as '= 3' or 'BETWEEN 1 AND 4'; condiciones comes last and must be empty or start
        ' with AND.
        If estado = 0 Or estado = 5 Then
            sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
                    "FROM COMPRAS C, TIPOCOMPROBANTE TC, SUCURSAL S " & _
                    "WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                    "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                    "AND TC.CODPLANCUENTA IS NULL " & _
                    "AND C.ESTADO = " & estado & " AND S.NUMSUCURSAL " & sucursal & " " & _
                    "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Else
            sql = "SELECT C.NUMCOMPRA AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
                    "FROM COMPRAS C, TIPOCOMPROBANTE TC, SUCURSAL S " & _
                    "WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                    "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                    "AND C.CODPLANCUENTADEBE IS NULL " & _
                    "AND C.ESTADO = " & estado & " AND S.NUMSUCURSAL " & sucursal & " " & _
                    "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        End If

        Try
            da = New SqlDataAdapter(sql, cnn)
            ' Clearing before Fill keeps the columns and drops old rows, so dt holds only this
            ' result; if Fill throws, dt stays empty or partly filled and the exception is only
            ' shown.
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the distinct expense detail types without CODPLANCUENTA that are used by purchases in
    ''' the given estado, with the same sucursal and condiciones rules as
    ''' VerificaComprobantesCompras; dt is cleared first.
    ''' </summary>
    Public Sub VerificaTipoGastoCompras(ByVal codEmpresa As Long, _
                                     ByVal estado As Integer, _
                                    ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TG.NUMTIPOGASTODET) AS NUMERO, RTRIM(TG.DESTIPOGASTODET) AS DESCRIPCION " & _
                "FROM COMPRAS C, TIPOGASTODET TG, SUCURSAL S " & _
                "WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
                "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND TG.CODPLANCUENTA IS NULL " & _
                "AND C.ESTADO = " & estado & " AND S.NUMSUCURSAL " & sucursal & " " & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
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

    ''' <summary>
    ''' Lists, once each, the products without CUENTAMERCADERIA that appear in purchases whose
    ''' ESTADO is null; purchases with any numeric ESTADO are skipped. dt is cleared first.
    ''' </summary>
    Public Sub VerificaProductosCompras(ByVal codEmpresa As Long, _
                                    ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " & _
                "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P " & _
                "WHERE C.CODCOMPRA = CD.CODCOMPRA " & _
                "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
                "AND P.CUENTAMERCADERIA IS NULL " & _
                "AND C.ESTADO IS NULL AND S.NUMSUCURSAL " & sucursal & " " & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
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

    ''' <summary>
    ''' Lists clients without CODPLANCUENTA that have sales. estado is pasted between the branch
    ''' filter and the company filter with no space after it, so it must be empty or a fragment such
    ''' as 'AND V.ESTADO = 0 ' that ends in a space. dt is not cleared; rows append.
    ''' </summary>
    Public Sub VerificaClientes(ByVal codEmpresa As Long, _
                                    ByVal dt As DataTable, ByVal estado As String)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, " & _
                "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION " & _
                "FROM VENTAS V, SUCURSAL S, CLIENTES CL " & _
                "WHERE V.CODCLIENTE = CL.CODCLIENTE " & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND CL.CODPLANCUENTA IS NULL " & _
                "AND S.NUMSUCURSAL " & sucursal & " " & estado & _
                "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub
    ''' <summary>
    ''' Lists collection types used in COBRANZAS that have no account. The company filter applies to
    ''' the type table, and there is no sucursal fragment, so any branch filter has to come through
    ''' condiciones using SU or CO. Rows append to dt.
    ''' </summary>
    Public Sub VerificaTipoFormaCobro(ByVal codEmpresa As Long, _
                                     ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMFORCOBRO) AS NUMERO, RTRIM(TC.DESFORCOBRO) AS DESCRIPCION FROM TIPOFORMACOBRO TC, COBRANZAS CO, SUCURSAL SU " & _
                "WHERE TC.CODPLANCUENTA IS NULL " & _
                "AND TC.CODFORCOBRO = CO.CODFORCOBRO " & _
                "AND SU.CODSUCURSAL = CO.CODSUCURSAL " & _
                "AND TC.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

    ''' <summary>
    ''' Lists voucher types without an account used by sales in any ESTADO; dt is cleared first.
    ''' </summary>
    Public Sub VerificaComprobantesVentas(ByVal codEmpresa As Long, _
                                     ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
                "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC " & _
                "WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND TC.CODPLANCUENTA IS NULL " & _
                "AND S.NUMSUCURSAL " & sucursal & " " & _
                "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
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

    ''' <summary>
    ''' cuenta names the product column to test and sits directly before IS NULL, so 'P.CUENTAVENTA'
    ''' yields 'AND P.CUENTAVENTA IS NULL'. Only ESTADO 0 sales are checked, and dt is cleared
    ''' first.
    ''' </summary>
    Public Sub VerificaProductosVentas(ByVal codEmpresa As Long, _
                                       ByVal cuenta As String, _
                                       ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
                "WHERE V.CODVENTA = VD.CODVENTA " & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND VD.CODPRODUCTO = P.CODPRODUCTO AND " & cuenta & "  IS NULL " & _
                "AND V.ESTADO = 0 AND S.NUMSUCURSAL " & sucursal & " AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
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
    ''' <summary>
    ''' Lists bank accounts without CODPLANCUENTA that debits refer to, matched on both bank and
    ''' account number. No sucursal fragment is used; rows append to dt.
    ''' </summary>
    Public Sub VerificaCuentaBancaria(ByVal codEmpresa As Long, _
                                     ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
                "FROM DEBITOS D, CUENTABANCARIA CB WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & _
                "AND CB.CODPLANCUENTA IS NULL AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

    ''' <summary>
    ''' Same check as VerificaCuentaBancaria but over CREDITOS, so condiciones has to use the C or
    ''' CB aliases.
    ''' </summary>
    Public Sub VerificaCuentaBancariaCredito(ByVal codEmpresa As Long, _
                                    ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
                "FROM CREDITOS C, CUENTABANCARIA CB WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) " & _
                "AND CB.CODPLANCUENTA IS NULL AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub
    ''' <summary>
    ''' Lists debit types without an account that the company's debits use; condiciones may refer
    ''' only to D and TD. Rows append to dt.
    ''' </summary>
    Public Sub VerificaTipoDebito(ByVal codEmpresa As Long, ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TD.NUMTIPODEBITO) AS NUMERO, RTRIM(TD.DESTIPODEBITO) AS DESCRIPCION " & _
        "FROM DEBITOS D, TIPODEBITO TD " & _
        "WHERE D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
        "AND TD.CODPLANCUENTA IS NULL " & _
        "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

    ''' <summary>
    ''' Credit counterpart of VerificaTipoDebito over CREDITOS and TIPOCREDITO, so condiciones uses
    ''' C and TC; rows append to dt.
    ''' </summary>
    Public Sub VerificaTipoCredito(ByVal codEmpresa As Long, ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCREDITO) AS NUMERO, RTRIM(TC.DESTIPOCREDITO) AS DESCRIPCION " & _
        "FROM CREDITOS C, TIPOCREDITO TC " & _
        "WHERE C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
        "AND TC.CODPLANCUENTA IS NULL " & _
        "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

    ''' <summary>
    ''' Like VerificaProductosCompras but tests CUENTACOSTO: products without a cost account in
    ''' purchases with a null ESTADO; dt is cleared first.
    ''' </summary>
    Public Sub VerificaProductosCuentaCostoCompra(ByVal codEmpresa As Long, _
                                    ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " & _
                "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P " & _
                "WHERE C.CODCOMPRA = CD.CODCOMPRA " & _
                "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
                "AND P.CUENTACOSTO IS NULL " & _
                "AND C.ESTADO IS NULL AND S.NUMSUCURSAL " & sucursal & " " & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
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

    ''' <summary>
    ''' Lists products without CUENTACOSTO that appear in ESTADO 0 sales; dt is cleared first.
    ''' </summary>
    Public Sub VerificaProductosCuentaCostoVenta(ByVal codEmpresa As Long, _
                            ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " & _
                "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
                "WHERE V.CODVENTA = VD.CODVENTA " & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                "AND P.CUENTACOSTO IS NULL " & _
                "AND V.ESTADO = 0 AND S.NUMSUCURSAL " & sucursal & " " & _
                "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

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

    ''' <summary>
    ''' Lists products without CUENTACOSTO in returns. Returns get no state or sucursal filter here,
    ''' so only condiciones narrows them, through the D, DD, S or P aliases; dt is cleared first.
    ''' </summary>
    Public Sub VerificaProductosCuentaCostoDev(ByVal codEmpresa As Long, _
                        ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " & _
                "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & _
                "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                "AND P.CUENTACOSTO IS NULL " & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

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

    ''' <summary>
    ''' Same as VerificaProductosCuentaCostoDev but tests CUENTAMERCADERIA instead of CUENTACOSTO.
    ''' </summary>
    Public Sub VerificaProductosCuentaMercaderiaDev(ByVal codEmpresa As Long, _
                         ByVal dt As DataTable)

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, " & _
                "RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
                "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & _
                "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                "AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                "AND P.CUENTAMERCADERIA IS NULL " & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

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

    ''' <summary>
    ''' Reads the company's parameter rows through ConParametros.BuscarParametro and returns, as
    ''' text, the column named by parametro after upper-casing the name. Every row is read and the
    ''' last one wins; with no rows the result is Nothing.
    ''' </summary>
    Public Function CargarParametrosContables(ByVal codEmpresa As Long, ByVal parametro As String) As String

        Dim param As New ConParametros

        Try
            dr1 = param.BuscarParametro(codEmpresa)
            Try
                While dr1.Read
                    ' A DBNull value makes CStr throw InvalidCastException, which is swallowed and
                    ' leaves the value from an earlier row or Nothing. An unknown column name
                    ' throws a different exception, which reaches the outer Catch after the
                    ' Finally closes the reader.
                    CargarParametrosContables = CStr(dr1.Item(parametro.ToUpper))
                End While
            Catch ex As InvalidCastException
            Finally
                dr1.Close()
            End Try
        Catch exs As Exception
            MsgBox(exs.ToString)
        End Try

        Return CargarParametrosContables

    End Function

    ''' <summary>
    ''' Returns the latest FECHAPP among the company's products as dd/mm/yyyy text (CONVERT style
    ''' 103). MAX always yields one row; its value is NULL when the company has no dated products,
    ''' and that case, like any exception, returns Nothing.
    ''' </summary>
    Public Function FechaCostoPP(ByVal codEmpresa As Long) As String

        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""


        sql = "SELECT CONVERT(VARCHAR(10), MAX(P.FECHAPP), 103) AS FECHAPP " & _
                "FROM PRODUCTOS P WHERE P.CODEMPRESA = " & codEmpresa & ""
        Try

            ' Uses the class-level cmd, so that object must already exist; only its connection and
            ' text are set here.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr1 = cmd.ExecuteReader

            While dr1.Read
                ' Returning inside the Try still runs the Finally, so the connection is closed on
                ' this path too.
                If Not IsDBNull(dr1.Item("FECHAPP")) Then Return CStr(dr1.Item("FECHAPP"))
            End While

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try

    End Function


End Class
End Namespace
