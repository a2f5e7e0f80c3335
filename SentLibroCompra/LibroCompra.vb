Imports System.Data.SqlClient

''' <summary>
''' Libro de compras: numeración de las compras que se integran a la contabilidad (CONCOMPRAS).
''' </summary>
Public Class LibroCompra

    Dim ser As New BD.ABD

    ''' <summary>
    ''' Siguiente NUMCOMPRA de la empresa dentro de su periodo fiscal (CONPARAMETRO.INICIO a FIN),
    ''' con una conexión propia para que el llamador pueda mantener abierta la suya. La primera
    ''' compra del periodo, o una lectura fallida, da 1.
    ''' </summary>
    Public Function NuevaCompra(ByVal codEmpresa As Long) As Long
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand("SELECT ISNULL(MAX(C.NUMCOMPRA), 0) FROM CONCOMPRAS C, CONPARAMETRO PA " & _
                "WHERE C.CODEMPRESA = @CODEMPRESA AND PA.CODEMPRESA = @CODEMPRESA AND C.FECCOMPROBANTE BETWEEN PA.INICIO AND PA.FIN", cnn)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            Return CLng(cmd.ExecuteScalar()) + 1
        Catch
            Return 1
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
