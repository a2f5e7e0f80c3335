Imports System.Data.SqlClient

''' <summary>
''' Parámetros contables de la empresa (tabla CONPARAMETRO).
''' </summary>
Public Class ConParametros

    Dim ser As New BD.ABD

    ''' <summary>
    ''' Lector sobre la fila de CONPARAMETRO de la empresa. Al cerrar el lector se cierra también
    ''' su conexión.
    ''' </summary>
    Public Function BuscarParametro(ByVal codEmpresa As Long) As SqlDataReader
        Dim cnn As SqlConnection = ser.Abrir()
        Dim cmd As New SqlCommand("SELECT * FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA", cnn)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

End Class
