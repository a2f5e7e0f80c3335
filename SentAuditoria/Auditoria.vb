Imports System.Data.SqlClient

''' <summary>
''' Rastro de auditoría de los procesos de integración: una fila en AUDITORIA por cada corrida.
''' La fila se graba con la conexión y la transacción del comando del llamador, de modo que se
''' confirma o se deshace junto con el proceso.
''' </summary>
Public Class Auditoria

    Public Sub InsertarMovimiento(ByVal accion As String, ByVal sucursal As String, ByVal detalle As String, _
        ByVal dato1 As String, ByVal dato2 As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
        ByVal fechaAsiento As String, ByVal fechaHora As Object, ByVal rango As String, ByVal valor As Object, _
        ByVal cantidad As Object, ByVal tipoDocumento As Integer, ByVal estado As Integer, ByVal formulario As Integer, _
        ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)

        Dim cmdAuditoria As New SqlCommand("INSERT INTO AUDITORIA(ACCION, SUCURSAL, DETALLE, DATO1, DATO2, COTIZACION1, COTIZACION2, " & _
            "FECHAASIENTO, FECHAHORA, RANGO, VALOR, CANTIDAD, TIPODOCUMENTO, ESTADO, FORMULARIO, CODUSUARIO, CODEMPRESA, FECGRA) " & _
            "VALUES(@ACCION, @SUCURSAL, @DETALLE, @DATO1, @DATO2, @COTIZACION1, @COTIZACION2, @FECHAASIENTO, @FECHAHORA, @RANGO, " & _
            "@VALOR, @CANTIDAD, @TIPODOCUMENTO, @ESTADO, @FORMULARIO, @CODUSUARIO, @CODEMPRESA, GETDATE())", cmd.Connection, cmd.Transaction)
        cmdAuditoria.Parameters.AddWithValue("@ACCION", If(accion, ""))
        cmdAuditoria.Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
        cmdAuditoria.Parameters.AddWithValue("@DETALLE", If(detalle, ""))
        cmdAuditoria.Parameters.AddWithValue("@DATO1", If(dato1, ""))
        cmdAuditoria.Parameters.AddWithValue("@DATO2", If(dato2, ""))
        cmdAuditoria.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
        cmdAuditoria.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
        cmdAuditoria.Parameters.AddWithValue("@FECHAASIENTO", If(fechaAsiento, ""))
        cmdAuditoria.Parameters.AddWithValue("@FECHAHORA", CStr(fechaHora))
        cmdAuditoria.Parameters.AddWithValue("@RANGO", If(rango, ""))
        cmdAuditoria.Parameters.AddWithValue("@VALOR", CStr(valor))
        cmdAuditoria.Parameters.AddWithValue("@CANTIDAD", CStr(cantidad))
        cmdAuditoria.Parameters.AddWithValue("@TIPODOCUMENTO", tipoDocumento)
        cmdAuditoria.Parameters.AddWithValue("@ESTADO", estado)
        cmdAuditoria.Parameters.AddWithValue("@FORMULARIO", formulario)
        cmdAuditoria.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
        cmdAuditoria.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
        cmdAuditoria.ExecuteNonQuery()
    End Sub

End Class

''' <summary>Tipo de documento que registra la auditoría.</summary>
Public Enum NumDocumento
    recibo = 1
End Enum

''' <summary>Estado del documento auditado.</summary>
Public Enum EstadoDocumento
    Activo = 0
End Enum

''' <summary>Pantalla o proceso que graba la auditoría.</summary>
Public Enum FormularioLlamador
    IntegracionContable = 0
End Enum
