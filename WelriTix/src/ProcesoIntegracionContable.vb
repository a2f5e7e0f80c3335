' Holds the shared database objects, accounting parameters and running amounts used by the
' accounting integration process, and reads one configuration value per company. Fields such as
' the readers and commands are class-level, so calls that use them share state.
Imports BD.ABD
Imports System.Data.SqlClient
Imports Funcion.Funcion
Imports GarnoVio.LibroVenta
Imports SentAuditoria.Auditoria
Imports SentLibroCompra

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

    Private ser As BD.ABD
    Private cnn As SqlConnection
    Private cnn1 As SqlConnection
    Private cnn2 As SqlConnection
    Private cmd As New SqlCommand
    Private cmd1 As New SqlCommand
    Private cmd3 As New SqlCommand
    Private myTrans As SqlTransaction
    Public detalleDevolucion As Boolean
    Private dr As SqlDataReader
    Private dr1 As SqlDataReader
    Private da As SqlDataAdapter
    Private dt As DataTable
    Private sql As String
    Private sql1 As String
    Private sentFuncion As New Funcion.Funcion
    Private garnoVio As New GarnoVio.LibroVenta
    Private auditoria As New SentAuditoria.Auditoria
    Public sucursal As String
    Public fechaDesde As String
    Public fechaHasta As String
    Public fechaasiento As String
    Public cenCosto As Long
    Public cuentaIva As String
    Public cuentaD As Long
    Public cuentaH As Long
    Public codTipoGastoDet As Long
    Public comentarioD As String
    Public comentarioH As String
    Public tipoIva As Long
    Public codIva As Long
    Public porcentajeIva As String
    Public coheficienteIva As String
    Dim importeExenta As String
    Dim importeGravada As String
    Dim importeIva As String
    Dim importeRetencion As String
    Dim importeBaseImponible As String
    Dim impuesto As String
    Dim importeDebe As String
    Dim importeHaber As String
    Dim cotizacion1 As String
    Dim cotizacion2 As String

    ''' <summary>
    ''' Fetches the company's parameter row through ConParametros and returns the column named by
    ''' parametro as a string. Any exception while fetching or reading is swallowed, so callers
    ''' cannot tell a failure from a missing value.
    ''' </summary>
    Public Function CargarParametrosContables(ByVal codEmpresa As Long, ByVal parametro As String) As String

        Dim conParametros As New SentParametros.ConParametros
        Dim resultado As String

        Try
            dr1 = conParametros.BuscarParametro(codEmpresa)
            Try
                While dr1.Read
                    ' Column names are matched upper-cased. Each row overwrites resultado, so with
                    ' several rows the last one's value is returned.
                    resultado = CStr(dr1.Item(parametro.ToUpper))
                End While
            Catch ex As Exception

            Finally
                ' Closing here, even after a read error, leaves the shared dr1 field without an
                ' open reader.
                dr1.Close()
            End Try
        Catch ex As Exception

        End Try
        ' Nothing is returned when no row was read or the first read failed.
        Return resultado

    End Function


End Class
End Namespace
