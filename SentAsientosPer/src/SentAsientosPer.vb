Partial Public Class SentAsientosPer
    Dim funcion As New Funcion.Funcion
    Dim sentAuditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    ''' <summary>
    ''' The connection and command are created once per instance and shared by every method of this
    ''' partial class, so calls on one instance reuse the same objects.
    ''' </summary>
    Dim sqlc As New SqlClient.SqlConnection
    Dim cmd As New SqlClient.SqlCommand
    Dim myTrans As SqlClient.SqlTransaction

    Dim sql As String
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dt As New DataTable
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter

    ''' <summary>
    ''' Starts as Nothing, unlike sqlc, which is created with the instance.
    ''' </summary>
    Dim cnn As SqlClient.SqlConnection
End Class
