Imports BD
Imports System.Data.SqlClient
Public Class VerificaCuentasContables
    ''' <summary>
    ''' All fields are shared by every method, and ser, cnn, da, dt and sql are reassigned at the
    ''' start of each call, so one instance must not run two methods at once. Each returned
    ''' DataTable is a new object, which later calls do not touch.
    ''' </summary>
    Dim ser As BD.ABD
    Dim sentFuncion As New Funcion.Funcion
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Created once with the instance and reused by Modulos, which sets its connection and text on
    ''' every call.
    ''' </summary>
    Dim cmd As New SqlCommand
    Dim myTrans As SqlTransaction
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim dt As DataTable
    Dim sql As String

    ''' <summary>
    ''' Lists the trimmed description and code of the company's modules that appear in MOVIASIENTO
    ''' for that company. The result is a DataSet, unlike the DataTable returned by the checks
    ''' below.
    ''' </summary>
    Public Function Modulos(ByVal codempresa As Long, ByVal Condicion As String) As DataSet
        Dim ds As New DataSet
        ' The field is declared without an instance, so each method creates its own ABD before
        ' calling Abrir.
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter

        sql = ""
        ' Inside the subquery the aliases M and S are redefined as MOVIASIENTO and SISTEMAS.
        ' Condicion is appended there, after the subquery's company test, so it must be empty or
        ' start with AND and refers to those tables. For example, ' AND M.CODSISTEMAS = 4' filters
        ' movements, not modules. The last company test uses the outer M, MODULOS.
        sql = " SELECT RTRIM(M.DESMODULO) AS DESMODULO, M.CODMODULO AS CODMODULO " _
            & " FROM MODULOS M " _
            & " INNER JOIN SISTEMAS S ON M.CODSISTEMAS = S.CODSISTEMAS " _
            & " WHERE M.CODMODULO IN (SELECT DISTINCT(M.CODMODULO) FROM MOVIASIENTO M INNER JOIN SISTEMAS S ON M.CODSISTEMAS = S.CODSISTEMAS " _
            & " WHERE M.CODEMPRESA = " & codempresa & " " _
            & Condicion _
            & ") " _
            & " AND M.CODEMPRESA =  " & codempresa & " "
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The adapter wraps the shared cmd, so the connection and text have to be set on it
            ' first, as the two lines above do.
            da = New SqlDataAdapter(cmd)
            da.Fill(ds)
        Catch ex As Exception
            ' Failures are rethrown after the Finally hands the connection to Cerrar, so callers
            ' see the exception rather than an empty DataSet.
            Throw

        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns one row per distinct client number and 'APELLIDO NOMBRE' among the company's sales
    ''' whose client has no CODPLANCUENTA. Every DataTable returned in this class has the same two
    ''' columns, NUMERO and DESCRIPCION, so one display can show any of them.
    ''' </summary>
    Public Function VerificaClientes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' condiciones follows V.CODEMPRESA = n and a space, so it must be empty or start with AND,
        ' and it may use the aliases V, S and CL. For example, company 2 with ' AND S.CODSUCURSAL
        ' = 5' ends the WHERE with V.CODEMPRESA = 2 AND S.CODSUCURSAL = 5.
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, CLIENTES CL WHERE V.CODCLIENTE = CL.CODCLIENTE AND V.CODSUCURSAL = S.CODSUCURSAL AND CL.CODPLANCUENTA IS NULL AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            ' Fill uses the connection Abrir already opened and creates the NUMERO and DESCRIPCION
            ' columns in the empty table.
            da.Fill(dt)
        Catch ex As Exception
            ' Here failures are rethrown after the Finally hands the connection to Cerrar.
            Throw

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types of sales with ESTADO other than 5 whose type has no CODPLANCUENTA.
    ''' VerificaComprobantesVentasClientes covers ESTADO = 5, so together the two cover every sale
    ''' with a non-NULL ESTADO.
    ''' </summary>
    Public Function VerificaComprobantesVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE AND V.CODSUCURSAL = S.CODSUCURSAL AND TC.CODPLANCUENTA IS NULL AND V.ESTADO <> 5 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            ' An exception from Fill is absorbed by the empty Catch, so the returned table can be
            ' empty because of an error as well as because nothing lacks an account.
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same query as VerificaComprobantesVentas with ESTADO = 5 instead of &lt;&gt; 5.
    ''' Errors are absorbed in the same way.
    ''' </summary>
    Public Function VerificaComprobantesVentasClientes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE AND V.CODSUCURSAL = S.CODSUCURSAL AND TC.CODPLANCUENTA IS NULL AND V.ESTADO = 5 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products sold in sales with ESTADO = 0 whose CUENTAVENTA is NULL. NUMERO is the
    ''' barcode here, and errors are rethrown.
    ''' </summary>
    Public Function VerificaProductosVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P WHERE V.CODVENTA = VD.CODVENTA AND V.CODSUCURSAL = S.CODSUCURSAL AND VD.CODPRODUCTO = P.CODPRODUCTO AND P.CUENTAVENTA  IS NULL AND V.ESTADO = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            ' This query's errors are rethrown, while VerificaCuentaMercaderiaProductosVentas,
            ' built the same way, absorbs them.
            Throw

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the raw-material products consumed by the company's production orders whose
    ''' CUENTAMERCADERIA is NULL. The company test is on the order, and condiciones may use OPM, OP,
    ''' S and P.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosOrdenProduccion(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " _
            & " FROM ORDENPRODUCCIONMATERIAPRIMA OPM " _
            & " INNER JOIN ORDENPRODUCCION OP ON OPM.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " _
            & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " _
            & " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " _
            & " WHERE  OP.CODEMPRESA =  " & codEmpresa & "  AND P.CUENTAMERCADERIA IS NULL " _
             & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products in the company's transfers that have no CUENTAMERCADERIA. SUCURSAL is
    ''' joined twice, as S for the origin and SD for the destination, so condiciones can filter
    ''' either branch. The inner joins leave out any transfer whose destination is not in SUCURSAL.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosTrasferencias(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " _
            & " FROM TRANSFERENCIASDETALLE TD " _
            & " INNER JOIN TRANFERENCIA TR ON TD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " _
            & " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " _
            & " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " _
            & " INNER JOIN PRODUCTOS P ON TD.CODPRODUCTO = P.CODPRODUCTO " _
            & " WHERE  TR.CODEMPRESA =  " & codEmpresa & "  AND P.CUENTAMERCADERIA IS NULL " _
             & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products entered through PRODUCCIONMATADEROINGRESO for the company's production
    ''' runs whose CUENTAMERCADERIA is NULL. condiciones may use MI, M, S and P.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosProduccionMatadero(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " _
            & " FROM PRODUCCIONMATADEROINGRESO MI " _
            & " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " _
            & " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " _
            & " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " _
            & " WHERE  M.CODEMPRESA =  " & codEmpresa & "  AND P.CUENTAMERCADERIA IS NULL " _
             & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products in the company's adjustment details whose CUENTAMERCADERIA is NULL. The
    ''' company test is on AJ.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " _
            & " FROM AJUSTEDETALLE AJD " _
            & " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " _
            & " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " _
            & " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " _
            & " WHERE  AJ.CODEMPRESA =  " & codEmpresa & "  AND P.CUENTAMERCADERIA IS NULL " _
             & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types used by the company's adjustments that have no CODPLANCUENTA,
    ''' limited to types whose TIPOAJUSTE is 0.
    ''' </summary>
    Public Function VerificaComprobantesAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION FROM AJUSTE AJ, SUCURSAL S, TIPOCOMPROBANTE TC WHERE AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE AND AJ.CODSUCURSAL = S.CODSUCURSAL AND TC.CODPLANCUENTA IS NULL AND TC.TIPOAJUSTE = 0 AND AJ.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the suppliers with no CODPLANCUENTA among the company's purchases whose ESTADO is
    ''' NULL. VerificaProveedoresCompras is the same check without the ESTADO condition, so for the
    ''' same arguments its rows include these.
    ''' </summary>
    Public Function VerificaProveedoresCompraStock(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS DESCRIPCION " _
         & " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR " _
         & " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " _
         & " AND C.CODSUCURSAL = S.CODSUCURSAL " _
         & " AND PR.CODPLANCUENTA IS NULL " _
         & " AND C.ESTADO IS NULL " _
         & " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the suppliers with no CODPLANCUENTA across all of the company's purchases, whatever
    ''' their ESTADO.
    ''' </summary>
    Public Function VerificaProveedoresCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS DESCRIPCION " _
         & " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR " _
         & " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " _
         & " AND C.CODSUCURSAL = S.CODSUCURSAL " _
         & " AND PR.CODPLANCUENTA IS NULL " _
         & " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the expense-detail types referenced by the company's purchases whose CODPLANCUENTA is
    ''' NULL. condiciones may use C, S and TG.
    ''' </summary>
    Public Function VerificaTipoGastoCompra(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TG.NUMTIPOGASTODET) AS NUMERO, RTRIM(TG.DESTIPOGASTODET) AS DESCRIPCION" _
            & " FROM COMPRAS C, SUCURSAL S, TIPOGASTODET TG" _
            & " WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET" _
            & " AND C.CODSUCURSAL = S.CODSUCURSAL" _
            & " AND TG.CODPLANCUENTA IS NULL" _
            & " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types of the company's purchases that lack CODPLANCUENTA, with no ESTADO
    ''' condition.
    ''' </summary>
    Public Function VerificaComprobantesCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION" _
        & " FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC" _
        & " WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE" _
        & " AND C.CODSUCURSAL = S.CODSUCURSAL" _
        & " AND TC.CODPLANCUENTA IS NULL" _
        & " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products in purchase details whose CUENTAMERCADERIA is NULL, only for purchases
    ''' with ESTADO NULL, the same purchase filter used by VerificaProveedoresCompraStock.
    ''' </summary>
    Public Function VerificaProductosCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION" _
            & " FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P" _
            & " WHERE C.CODCOMPRA = CD.CODCOMPRA" _
            & " AND C.CODSUCURSAL = S.CODSUCURSAL" _
            & " AND CD.CODPRODUCTO = P.CODPRODUCTO" _
            & " AND P.CUENTAMERCADERIA  IS NULL AND C.ESTADO IS NULL" _
            & " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the payment types used in the COMPRASFORMAPAGO rows of the company's purchases whose
    ''' CODPLANCUENTA is NULL. A purchase with several payment rows contributes each type, and
    ''' DISTINCT removes the repeats.
    ''' </summary>
    Public Function VerificaFormaPagoCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " _
            & " FROM COMPRAS C " _
            & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
            & " INNER JOIN COMPRASFORMAPAGO CP ON C.CODCOMPRA = CP.CODCOMPRA " _
            & " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = CP.CODTIPOPAGO " _
            & " WHERE TP.CODPLANCUENTA  IS NULL  AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the clients of the company's COBRANZAS rows that lack CODPLANCUENTA. The branch alias
    ''' here is SU, not S, which matters when writing condiciones.
    ''' </summary>
    Public Function VerificaClientesCobranza(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION FROM COBRANZAS CO, SUCURSAL SU, CLIENTES CL WHERE CO.CODCLIENTE = CL.CODCLIENTE AND CO.CODSUCURSAL = SU.CODSUCURSAL AND CL.CODPLANCUENTA IS NULL AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the collection forms used by the company's COBRANZAS rows whose TIPOFORMACOBRO has no
    ''' CODPLANCUENTA. The branch alias is SU.
    ''' </summary>
    Public Function VerificaFormaDeCobro(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(FC.NUMFORCOBRO) AS NUMERO, (RTRIM(FC.DESFORCOBRO)) AS DESCRIPCION FROM COBRANZAS CO, SUCURSAL SU, TIPOFORMACOBRO FC WHERE CO.CODFORCOBRO = FC.CODFORCOBRO AND CO.CODSUCURSAL = SU.CODSUCURSAL AND FC.CODPLANCUENTA IS NULL AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types of COBRANZAS rows whose CODPLANCUENTA is NULL. Here the branch alias
    ''' is S again.
    ''' </summary>
    Public Function VerificaComprobantesCobranzas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION FROM COBRANZAS CO, SUCURSAL S, TIPOCOMPROBANTE TC WHERE CO.CODCOMPROBANTE = TC.CODCOMPROBANTE AND CO.CODSUCURSAL = S.CODSUCURSAL AND TC.CODPLANCUENTA IS NULL AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the suppliers of the company's PAGANZAS rows that lack CODPLANCUENTA. P stands for
    ''' PAGANZAS here, not PRODUCTOS, and the branch alias is SU.
    ''' </summary>
    Public Function VerificaProveedoresPagos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS DESCRIPCION FROM PAGANZAS P, SUCURSAL SU, PROVEEDOR PR WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR AND P.CODSUCURSAL = SU.CODSUCURSAL AND PR.CODPLANCUENTA IS NULL AND P.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the payment types on PAGANZAS whose CODPLANCUENTA is NULL. The join uses P.CODTIPOPAGO
    ''' directly rather than going through a detail table as VerificaFormaPagoCompras does.
    ''' </summary>
    Public Function VerificaFormaPago(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " _
            & " FROM PAGANZAS P " _
            & " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " _
            & " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " _
            & " WHERE TP.CODPLANCUENTA  IS NULL  AND P.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the bank accounts used in the company's CREDITOS that have no CODPLANCUENTA. An
    ''' account is matched on both NUMCUENTA and CODBANCO, so the same number at two banks counts as
    ''' two accounts. There is no SUCURSAL join, so condiciones can use only C and CB.
    ''' </summary>
    Public Function VerificaCuentaBancariaCreditos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " _
            & " FROM CREDITOS C " _
            & " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA AND C.CODBANCO = CB.CODBANCO " _
            & " WHERE CB.CODPLANCUENTA  IS NULL  AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the credit types of the company's CREDITOS whose CODPLANCUENTA is NULL. Only the
    ''' aliases C and TC exist for condiciones.
    ''' </summary>
    Public Function VerificaTipoCredito(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TC.NUMTIPOCREDITO) AS NUMERO, RTRIM(TC.DESTIPOCREDITO) AS DESCRIPCION " _
            & " FROM CREDITOS C " _
            & " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " _
            & " WHERE TC.CODPLANCUENTA  IS NULL  AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same account check as VerificaCuentaBancariaCreditos over DEBITOS, with the alias
    ''' D.
    ''' </summary>
    Public Function VerificaCuentaBancariaDebitos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " _
            & " FROM DEBITOS D " _
            & " INNER JOIN CUENTABANCARIA CB ON D.NUMCUENTA = CB.NUMCUENTA AND D.CODBANCO = CB.CODBANCO " _
            & " WHERE CB.CODPLANCUENTA  IS NULL  AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the debit types of the company's DEBITOS whose CODPLANCUENTA is NULL. Only D and TD
    ''' exist for condiciones.
    ''' </summary>
    Public Function VerificaTipoDebito(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TD.NUMTIPODEBITO) AS NUMERO, RTRIM(TD.DESTIPODEBITO) AS DESCRIPCION " _
            & " FROM DEBITOS D " _
            & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " _
            & " WHERE TD.CODPLANCUENTA  IS NULL  AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the clients of the company's DEVOLUCION rows that have no CODPLANCUENTA.
    ''' </summary>
    Public Function VerificaClientesDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL WHERE D.CODCLIENTE = CL.CODCLIENTE AND D.CODSUCURSAL = S.CODSUCURSAL AND CL.CODPLANCUENTA IS NULL AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products in return details whose CUENTAMERCADERIA is NULL.
    ''' VerificaCuentaCostoProductosDevoluciones runs the same query on CUENTACOSTO.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION AND D.CODSUCURSAL = S.CODSUCURSAL AND DD.CODPRODUCTO = P.CODPRODUCTO AND P.CUENTAMERCADERIA  IS NULL AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same return-detail query as the previous method, testing product-level CUENTACOSTO
    ''' instead.
    ''' </summary>
    Public Function VerificaCuentaCostoProductosDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION AND D.CODSUCURSAL = S.CODSUCURSAL AND DD.CODPRODUCTO = P.CODPRODUCTO AND P.CUENTACOSTO  IS NULL AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types of DEVOLUCION rows whose CODPLANCUENTA is NULL.
    ''' </summary>
    Public Function VerificaComprobantesDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION FROM DEVOLUCION D, SUCURSAL S, TIPOCOMPROBANTE TC WHERE D.CODCOMPROBANTE = TC.CODCOMPROBANTE AND D.CODSUCURSAL = S.CODSUCURSAL AND TC.CODPLANCUENTA IS NULL AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Uses the same query text as VerificaProductosVentas, but a failure here is absorbed instead
    ''' of rethrown.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P WHERE V.CODVENTA = VD.CODVENTA AND V.CODSUCURSAL = S.CODSUCURSAL AND VD.CODPRODUCTO = P.CODPRODUCTO AND P.CUENTAMERCADERIA  IS NULL AND V.ESTADO = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Applies the same ESTADO = 0 sale filter and checks product-level CUENTACOSTO.
    ''' </summary>
    Public Function VerificaCuentaCostoMercaderiaVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P WHERE V.CODVENTA = VD.CODVENTA AND V.CODSUCURSAL = S.CODSUCURSAL AND VD.CODPRODUCTO = P.CODPRODUCTO AND P.CUENTACOSTO  IS NULL AND V.ESTADO = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Checks the cost account at branch level. CUENTASUCURSAL is joined on the product and on the
    ''' sale's branch, so only products that have a row for that branch with a NULL CUENTACOSTO
    ''' appear. A product with no row for the branch is not reported.
    ''' </summary>
    Public Function VerificaCuentaCostoMercaderiaCuentaSucursal(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION" _
        & " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, CUENTASUCURSAL CS" _
        & " WHERE V.CODVENTA = VD.CODVENTA" _
         & " AND V.CODSUCURSAL = S.CODSUCURSAL" _
         & " AND VD.CODPRODUCTO = P.CODPRODUCTO" _
         & " AND VD.CODPRODUCTO = CS.CODPRODUCTO AND V.CODSUCURSAL = CS.CODSUCURSAL" _
         & " AND CS.CUENTACOSTO  IS NULL" _
         & " AND V.ESTADO = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Uses the same branch-level join as VerificaCuentaCostoMercaderiaCuentaSucursal, testing
    ''' CUENTAMERCADERIA instead.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaCuentaSucursal(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION" _
            & " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, CUENTASUCURSAL CS" _
            & " WHERE V.CODVENTA = VD.CODVENTA" _
             & " AND V.CODSUCURSAL = S.CODSUCURSAL" _
             & " AND VD.CODPRODUCTO = P.CODPRODUCTO" _
             & " AND VD.CODPRODUCTO = CS.CODPRODUCTO AND V.CODSUCURSAL = CS.CODSUCURSAL" _
             & " AND CS.CUENTAMERCADERIA IS NULL" _
             & " AND V.ESTADO = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the departments of employees with LIQUIDACIONBANCO rows of TIPO 2 whose
    ''' CUENTAANTICIPOSUELDO is NULL. condiciones sits right after the IS NULL test, before the TIPO
    ''' and company tests, so it must still start with AND. Because every part is joined by AND, its
    ''' position does not change the result.
    ''' </summary>
    Public Function VerificaCuentaAnticipoSueldoDepartamento(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " _
            & " FROM DEPARTAMENTOEMPRESA D " _
            & " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
            & " INNER JOIN LIQUIDACIONBANCO L ON E.CODEMPLEADO = L.CODEMPLEADO " _
            & " WHERE D.CUENTAANTICIPOSUELDO IS NULL " & condiciones & " " _
            & " AND L.TIPO = 2 " _
            & " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the bank accounts of TIPO 2 settlements that have no CODPLANCUENTA, matched on account
    ''' number and bank code.
    ''' </summary>
    Public Function VerificaCuentaBancariaAnticipoSueldo(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " _
            & " FROM CUENTABANCARIA CB " _
            & " INNER JOIN LIQUIDACIONBANCO L ON CB.NUMCUENTA = L.NUMCUENTA AND CB.CODBANCO = L.CODBANCO " _
            & " WHERE CB.CODPLANCUENTA IS NULL " _
            & " AND L.TIPO = 2 " & condiciones & " " _
            & " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Works like VerificaCuentaAnticipoSueldoDepartamento but tests CUENTASUELDOAPAGAR and takes
    ''' TIPO from the tipo argument. For example, tipo 2 yields L.TIPO = 2.
    ''' </summary>
    Public Function VerificaCuentaSueldoAPagarDepartamento(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal tipo As Long) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " _
            & " FROM DEPARTAMENTOEMPRESA D " _
            & " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
            & " INNER JOIN LIQUIDACIONBANCO L ON E.CODEMPLEADO = L.CODEMPLEADO " _
            & " WHERE D.CUENTASUELDOAPAGAR IS NULL " & condiciones & " " _
            & " AND L.TIPO = " & tipo & " " _
            & " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs the same bank-account check as VerificaCuentaBancariaAnticipoSueldo with TIPO fixed at
    ''' 1.
    ''' </summary>
    Public Function VerificaCuentaBancariaLiquidacionMensual(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " _
            & " FROM CUENTABANCARIA CB " _
            & " INNER JOIN LIQUIDACIONBANCO L ON CB.NUMCUENTA = L.NUMCUENTA AND CB.CODBANCO = L.CODBANCO " _
            & " WHERE CB.CODPLANCUENTA IS NULL " _
            & " AND L.TIPO = 1 " & condiciones & " " _
            & " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' cuenta is inserted as the expression tested for NULL, so it must be a column reference valid
    ''' for D, E or PC. For example, cuenta 'D.CUENTASUELDOAPAGAR' gives WHERE D.CUENTASUELDOAPAGAR
    ''' IS NULL. The company test is on D, not on PROCESOCIERRE, and errors are rethrown.
    ''' </summary>
    Public Function VerificaCuentasDepartamentoProvision(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal cuenta As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " _
            & " FROM DEPARTAMENTOEMPRESA D " _
            & " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
            & " INNER JOIN PROCESOCIERRE PC ON E.CODEMPLEADO = PC.CODEMPLEADO " _
            & " WHERE " & cuenta & " IS NULL " & condiciones & " " _
            & " AND D.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the suppliers of the company's DEVOLUCIONCOMPRA rows whose CODPLANCUENTA is NULL.
    ''' </summary>
    Public Function VerificaProveedoresDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS DESCRIPCION" _
            & " FROM DEVOLUCIONCOMPRA D, SUCURSAL S, PROVEEDOR PR" _
            & " WHERE D.CODPROVEEDOR = PR.CODPROVEEDOR" _
            & " AND D.CODSUCURSAL = S.CODSUCURSAL" _
            & " AND PR.CODPLANCUENTA IS NULL" _
            & " AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the receipt types of purchase returns whose CODPLANCUENTA is NULL.
    ''' </summary>
    Public Function VerificaComprobantesDevolucionesCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION" _
            & " FROM DEVOLUCIONCOMPRA D, SUCURSAL S, TIPOCOMPROBANTE TC" _
            & " WHERE D.CODCOMPROBANTE = TC.CODCOMPROBANTE" _
            & " AND D.CODSUCURSAL = S.CODSUCURSAL" _
            & " AND TC.CODPLANCUENTA IS NULL" _
            & " AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the products of purchase returns whose branch-level CUENTAMERCADERIA is NULL, read
    ''' through a scalar subquery. The subquery gives NULL both when the CUENTASUCURSAL row has no
    ''' account and when no row exists, so, unlike the join-based branch checks, products missing
    ''' from CUENTASUCURSAL are reported too. If the subquery finds more than one row the server
    ''' raises an error, which the empty Catch absorbs.
    ''' </summary>
    Public Function VerificaCtaMercaderiaCtaSucursalDevolucionCompra(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION" _
            & " FROM DEVOLUCIONCOMPRA D" _
            & " INNER JOIN SUCURSAL S ON D.CODSUCURSAL = S.CODSUCURSAL" _
            & " INNER JOIN DEVOLUCIONCOMPRADETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION" _
            & " INNER JOIN PRODUCTOS P ON DD.CODPRODUCTO = P.CODPRODUCTO" _
            & " WHERE (SELECT CUENTAMERCADERIA FROM CUENTASUCURSAL WHERE CODSUCURSAL = D.CODSUCURSAL AND CODPRODUCTO = P.CODPRODUCTO)  IS NULL" _
            & " AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    Public Sub VerificaProductosCuentaCostoVenta(ByVal codEmpresa As Long, ByVal condiciones As String)
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the employees in the company's PROCESOCIERRE rows that have any payroll account column
    ''' NULL. The bonus account counts only when E.BONIFICACION = 1. DESCRIPCION holds just the
    ''' trimmed APELLIDO. Unqualified account columns resolve to whichever joined table has them.
    ''' </summary>
    Public Function VerificaCuentasEmpleados(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal tipo As Long) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(E.NUMEMPLEADO) AS NUMERO, RTRIM(E.APELLIDO) AS DESCRIPCION " _
            & " FROM EMPLEADO E " _
            & " INNER JOIN PROCESOCIERRE PC ON PC.CODEMPLEADO = E.CODEMPLEADO " _
            & " WHERE (E.CUENTASUELDO IS NULL OR CUENTAEXTRAS IS NULL" _
            & " OR CUENTAPREAVISO IS NULL OR CUENTAINDEMNIZACION IS NULL  " _
            & " OR CUENTAAGUINALDO IS NULL OR CUENTAVACACION IS NULL" _
            & " OR CUENTAAPORTE IS NULL   OR CUENTACOMISION IS NULL" _
            & " OR CUENTAADELANTO IS NULL OR (CUENTABONIFICACION IS NULL AND E.BONIFICACION=1)) " _
            & " AND PC.CODEMPRESA =  " & codEmpresa & "  " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw

        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Lists the products of the company's transfers whose CUENTASUCURSAL row for the origin
    ''' branch, TR.CODSUCURSAL, has a NULL CUENTAMERCADERIA. A failure is shown in a message box and
    ''' the table is still returned.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaSucursalTrans(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION" _
        & " FROM TRANFERENCIA TR, SUCURSAL S, SUCURSAL SD, TRANSFERENCIASDETALLE TD, PRODUCTOS P, CUENTASUCURSAL CS" _
        & " WHERE TR.CODTRANSFERENCIA = TD.CODTRANSFERENCIA" _
        & " AND TR.CODSUCURSAL = S.CODSUCURSAL" _
        & " AND TR.SUCURSALDESTINO = SD.CODSUCURSAL" _
         & " AND TD.CODPRODUCTO = P.CODPRODUCTO AND TD.CODPRODUCTO = CS.CODPRODUCTO AND TR.CODSUCURSAL = CS.CODSUCURSAL" _
         & " AND CS.CUENTAMERCADERIA IS NULL" _
        & " AND TR.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same check for the destination branch: CUENTASUCURSAL is matched on
    ''' TR.SUCURSALDESTINO instead of TR.CODSUCURSAL, so a product can appear here and not in
    ''' VerificaCuentaMercaderiaSucursalTrans, or the other way round.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaSucursalDestinoTrans(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " _
                & " FROM TRANFERENCIA TR, SUCURSAL S, SUCURSAL SD, TRANSFERENCIASDETALLE TD, PRODUCTOS P, CUENTASUCURSAL CS " _
                & " WHERE TR.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " _
                & " AND TR.CODSUCURSAL = S.CODSUCURSAL " _
                & " AND TR.SUCURSALDESTINO = SD.CODSUCURSAL " _
                & " AND TD.CODPRODUCTO = P.CODPRODUCTO " _
                & " AND TD.CODPRODUCTO = CS.CODPRODUCTO AND TR.SUCURSALDESTINO = CS.CODSUCURSAL " _
                & " AND CS.CUENTAMERCADERIA IS NULL " _
                & " AND TR.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function
End Class
