Imports BD
Imports Funcion
Imports System.Data.SqlClient

Public Class VerificaCuentasContables
    ''' <summary>
    ''' These fields hold state for every method. Each query method reassigns ser, cnn, da, dt and
    ''' sql before it uses them, so those values do not carry over from one call to the next. The
    ''' exception is cmd, which is created once with the instance and shared by Modulos, Sucursal
    ''' and ActualizarSucursales. Its Connection, CommandText, Transaction and Parameters keep
    ''' whatever the last of those calls set.
    ''' </summary>
    Private ser As ABD
    Private sentFuncion As New Funcion.Funcion
    Private cnn As SqlConnection
    Private cmd As New SqlCommand
    Private myTrans As SqlTransaction
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    ''' <summary>
    ''' Every method assigns a brand-new DataTable to dt and returns that object. A table returned
    ''' by an earlier call therefore keeps its rows after a later call replaces the field.
    ''' </summary>
    Private dt As DataTable
    Private sql As String

    ''' <summary>
    ''' Returns a DataSet whose first table lists each module of the company, with a trimmed
    ''' description and its code. A module is listed only when at least one MOVIASIENTO row of that
    ''' company, filtered by Condicion, refers to it. If no movement matches, the DataSet still
    ''' contains one table, and that table has no rows.
    ''' </summary>
    Public Function Modulos(ByVal codempresa As Long, ByVal Condicion As String) As DataSet
        Dim ds As New DataSet
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' The IN subquery declares the aliases M and S again, this time for MOVIASIENTO and
        ' SISTEMAS. Condicion is appended only inside that subquery, so any column it names is
        ' read through those inner aliases. The outer M.CODEMPRESA filter applies to MODULOS.
        ' Example: codempresa 4 with an empty Condicion ends with "WHERE M.CODEMPRESA = 4 ) AND
        ' M.CODEMPRESA = 4".
        sql = " SELECT RTRIM(M.DESMODULO) AS DESMODULO, M.CODMODULO AS CODMODULO " & _
        " FROM MODULOS M " & _
        " INNER JOIN SISTEMAS S ON M.CODSISTEMAS = S.CODSISTEMAS " & _
        " WHERE M.CODMODULO IN (SELECT DISTINCT(M.CODMODULO) FROM MOVIASIENTO M INNER JOIN SISTEMAS S ON M.CODSISTEMAS = S.CODSISTEMAS " & _
        " WHERE M.CODEMPRESA = " & codempresa & " " & Condicion & ") " & _
        " AND M.CODEMPRESA =  " & codempresa & " "
        Try
            ' Runs on the shared cmd, pointed at the connection just obtained from ser.Abrir. The
            ' adapter built from cmd executes the text only when Fill is called.
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(ds)
        Catch ex As Exception
            ' Throw rethrows the original exception unchanged. The Finally block still passes the
            ' connection to ser.Cerrar before the exception reaches the caller, and every Verifica
            ' method below follows this same pattern.
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (ds)
    End Function


    ''' <summary>
    ''' Lists each client that has at least one sale of the company but no CODPLANCUENTA. DISTINCT
    ''' keeps one row per client however many sales it has. The result has the NUMERO and
    ''' DESCRIPCION columns that most of the later Verifica methods also return, and an empty table
    ''' means no sale of the company points to a client without an account.
    ''' </summary>
    Public Function VerificaClientes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' SUCURSAL adds no selected column. Its join drops sales whose branch row is missing and
        ' gives condiciones the alias S. condiciones is appended verbatim after the company
        ' filter, so it must be empty or begin with AND. Example: codEmpresa 7 with " AND
        ' S.CODSUCURSAL = 2" ends in "V.CODEMPRESA = 7 AND S.CODSUCURSAL = 2". The name is built
        ' with '+', so under SQL Server's default null concatenation a NULL APELLIDO or NOMBRE
        ' makes DESCRIPCION NULL.
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, CLIENTES CL " & _
              "WHERE V.CODCLIENTE = CL.CODCLIENTE " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND CL.CODPLANCUENTA IS NULL " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the voucher types of company sales whose TIPOCOMPROBANTE row has no CODPLANCUENTA,
    ''' keeping only sales with ESTADO other than 5. VerificaComprobantesVentasClientes runs the
    ''' same query with ESTADO = 5. A sale with a NULL ESTADO fails both comparisons and appears in
    ''' neither result.
    ''' </summary>
    Public Function VerificaComprobantesVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Both the sale and its voucher type come from the comma-separated FROM list, linked by
        ' WHERE equalities that behave as inner joins. A sale without a matching TIPOCOMPROBANTE
        ' or SUCURSAL row is therefore left out.
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND V.ESTADO <> 5 " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Same lookup as VerificaComprobantesVentas, restricted to sales whose ESTADO equals 5. It
    ''' returns voucher codes and descriptions in the same two columns.
    ''' </summary>
    Public Function VerificaComprobantesVentasClientes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND V.ESTADO = 5 " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists each product sold in a company sale with ESTADO 0 whose CUENTAVENTA is empty. It goes
    ''' from the sale header through VENTASDETALLE, so a product counts as soon as any detail line
    ''' of such a sale uses it. NUMERO carries the product's CODIGOBARRA.
    ''' </summary>
    Public Function VerificaProductosVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
              "WHERE V.CODVENTA = VD.CODVENTA " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTAVENTA  IS NULL " & _
              "AND V.ESTADO = 0 " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Checks the raw-material side of production orders. Products reached through
    ''' ORDENPRODUCCIONMATERIAPRIMA.CODPRODUCTOMATERIAPRIMA are listed when CUENTAMERCADERIA is
    ''' NULL. The company filter reads from the order header OP.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosOrdenProduccion(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Here condiciones comes after the CUENTAMERCADERIA test rather than after the company
        ' filter. It must still start with AND and may use the aliases OPM, OP, S and P.
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM ORDENPRODUCCIONMATERIAPRIMA OPM " & _
              " INNER JOIN ORDENPRODUCCION OP ON OPM.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " & _
              " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMATERIAPRIMA = P.CODPRODUCTO " & _
              " WHERE  OP.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the products moved in transfers of the company whose CUENTAMERCADERIA is NULL. The
    ''' query reads TRANSFERENCIASDETALLE lines joined to their TRANFERENCIA header.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosTrasferencias(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' SUCURSAL is joined twice: S for the source branch and SD for SUCURSALDESTINO. Both are
        ' inner joins, so a transfer appears only when both branch rows exist, and condiciones may
        ' filter on either alias.
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM TRANSFERENCIASDETALLE TD " & _
              " INNER JOIN TRANFERENCIA TR ON TD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & _
              " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON TD.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  TR.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same check applied to the incoming products of PRODUCCIONMATADERO. Detail rows in
    ''' PRODUCCIONMATADEROINGRESO link to their header by CODPRODUCCION, and the header supplies the
    ''' branch and the company filter.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosProduccionMatadero(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM PRODUCCIONMATADEROINGRESO MI " & _
              " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
              " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  M.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function


    ''' <summary>
    ''' Lists the products in company adjustment details (AJUSTEDETALLE under AJUSTE) whose
    ''' CUENTAMERCADERIA is NULL. VerificaCuentaCOSTOProductosAjustes runs the same joins against
    ''' CUENTACOSTO.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM AJUSTEDETALLE AJD " & _
              " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & _
              " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  AJ.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL  " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same joins as VerificaCuentaMercaderiaProductosAjustes, but the test is P.CUENTACOSTO IS
    ''' NULL. A product missing both accounts therefore shows up in both results.
    ''' </summary>
    Public Function VerificaCuentaCOSTOProductosAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM AJUSTEDETALLE AJD " & _
              " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & _
              " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  AJ.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTACOSTO IS NULL  " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function


    ''' <summary>
    ''' Lists the voucher types used by company adjustments whose TIPOCOMPROBANTE has no
    ''' CODPLANCUENTA. Any voucher with NUMCOMPROBANTE '906' is excluded.
    ''' </summary>
    Public Function VerificaComprobantesAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              " FROM AJUSTE AJ, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              " WHERE AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " AND AJ.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND TC.CODPLANCUENTA IS NULL /* AND TC.TIPOAJUSTE = 0 COMENTADO 04/09/2012 */ " & _
              " AND TC.NUMCOMPROBANTE <> '906' AND AJ.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the suppliers of company purchases whose ESTADO is NULL when the supplier has no
    ''' CODPLANCUENTA. VerificaProveedoresCompras runs the same query without the ESTADO test.
    ''' </summary>
    Public Function VerificaProveedoresCompraStock(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' DESCRIPCION joins surname and name with '+'. A NULL in either part makes the whole value
        ' NULL, while NUMERO still identifies the supplier.
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS DESCRIPCION " & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR " & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND PR.CODPLANCUENTA IS NULL " & _
              " AND C.ESTADO IS NULL " & _
              " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same supplier check as VerificaProveedoresCompraStock, but it covers purchases of any
    ''' ESTADO. Its result therefore includes every row of the other method plus suppliers that
    ''' appear only on purchases with a non-NULL ESTADO.
    ''' </summary>
    Public Function VerificaProveedoresCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS DESCRIPCION " & _
              " FROM COMPRAS C, SUCURSAL S, PROVEEDOR PR " & _
              " WHERE C.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND PR.CODPLANCUENTA IS NULL " & _
              " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the expense types (TIPOGASTODET) referenced by CODTIPOGASTODET on company purchases
    ''' when that type has no CODPLANCUENTA. Purchases whose CODTIPOGASTODET is NULL drop out of the
    ''' equality join.
    ''' </summary>
    Public Function VerificaTipoGastoCompra(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TG.NUMTIPOGASTODET) AS NUMERO, RTRIM(TG.DESTIPOGASTODET) AS DESCRIPCION " & _
              "FROM COMPRAS C, SUCURSAL S, TIPOGASTODET TG " & _
              "WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
              "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TG.CODPLANCUENTA IS NULL " & _
              "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the voucher types of company purchases whose TIPOCOMPROBANTE row has no CODPLANCUENTA.
    ''' No ESTADO filter is applied.
    ''' </summary>
    Public Function VerificaComprobantesCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the products on purchase detail lines whose CUENTAMERCADERIA is NULL. Only purchases
    ''' with ESTADO NULL are considered, the same restriction VerificaProveedoresCompraStock uses.
    ''' </summary>
    Public Function VerificaProductosCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P " & _
              "WHERE C.CODCOMPRA = CD.CODCOMPRA " & _
              "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTAMERCADERIA  IS NULL " & _
              "AND C.ESTADO IS NULL AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function


    ''' <summary>
    ''' Lists the payment types recorded in COMPRASFORMAPAGO for company purchases when the TIPOPAGO
    ''' row has no CODPLANCUENTA. A purchase with several payment rows can contribute several types.
    ''' Purchases without payment rows cannot appear here; VerificaContadoFormaPagoCompras looks for
    ''' those.
    ''' </summary>
    Public Function VerificaFormaPagoCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " & _
              " FROM COMPRAS C " & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN COMPRASFORMAPAGO CP ON C.CODCOMPRA = CP.CODCOMPRA " & _
              " INNER JOIN TIPOPAGO TP ON TP.CODTIPOPAGO = CP.CODTIPOPAGO " & _
              " WHERE TP.CODPLANCUENTA  IS NULL  " & _
              " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the clients on company collections (COBRANZAS) who have no CODPLANCUENTA. The branch
    ''' alias in this query is SU, not S, so a condiciones fragment written for the sales queries
    ''' must be adapted.
    ''' </summary>
    Public Function VerificaClientesCobranza(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION " & _
              "FROM COBRANZAS CO, SUCURSAL SU, CLIENTES CL " & _
              "WHERE CO.CODCLIENTE = CL.CODCLIENTE " & _
              "AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
              "AND CL.CODPLANCUENTA IS NULL " & _
              "AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the collection methods (TIPOFORMACOBRO) used on company collections whose
    ''' CODPLANCUENTA is NULL. The branch alias is again SU.
    ''' </summary>
    Public Function VerificaFormaDeCobro(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(FC.NUMFORCOBRO) AS NUMERO, (RTRIM(FC.DESFORCOBRO)) AS DESCRIPCION " & _
              "FROM COBRANZAS CO, SUCURSAL SU, TIPOFORMACOBRO FC " & _
              "WHERE CO.CODFORCOBRO = FC.CODFORCOBRO " & _
              "AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
              "AND FC.CODPLANCUENTA IS NULL " & _
              "AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the voucher types on company collections whose TIPOCOMPROBANTE row has no
    ''' CODPLANCUENTA. In this query the branch alias is S.
    ''' </summary>
    Public Function VerificaComprobantesCobranzas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM COBRANZAS CO, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE CO.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND CO.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the suppliers on company payments (PAGANZAS) that lack either CODPLANCUENTA or
    ''' CODPLANCTAANTICIPO. A supplier with one of the two accounts set and the other NULL is still
    ''' listed.
    ''' </summary>
    Public Function VerificaProveedoresPagos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' The parentheses around the OR keep both NULL tests inside one condition. Without them,
        ' "CODPLANCTAANTICIPO IS NULL" would match on its own and bypass the join and company
        ' filters. The vbCrLf pieces only break the SQL text into lines.
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS DESCRIPCION " & vbCrLf & _
              "FROM PAGANZAS P, SUCURSAL Su, PROVEEDOR PR " & vbCrLf & _
              "WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              "AND P.CODSUCURSAL = Su.CODSUCURSAL " & vbCrLf & _
              "AND (PR.CODPLANCUENTA IS NULL " & vbCrLf & _
              "or PR.CODPLANCTAANTICIPO IS NULL) " & vbCrLf & _
              "AND P.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the payment types (TIPOPAGO) referenced directly by PAGANZAS.CODTIPOPAGO for company
    ''' payments whose type has no CODPLANCUENTA. VerificaFormaPagoCompras does the same for
    ''' purchases through COMPRASFORMAPAGO.
    ''' </summary>
    Public Function VerificaFormaPago(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " & _
              " FROM PAGANZAS P " & _
              " INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
              " WHERE TP.CODPLANCUENTA  IS NULL  " & _
              " AND P.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the bank accounts used by company credits (CREDITOS) that have no CODPLANCUENTA. The
    ''' join matches on the pair NUMCUENTA and CODBANCO, so equal account numbers at different banks
    ''' stay apart. SUCURSAL is not joined, so condiciones can use only C and CB.
    ''' </summary>
    Public Function VerificaCuentaBancariaCreditos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
              " FROM CREDITOS C " & _
              " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA AND C.CODBANCO = CB.CODBANCO " & _
              " WHERE (CB.CODPLANCUENTA  IS NULL) " & _
              " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the credit types of company credits whose TIPOCREDITO has no CODPLANCUENTA. Only
    ''' credits with a NULL CODEGRESO are considered.
    ''' </summary>
    Public Function VerificaTipoCredito(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' The LEFT OUTER JOIN to CAJAEGRESOS never matches once C.CODEGRESO IS NULL holds, so
        ' every CE column is NULL. The result is decided by CREDITOS and TIPOCREDITO alone, and
        ' these credits are the complement of those handled in VerificaCajaAsociada.
        sql = " SELECT DISTINCT RTRIM(TC.NUMTIPOCREDITO) AS NUMERO, " & vbCrLf & _
              " RTRIM(TC.DESTIPOCREDITO) AS DESCRIPCION " & _
              " FROM CREDITOS C " & _
              " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
              " LEFT OUTER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & _
              " WHERE TC.CODPLANCUENTA IS NULL AND C.CODEGRESO IS NULL AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' For company credits that have a CODEGRESO, lists the cash box behind that egress when the
    ''' box has no CODPLANCUENTA. NUMERO is the box number, DESCRIPCION is the cobrador's
    ''' description, and rows are sorted by that description.
    ''' </summary>
    Public Function VerificaCajaAsociada(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' CAJA and COBRADOR are left joins. If an egress names a NUMCAJA with no CAJA row,
        ' CA.CODPLANCUENTA comes back NULL and the credit still passes, yielding a row whose
        ' NUMERO and DESCRIPCION are NULL. condiciones sits before ORDER BY, so it must not
        ' contain its own ordering.
        sql = " SELECT DISTINCT CA.numerocaja AS NUMERO, " & vbCrLf & _
              " CO.descobrador AS DESCRIPCION " & _
              " FROM CREDITOS C " & _
              " INNER JOIN CAJAEGRESOS CE ON CE.CODEGRESO = C.CODEGRESO " & _
              " LEFT OUTER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
              " LEFT OUTER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf & _
              " WHERE CA.CODPLANCUENTA IS NULL AND C.CODEGRESO IS NOT NULL AND C.CODEMPRESA = " & codEmpresa & " " & condiciones & " ORDER BY DESCOBRADOR"
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the bank accounts of company debits (DEBITOS) with ANULADO = 0 whose CUENTABANCARIA
    ''' has no CODPLANCUENTA. The bank account is matched on NUMCUENTA plus CODBANCO, as in the
    ''' credits check.
    ''' </summary>
    Public Function VerificaCuentaBancariaDebitos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
              " FROM DEBITOS D " & _
              " INNER JOIN CUENTABANCARIA CB ON D.NUMCUENTA = CB.NUMCUENTA AND D.CODBANCO = CB.CODBANCO " & _
              " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA  IS NULL " & _
              " AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the debit types of company debits with ANULADO = 0 whose TIPODEBITO row has no
    ''' CODPLANCUENTA. A debit with any other ANULADO value, including NULL, is ignored.
    ''' </summary>
    Public Function VerificaTipoDebito(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(TD.NUMTIPODEBITO) AS NUMERO, RTRIM(TD.DESTIPODEBITO) AS DESCRIPCION " & _
              " FROM DEBITOS D " & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
              " WHERE D.ANULADO = 0 AND TD.CODPLANCUENTA  IS NULL " & _
              " AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the clients on company returns (DEVOLUCION) who have no CODPLANCUENTA. The query is
    ''' otherwise the same as VerificaClientes with DEVOLUCION in place of VENTAS.
    ''' </summary>
    Public Function VerificaClientesDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(CL.NUMCLIENTE) AS NUMERO, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS DESCRIPCION " & _
              "FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL " & _
              "WHERE D.CODCLIENTE = CL.CODCLIENTE " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND CL.CODPLANCUENTA IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the products on return detail lines (DEVOLUCIONDETALLE) whose CUENTAMERCADERIA is
    ''' NULL. No status column of DEVOLUCION is tested.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & _
              "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTAMERCADERIA  IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same return-detail joins as VerificaCuentaMercaderiaProductosDevoluciones, checking
    ''' CUENTACOSTO instead.
    ''' </summary>
    Public Function VerificaCuentaCostoProductosDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM DEVOLUCION D, SUCURSAL S, DEVOLUCIONDETALLE DD, PRODUCTOS P " & _
              "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTACOSTO  IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function


    ''' <summary>
    ''' Lists the voucher types on company returns whose TIPOCOMPROBANTE row has no CODPLANCUENTA.
    ''' </summary>
    Public Function VerificaComprobantesDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM DEVOLUCION D, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same source rows as VerificaProductosVentas, meaning sales with ESTADO 0 and their
    ''' VENTASDETALLE lines. This version flags products whose CUENTAMERCADERIA is NULL, whereas
    ''' that one tests CUENTAVENTA.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
              "WHERE V.CODVENTA = VD.CODVENTA " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTAMERCADERIA  IS NULL " & _
              "AND V.ESTADO = 0 " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Third variant over the ESTADO 0 sale lines, flagging products that lack CUENTACOSTO.
    ''' </summary>
    Public Function VerificaCuentaCostoMercaderiaVentas(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
              "WHERE V.CODVENTA = VD.CODVENTA " & _
              "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTACOSTO  IS NULL " & _
              "AND V.ESTADO = 0 " & _
              "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists departments that lack CUENTAANTICIPOSUELDO and have at least one employee in
    ''' LIQUIDACIONBANCO with TIPO 2 for the company. DISTINCT collapses the many employees of one
    ''' department into one row.
    ''' </summary>
    Public Function VerificaCuentaAnticipoSueldoDepartamento(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' condiciones is inserted after the first WHERE test and before "AND L.TIPO = 2", so it
        ' must still begin with AND. Example: " AND L.CODBANCO = 3" gives "... IS NULL AND
        ' L.CODBANCO = 3 AND L.TIPO = 2 AND L.CODEMPRESA = 5".
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " & _
              " FROM DEPARTAMENTOEMPRESA D " & _
              " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              " INNER JOIN LIQUIDACIONBANCO L ON E.CODEMPLEADO = L.CODEMPLEADO " & _
              " WHERE D.CUENTAANTICIPOSUELDO IS NULL " & condiciones & " " & _
              " AND L.TIPO = 2 " & _
              " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the bank accounts that appear in company LIQUIDACIONBANCO rows of TIPO 2 and have no
    ''' CODPLANCUENTA. The match uses the pair NUMCUENTA and CODBANCO.
    ''' VerificaCuentaBancariaLiquidacionMensual runs the same query with TIPO 1.
    ''' </summary>
    Public Function VerificaCuentaBancariaAnticipoSueldo(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
              " FROM CUENTABANCARIA CB " & _
              " INNER JOIN LIQUIDACIONBANCO L ON CB.NUMCUENTA = L.NUMCUENTA AND CB.CODBANCO = L.CODBANCO " & _
              " WHERE CB.CODPLANCUENTA IS NULL " & _
              " AND L.TIPO = 2 " & condiciones & " " & _
              " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same department lookup as VerificaCuentaAnticipoSueldoDepartamento, but it tests
    ''' CUENTASUELDOAPAGAR and takes the LIQUIDACIONBANCO.TIPO from the caller. Because tipo is a
    ''' Long, its concatenated text is plain digits; tipo 1 adds " AND L.TIPO = 1 ".
    ''' </summary>
    Public Function VerificaCuentaSueldoAPagarDepartamento(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal tipo As Long) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " & _
              " FROM DEPARTAMENTOEMPRESA D " & _
              " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              " INNER JOIN LIQUIDACIONBANCO L ON E.CODEMPLEADO = L.CODEMPLEADO " & _
              " WHERE D.CUENTASUELDOAPAGAR IS NULL " & condiciones & " " & _
              " AND L.TIPO = " & tipo & " " & _
              " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Bank-account check over LIQUIDACIONBANCO rows with TIPO 1. Apart from the fixed TIPO, it
    ''' matches VerificaCuentaBancariaAnticipoSueldo.
    ''' </summary>
    Public Function VerificaCuentaBancariaLiquidacionMensual(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CB.NUMCUENTA) AS NUMERO, RTRIM(CB.DESCRIPCION) AS DESCRIPCION " & _
              " FROM CUENTABANCARIA CB " & _
              " INNER JOIN LIQUIDACIONBANCO L ON CB.NUMCUENTA = L.NUMCUENTA AND CB.CODBANCO = L.CODBANCO " & _
              " WHERE CB.CODPLANCUENTA IS NULL " & _
              " AND L.TIPO = 1 " & condiciones & " " & _
              " AND L.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function


    ''' <summary>
    ''' Lists the departments that have employees in PROCESOCIERRE and a NULL in the column named by
    ''' cuenta. The company filter applies to the department, D.CODEMPRESA.
    ''' </summary>
    Public Function VerificaCuentasDepartamentoProvision(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal cuenta As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' cuenta is pasted into the SQL text as a column expression, not as a value. Its text must
        ' therefore be a valid column reference over the aliases D, E or PC, and it becomes "WHERE
        ' <cuenta> IS NULL". condiciones follows and must begin with AND.
        sql = " SELECT DISTINCT RTRIM(D.NUMDEPARTAMENTO) AS NUMERO, RTRIM(D.DESDEPARTAMENTO) AS DESCRIPCION " & _
              " FROM DEPARTAMENTOEMPRESA D " & _
              " INNER JOIN EMPLEADO E ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              " INNER JOIN PROCESOCIERRE PC ON E.CODEMPLEADO = PC.CODEMPLEADO " & _
              " WHERE " & cuenta & " IS NULL " & condiciones & " " & _
              " AND D.CODEMPRESA =  " & codEmpresa & " "
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the suppliers on company purchase returns (DEVOLUCIONCOMPRA) who have no
    ''' CODPLANCUENTA. The alias pattern matches the client returns query.
    ''' </summary>
    Public Function VerificaProveedoresDevoluciones(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(PR.NUMPROVEEDOR) AS NUMERO, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS DESCRIPCION " & _
              "FROM DEVOLUCIONCOMPRA D, SUCURSAL S, PROVEEDOR PR " & _
              "WHERE D.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND PR.CODPLANCUENTA IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the products on purchase-return detail lines whose CUENTAMERCADERIA is NULL. Details
    ''' are linked by CODDEVOLUCION as in the sales-return query, but through
    ''' DEVOLUCIONCOMPRADETALLE.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosDevolCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              "FROM DEVOLUCIONCOMPRA D, SUCURSAL S, DEVOLUCIONCOMPRADETALLE DD, PRODUCTOS P " & _
              "WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
              "AND P.CUENTAMERCADERIA  IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the voucher types on company purchase returns whose TIPOCOMPROBANTE has no
    ''' CODPLANCUENTA.
    ''' </summary>
    Public Function VerificaComprobantesDevolucionesCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TC.NUMTIPOCOMPRO) AS NUMERO, RTRIM(TC.DESCOMPROBANTE) AS DESCRIPCION " & _
              "FROM DEVOLUCIONCOMPRA D, SUCURSAL S, TIPOCOMPROBANTE TC " & _
              "WHERE D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND D.CODSUCURSAL = S.CODSUCURSAL " & _
              "AND TC.CODPLANCUENTA IS NULL " & _
              "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same product check as the slaughterhouse production query, run over the
    ''' PRODUCCIONMATADEROSUB tables. Details link to their header by CODPRODUCCIONSUB.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosProduccionGraseria(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
              " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
              " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  M.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the company purchases with MODALIDADPAGO 0 that have no COMPRASFORMAPAGO row at all.
    ''' NUMERO is the purchase number and DESCRIPCION its observation.
    ''' </summary>
    Public Function VerificaContadoFormaPagoCompras(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' ISNULL(C.ESTADO,0) turns a NULL status into 0, so purchases without a status stay in and
        ' only ESTADO 5 is dropped. The correlated COUNT returns 0 exactly when no payment row
        ' exists. ISNULL on OBSERVACION returns '' instead of NULL.
        sql = "  SELECT DISTINCT RTRIM(C.NUMCOMPRA) AS NUMERO, ISNULL(RTRIM(C.OBSERVACION),'') AS DESCRIPCION " & _
                    "  FROM COMPRAS C " & _
                    "  INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL  " & _
                    "  WHERE C.MODALIDADPAGO = 0 AND ISNULL(C.ESTADO,0) <> 5 " & _
                    " AND (SELECT COUNT(CP.CODCOMPRA) FROM COMPRASFORMAPAGO CP WHERE C.CODCOMPRA = CP.CODCOMPRA) = 0 " & _
                    " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the adjustment concepts (CONCEPTO) without CODPLANCUENTA that are used by company
    ''' adjustments whose voucher's NUMTIPOCOMPRO is '906'. This compares a different
    ''' TIPOCOMPROBANTE column than VerificaComprobantesAjustes does.
    ''' </summary>
    Public Function VerificaCuentaConceptodeAjustes(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(CA.NUMCONCEPTO) AS NUMERO, RTRIM(CA.DESCONCEPTO) AS DESCRIPCION " & _
              " FROM AJUSTE AJ " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " INNER JOIN CONCEPTO CA ON CA.CODCONCEPTO = AJ.CODCONCEPTO   " & _
              " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & _
              " WHERE TC.NUMTIPOCOMPRO = '906' AND  AJ.CODEMPRESA =  " & codEmpresa & " " & _
              " AND CA.CODPLANCUENTA IS NULL  " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Raw-material check for cooked-product orders. Products referenced by
    ''' ORDENPRODCOCINADOMP.CODPRODUCTOMP are listed when CUENTAMERCADERIA is NULL, and the header
    ''' ORDENPRODCOCINADO supplies the branch and the company.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosOrdenProduccionCocinados(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM ORDENPRODCOCINADOMP OPM " & _
              " INNER JOIN ORDENPRODCOCINADO OP ON OPM.CODORDENPROD = OP.CODORDENPROD " & _
              " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON OPM.CODPRODUCTOMP = P.CODPRODUCTO " & _
              " WHERE  OP.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Returns the company's branches as CODIGO and a description trimmed on both sides, ordered by
    ''' NUMSUCURSAL. The arguments come in the order condiciones, codempresa, the reverse of the
    ''' Verifica methods. The CODIGO column has the name that ActualizarSucursales reads from its
    ''' input rows.
    ''' </summary>
    Public Function Sucursal(condiciones As String, codempresa As Long) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODSUCURSAL AS CODIGO, " & _
            " LTRIM(RTRIM(DESSUCURSAL)) AS DESCRIPCION " & _
            " FROM SUCURSAL S WHERE  S.CODEMPRESA = " & codempresa & " " & condiciones & " ORDER BY NUMSUCURSAL "

        Try
            ' Uses the shared cmd, so its CommandText is overwritten here. Any Transaction left on
            ' it by an earlier ActualizarSucursales call is not reset.
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Updates INTEGRATRANSFERENCIA inside one transaction. It first sets the flag to 0 on every
    ''' branch of the company, then to 1 on each branch whose code is listed in dtSucursal. It
    ''' returns True after commit and False after any failure. Example: a company has branches 10,
    ''' 11 and 12 and the table holds only 11; afterwards 11 is 1 and 10 and 12 are 0.
    ''' </summary>
    Public Function ActualizarSucursales(ByVal dtSucursal As DataTable, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        ' The transaction is named "ModificarSucursal", and the rollback below uses the same name.
        ' cmd is bound to the transaction so every UPDATE is committed or undone together.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarSucursal")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Dim i As Integer = 0
        Try
            ' With an empty table, neither UPDATE runs, the empty transaction is committed and
            ' True is returned. The existing flags are left as they were rather than cleared.
            If dtSucursal.Rows.Count > 0 Then
                sql = ""
                ' The reset to 0 must come before the loop. Otherwise branches dropped from the
                ' list would keep a 1 from an earlier save.
                sql = " UPDATE SUCURSAL  SET INTEGRATRANSFERENCIA = 0 " & _
                "  WHERE CODEMPRESA = @CODEMPRESA "
                cmd.CommandText = sql
                ' Parameters are cleared before each command because cmd is reused. A leftover
                ' @CODEMPRESA or @CODSUCURSAL would otherwise be sent again with the next
                ' statement.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                cmd.ExecuteNonQuery()
                For i = 0 To dtSucursal.Rows.Count - 1
                    sql = ""
                    sql = " UPDATE SUCURSAL  SET INTEGRATRANSFERENCIA = 1 " & _
                    "  WHERE CODSUCURSAL = @CODSUCURSAL "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    ' Each row must have a CODIGO column. This UPDATE matches CODSUCURSAL only,
                    ' with no company test, so the code alone picks the branch.
                    cmd.Parameters.AddWithValue("@CODSUCURSAL", dtSucursal.Rows(i)("CODIGO"))
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()
            End If
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                ' Undoes both the reset and any per-branch updates already run, so the flags
                ' return to their state before the call.
                myTrans.Rollback("ModificarSucursal")
            Catch ex2 As Exception
                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns False at once and shows no message.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' Shows the original exception text in a message box before returning False. This
            ' failure path reports through the user interface and never rethrows.
            MsgBox(e.ToString)
            Return False
        Finally
            ' Runs on every exit, including the Return inside the rollback handler, so the
            ' connection always goes back to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Lists the employees found in the company's PROCESOCIERRE rows who lack at least one of nine
    ''' payroll account columns. DESCRIPCION has the form "APELLIDO, NOMBRE". An employee with
    ''' several closing rows appears once.
    ''' </summary>
    Public Function VerificaCuentasEmpleados(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal tipo As Long) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' "WHERE 1 = 1" lets condiciones, which must begin with AND, follow directly. The OR group
        ' is enclosed in parentheses so that any single NULL account flags the employee without
        ' escaping the company filter.
        sql = " SELECT DISTINCT RTRIM(E.NUMEMPLEADO) AS NUMERO, RTRIM(E.APELLIDO)+', '+RTRIM(E.NOMBRE)  AS DESCRIPCION " & vbCrLf & _
              " FROM EMPLEADO E " & vbCrLf & _
              " INNER JOIN PROCESOCIERRE PC ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " WHERE 1 = 1 " & condiciones & " " & vbCrLf & _
              " AND (E.CUENTASUELDO IS NULL OR CUENTAEXTRAS IS NULL OR CUENTAPREAVISO IS NULL OR CUENTAINDEMNIZACION IS NULL OR " & vbCrLf & _
              " CUENTAAGUINALDO IS NULL OR CUENTAVACACION IS NULL OR CUENTAAPORTE IS NULL OR " & vbCrLf & _
              " CUENTACOMISION IS NULL OR CUENTAADELANTO IS NULL)  " & vbCrLf & _
              " AND PC.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
              ""
        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Product check over egg-production intake (PRODUCCIONHUEVOINGRESO joined to PRODUCCIONHUEVO).
    ''' It lists the products whose CUENTAMERCADERIA is NULL.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosProduccionPollitos(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM PRODUCCIONHUEVOINGRESO MI " & _
              " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
              " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  M.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAMERCADERIA IS NULL " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same source rows as VerificaCuentaMercaderiaProductosProduccionPollitos, but this version
    ''' flags products whose CUENTAEXTRA is NULL.
    ''' </summary>
    Public Function VerificaCuentaMercaderiaProductosProduccionPollitosMateriaPrima(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " SELECT DISTINCT RTRIM(P.CODIGOBARRA) AS NUMERO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION " & _
              " FROM PRODUCCIONHUEVOINGRESO MI " & _
              " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
              " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
              " WHERE  M.CODEMPRESA =  " & codEmpresa & " " & _
              " AND P.CUENTAEXTRA IS NULL " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the source cash boxes of cash transfers, meaning egress rows with a CODINGRESOTRANSF,
    ''' when that box has no CODPLANCUENTA. The company filter reads the cobrador's CODEMPRESA, not
    ''' the egress row's.
    ''' </summary>
    Public Function VerificaTransferenciaCajaEgreso(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Replace rewrites every "FECHA" in condiciones to the egress date column, so callers can
        ' send a generic date filter. Example: " AND FECHA >= @d" becomes " AND CE.FECHAMOVIMIENTO
        ' >= @d". The match is case-sensitive and also alters any longer name that contains FECHA.
        sql = "SELECT DISTINCT RTRIM(CAe.NUMEROCAJA) AS NUMERO, RTRIM(coE.DESCOBRADOR) AS DESCRIPCION " & vbCrLf & _
              " FROM CAJAEGRESOS CE " & vbCrLf & _
              " inner join CAJA cae on CE.NUMCAJA  = cae.NUMCAJA " & vbCrLf & _
              " INNER JOIN COBRADOR COE ON COE.CODCOBRADOR = CAE.CODCOBRADOR " & vbCrLf & _
              " WHERE CaE.CODPLANCUENTA Is NULL" & vbCrLf & _
              " AND CE.CODINGRESOTRANSF IS NOT NULL and coE.CODCOBRADOR = caE.CODCOBRADOR   " & vbCrLf & _
              " AND coE.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "CE.FECHAMOVIMIENTO")
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Counterpart of VerificaTransferenciaCajaEgreso for the receiving side. It follows
    ''' CODINGRESOTRANSF to CAJAINGRESOS and checks that income's cash box and cobrador.
    ''' </summary>
    Public Function VerificaTransferenciaCajaIngreso(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' In this query "FECHA" in condiciones becomes Ci.FECINGRESO, so the same caller filter is
        ' applied to the income date rather than the egress date.
        sql = "SELECT DISTINCT RTRIM(CAi.NUMEROCAJA) AS NUMERO, RTRIM(coi.DESCOBRADOR) AS DESCRIPCION " & vbCrLf & _
              " FROM CAJAEGRESOS CE " & vbCrLf & _
              " INNER JOIN CAJAINGRESOS ci ON CI.CODINGRESO = CE.CODINGRESOTRANSF " & vbCrLf & _
              " inner join CAJA cai on Ci.NUMCAJA  = cai.NUMCAJA " & vbCrLf & _
              " INNER JOIN COBRADOR COi ON COi.CODCOBRADOR = CAi.CODCOBRADOR " & vbCrLf & _
              " WHERE CAi.CODPLANCUENTA Is NULL" & vbCrLf & _
              " AND CE.CODINGRESOTRANSF IS NOT NULL and coi.CODCOBRADOR = cai.CODCOBRADOR   " & vbCrLf & _
              " AND coi.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "Ci.FECINGRESO")
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the collection methods used by transfer egresses whose combination of source cash box
    ''' and method has no account in CUENTACAJA. OBSERVACION adds the box number and the cobrador to
    ''' each row.
    ''' </summary>
    Public Function VerificaFormaDeCobroCajaEgreso(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' CUENTACAJA is left-joined on NUMCAJA and CODFORCOBRO. "CC.CODPLANCUENTA IS NULL"
        ' therefore catches both a missing CUENTACAJA row and a row with an empty account. Here
        ' the box is the egress box CE.NUMCAJA, and "FECHA" becomes CE.FECHAMOVIMIENTO.
        sql = "SELECT DISTINCT RTRIM(FC.NUMFORCOBRO) AS NUMERO, (RTRIM(FC.DESFORCOBRO)) AS DESCRIPCION,  (RTRIM(C.NUMEROCAJA)+' '+RTRIM(COB.DESCOBRADOR)) AS OBSERVACION " & _
              " FROM CAJAEGRESOS CE " & _
              " INNER JOIN TIPOFORMACOBRO FC ON FC.CODFORCOBRO = CE.CODFORCOBRO " & _
              " INNER JOIN CAJAINGRESOS CI ON CE.CODINGRESOTRANSF = CI.CODINGRESO " & _
              " INNER JOIN CAJA C ON C.NUMCAJA = CE.NUMCAJA " & _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = C.CODSUCURSAL " & _
              " INNER JOIN COBRADOR COB ON COB.CODCOBRADOR = C.CODCOBRADOR " & _
              " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CE.NUMCAJA AND CC.CODFORCOBRO = CE.CODFORCOBRO " & _
              " WHERE CC.CODPLANCUENTA IS NULL " & _
              " AND CE.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "CE.FECHAMOVIMIENTO")
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same check as VerificaFormaDeCobroCajaEgreso, but the box whose CUENTACAJA is checked is the
    ''' receiving one, CI.NUMCAJA. "FECHA" maps to CI.FECINGRESO.
    ''' </summary>
    Public Function VerificaFormaDeCobroCajaIngreso(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(FC.NUMFORCOBRO) AS NUMERO, (RTRIM(FC.DESFORCOBRO)) AS DESCRIPCION,  (RTRIM(C.NUMEROCAJA)+' '+RTRIM(COB.DESCOBRADOR)) AS OBSERVACION " & _
              " FROM CAJAEGRESOS CE " & _
              " INNER JOIN TIPOFORMACOBRO FC ON FC.CODFORCOBRO = CE.CODFORCOBRO " & _
              " /*INNER JOIN CAJAFACTURASCREDITO FCC ON FCC.CODCOBRANZA = CO.CODCOBRANZA */" & _
              " INNER JOIN CAJAINGRESOS CI ON CE.CODINGRESOTRANSF = CI.CODINGRESO " & _
              " INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = C.CODSUCURSAL " & _
              " INNER JOIN COBRADOR COB ON COB.CODCOBRADOR = C.CODCOBRADOR " & _
              " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = CE.CODFORCOBRO " & _
              " WHERE CC.CODPLANCUENTA IS NULL " & _
              " AND CE.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "CI.FECINGRESO")
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the collection methods in CAJAFORMACOBRO for cash incomes that paid company sales with
    ''' ESTADO other than 5, when the box and method pair has no CUENTACAJA account. An income tied
    ''' to several invoices yields one row per distinct method and box.
    ''' </summary>
    Public Function VerificaFormaDeCobroVentasCaja(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' condiciones is appended after the CUENTACAJA test and just before ORDER BY OBSERVACION.
        ' It may use V, S, CI, C, CO, FC, TFC or CC, and it must not add its own ordering.
        sql = " SELECT DISTINCT RTRIM(TFC.NUMFORCOBRO) AS NUMERO, (RTRIM(TFC.DESFORCOBRO)) AS DESCRIPCION, " & _
              " (RTRIM(C.NUMEROCAJA)+' '+RTRIM(CO.DESCOBRADOR)) AS OBSERVACION " & _
              " FROM CAJAFORMACOBRO CFC " & _
              " INNER JOIN CAJAINGRESOS CI ON CFC.CODINGRESO = CI.CODINGRESO " & _
              " INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & _
              " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & _
              " INNER JOIN CAJAFACTURASCOBRADAS FC ON CI.CODINGRESO = FC.CODINGRESO " & _
              " INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " & _
              " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " & _
              " INNER JOIN TIPOFORMACOBRO TFC ON CFC.CODFORCOBRO = TFC.CODFORCOBRO " & _
              " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = CFC.CODFORCOBRO " & _
              " WHERE V.ESTADO <> 5 " & _
              " AND V.CODEMPRESA = " & codEmpresa & "  " & _
              " AND CC.CODPLANCUENTA IS NULL " & condiciones & _
              "  ORDER BY OBSERVACION"
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Lists the two expense types with NUMTIPOGASTODET 'DCP' or 'DCN' when they have no
    ''' CODPLANCUENTA for the company. The query reads TIPOGASTODET directly, so a type is flagged
    ''' even if no purchase uses it.
    ''' </summary>
    Public Function VerificaGastosDiferenciaCambio(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(T.NUMTIPOGASTODET) AS NUMERO, RTRIM(T.DESTIPOGASTODET) AS DESCRIPCION" & _
        " FROM TIPOGASTODET T WHERE T.CODPLANCUENTA IS NULL AND (NUMTIPOGASTODET = 'DCP' OR NUMTIPOGASTODET = 'DCN')" & _
        " AND T.CODEMPRESA = " & codEmpresa & " "

        Try
            da = New SqlDataAdapter(sql, cnn)
            dt.Rows.Clear()
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the collection methods of company collections that reached a cash income through
    ''' CAJAFACTURASCREDITO, when that income's box and method pair has no CUENTACAJA account. Rows
    ''' are sorted by the box-and-cobrador text in OBSERVACION.
    ''' </summary>
    Public Function VerificaFormaDeCobroCaja(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' CAJAFACTURASCREDITO is matched on both CODCOBRANZA and CODFORCOBRO, so a collection is
        ' tied only to the income rows recorded for the same method. The CUENTACAJA lookup
        ' likewise pairs CI.NUMCAJA with CO.CODFORCOBRO.
        sql = "SELECT DISTINCT RTRIM(FC.NUMFORCOBRO) AS NUMERO, (RTRIM(FC.DESFORCOBRO)) AS DESCRIPCION, " & _
              " (RTRIM(C.NUMEROCAJA)+' '+RTRIM(COB.DESCOBRADOR)) AS OBSERVACION " & _
              " FROM COBRANZAS CO " & _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = CO.CODSUCURSAL " & _
              " INNER JOIN TIPOFORMACOBRO FC ON FC.CODFORCOBRO = CO.CODFORCOBRO " & _
              " INNER JOIN CAJAFACTURASCREDITO FCC ON FCC.CODCOBRANZA = CO.CODCOBRANZA AND FCC.CODFORCOBRO = CO.CODFORCOBRO   " & _
              " INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & _
              " INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & _
              " INNER JOIN COBRADOR COB ON COB.CODCOBRADOR = C.CODCOBRADOR " & _
              " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = CO.CODFORCOBRO " & _
              " WHERE CC.CODPLANCUENTA IS NULL " & _
              " AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones & _
              " ORDER BY OBSERVACION"
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
    ''' <summary>
    ''' Lists the company collections that have a CAJAFACTURASCREDITO row with no CODINGRESO yet.
    ''' NUMERO is the voucher number, DESCRIPCION the trimmed collection date and OBSERVACION the
    ''' collection method, and rows are ordered by method.
    ''' </summary>
    Public Function VerificaIngresoCaja(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dt = New DataTable("dt")
        dt.Rows.Clear()
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' The inner join requires a CAJAFACTURASCREDITO row, so collections with no such row are
        ' not listed at all. Only rows whose codingreso is NULL survive the WHERE.
        sql = "SELECT DISTINCT RTRIM(co.numcomprobante) AS NUMERO, (RTRIM(co.fechacobro)) AS DESCRIPCION, " & _
              " RTRIM(FC.DESFORCOBRO) AS OBSERVACION " & _
              " FROM COBRANZAS CO " & _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = CO.CODSUCURSAL " & _
              " INNER JOIN TIPOFORMACOBRO FC ON FC.CODFORCOBRO = CO.CODFORCOBRO " & _
              " INNER JOIN CAJAFACTURASCREDITO FCC ON FCC.CODCOBRANZA = CO.CODCOBRANZA AND FCC.CODFORCOBRO = CO.CODFORCOBRO  " & _
              "  WHERE fcc.codingreso is null " & _
              " AND CO.CODEMPRESA = " & codEmpresa & " " & condiciones & _
              " ORDER BY OBSERVACION"
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try
        Return (dt)
    End Function
End Class
