Imports System.Data.SqlClient

Partial Public Class SentAsientosPer

    ''' <summary>
    ''' Las cuentas de PRESTAMOCONFIGURACION sin las que EntregaPrestamoPer no genera asientos (interés
    ''' a vencer y a devengar) y que la empresa no tiene cargadas: una fila NUMERO/DESCRIPCION por cuenta.
    ''' </summary>
    Public Function VerificaPrestamoConfiguracion(ByVal codEmpresa As Long) As DataTable
        Dim tabla As New DataTable("dt")
        cnn = ser.Abrir()
        sql = "SELECT 'CTAINTERESAVENCER' AS NUMERO, 'Cuenta de Interés a Vencer' AS DESCRIPCION " & _
              "WHERE NOT EXISTS (SELECT 1 FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA AND CTAINTERESAVENCER IS NOT NULL) " & _
              "UNION ALL SELECT 'CTAINTERESADEVENGAR', 'Cuenta de Interés a Devengar' " & _
              "WHERE NOT EXISTS (SELECT 1 FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA AND CTAINTERESADEVENGAR IS NOT NULL)"
        Try
            da = New SqlDataAdapter(sql, cnn)
            da.SelectCommand.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            da.Fill(tabla)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return tabla
    End Function

End Class
