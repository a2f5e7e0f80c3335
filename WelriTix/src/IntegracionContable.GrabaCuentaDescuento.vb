' Sets the company's discount-obtained account in CONPARAMETRO to the PLANCUENTAS code whose
' number matches numcuenta, returning True on success and False after showing the error.
Imports BD
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

    Public Function GrabaCuentaDescuento(ByVal codEmpresa As Long, ByVal numcuenta As String) As Boolean

        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        ' When no account number matches, the subquery yields NULL, which clears the setting
        ' instead of leaving it unchanged.
        sql = "UPDATE CONPARAMETRO SET CUENTADESCUENTOOBTENIDO = " & vbCrLf & _
        " (SELECT CODPLANCUENTA FROM PLANCUENTAS WHERE NUMPLANCUENTA =  @numcuenta AND CODEMPRESA = " & codEmpresa & " ) " & vbCrLf & _
        "WHERE CODEMPRESA = " & codEmpresa & " "

        Try
            cmd.CommandText = sql
            cmd.Connection = cnn
            cmd.CommandTimeout = 300000
            cmd.Parameters.Clear()
            ' Nothing is sent as DBNull, which matches no account.
            cmd.Parameters.AddWithValue("@numcuenta", If(numcuenta, CObj(DBNull.Value)))
            cmd.ExecuteNonQuery()
            Return (True)
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return (False)
        Finally
            ' Closes the connection after success and after failure alike.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
