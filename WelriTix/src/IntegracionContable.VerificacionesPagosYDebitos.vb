Imports BD.ABD
Imports System.Data.SqlClient
Imports GarnoVio.LibroVentas
Imports SentLibroCompra.LibroCompra
Imports SentParametros.Funciones
Imports System.Math
Imports Funcion.Tipos
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Tipos de Pago"

    ''' <summary>
    ''' Verifica que Tipos de Pago no tengan asociado un Plan de Cuenta.
    ''' </summary>
    ''' <param name="codEmpresa">Codigo de Empresa.</param>
    ''' <param name="dt">Datatable a devolver.</param>
    ''' <remarks>Si existe un Tipo de Pago sin un Plan de Cuenta asociado no se ejecuta la Integracion Contable</remarks>
    Public Sub VerificaTipoPago(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        sql = "SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " & vbCrLf & _
        "FROM PAGANZAS P, TIPOPAGO TP, SUCURSAL SU " & vbCrLf & _
        "WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
        "AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
        "AND TP.CODPLANCUENTA IS NULL " & vbCrLf & _
        "AND P.CODEMPRESA = " & codEmpresa & " " & condiciones
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub
#End Region

#Region "Cargas de los Debitos"
    ''' <summary>
    ''' Verifica los Cheques emitidos de Paganzas sin asiento que no tengan un Debito asociado.
    ''' </summary>
    ''' <param name="codEmpresa">Codigo de Empresa.</param>
    ''' <param name="condiciones">Condiciones adicionales de la consulta.</param>
    ''' <param name="dt">Datatable a devolver.</param>
    Public Sub VerificaCargaDebitos(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal dt As DataTable)
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        sql = "SELECT CH.NUMEROCHEQUE AS NUMERO, 'RECIBO Nº:' + P.NUMCOMPROBANTE AS DESCRIPCION " & vbCrLf & _
            "FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, CHEQUEEMITIDO CH, SUCURSAL SU  " & vbCrLf & _
            "WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
            "AND P.CODPROVEEDOR = PR.CODPROVEEDOR  " & vbCrLf & _
            "AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
            "AND P.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            "AND TP.NUMTIPOPAGO = 'CHE' " & vbCrLf & _
            "AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & "AND P.CODPAGANZAS =  CH.CODPAGANZAS " & vbCrLf & _
            "AND (SELECT COUNT(D.CODDEBITO) FROM DEBITOS D WHERE D.CODBANCO = CH.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA) = 0 "
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub
#End Region

 
End Class
End Namespace
