Imports System.Data.SqlClient


Namespace WelriTix
Partial Public Class IntegracionContable


    ''' <summary>
    ''' Fills dt with cheque payments that have not yet been posted. Each row holds the cheque
    ''' number and 'RECIBO Nº:' plus the receipt number, for payment types whose NUMTIPOPAGO starts
    ''' with CHE. Payments with a MOVIASIENTOMOVI row, or a DEBITOS row for the same bank and cheque
    ''' number, are left out. condiciones sits between clauses with no space after it, so it must be
    ''' empty or start with AND and end with a space. Rows are appended to dt.
    ''' </summary>
    Public Sub VerificaCargaDebitos(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CH.NUMEROCHEQUE AS NUMERO, 'RECIBO Nº:' + P.NUMCOMPROBANTE AS DESCRIPCION " & _
        "FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, CHEQUEEMITIDO CH, SUCURSAL SU " & _
        " WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
        " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
        "AND P.CODEMPRESA = " & codEmpresa & " " & _
        "AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & _
        "AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M " & _
        "WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & "AND P.CODPAGANZAS =  CH.CODPAGANZAS " & _
        "AND (SELECT COUNT(D.CODDEBITO) FROM DEBITOS D " & _
        "WHERE D.CODBANCO = CH.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA) = 0 "

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub

End Class
End Namespace
