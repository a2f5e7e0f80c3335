' Runs the sales-stock accounting integration by executing the stored procedure
' PA_PROCESAR_REGISTROS inside a named, read-committed transaction, then returns a message for the
' user. Empty date and branch bounds become a "NULL" marker that is later turned into SQL NULL.
' The class-level fields cmd, ser, cnn, myTrans, dr and sql are reassigned on each call, so no
' state is carried over from earlier calls. On success the transaction is committed. On any
' failure the exception is shown, the transaction is rolled back by name and an error message is
' returned.
Imports System.Data.SqlClient
Imports BD
Imports GarnoVio
Imports SentAuditoria
Imports funciones
Imports SentLibroCompra
Imports SentParametros


Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

    Public Function VentasStockFormaCobro(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal CodCentroCosto As Long, ByVal FechaDesde As String, ByVal FechaHasta As String,
                                     ByVal SucursalDesde As String, ByVal SucursalHasta As String, ByVal numTipoCliente As String, ByVal DesdeSucursal As String, ByVal HastaSucursal As String,
                                     ByVal desdeFecha As String, ByVal hastaFecha As String) As String
        Dim retorno As String
        Dim [lib] As New LibroVenta
        Dim codOperador As Long
        Dim codDocumento, cont As Integer
        Dim cabeceratributo As String = ""

        Dim tributos As String
        Dim cabecera As String = ""

        ' The "NULL" marker decides which SQL text is built below and which parameters are bound
        ' to DBNull.
        If FechaDesde = "" Then
            FechaDesde = "NULL"
        End If

        If FechaHasta = "" Then
            FechaHasta = "NULL"
        End If

        If SucursalDesde = "" Then
            SucursalDesde = "NULL"
        End If

        If SucursalHasta = "" Then
            SucursalHasta = "NULL"
        End If

        Try
            cmd = New SqlCommand()
            ser = New ABD
            cnn = New SqlConnection()
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            sql = ""

            ' The literal NULL goes into the SQL text only when both branch bounds are empty. If
            ' just one is empty, for example SucursalDesde "" and SucursalHasta "5", the else
            ' branch runs, binding @SucursalDesde to DBNull and @SucursalHasta to "5".
            If (SucursalDesde = "NULL" And SucursalHasta = "NULL") Then

                ' Arguments are positional: dates, branches, company, user, decimals, client type,
                ' cost center and an empty string. Numeric values are concatenated into the text
                ' and text values are passed as parameters. The trailing select returns the
                ' procedure's return code as "mensaje".
                sql = " DECLARE @RV integer " _
                    & " EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS] " _
                    & " @FechaDesde, " _
                    & " @FechaHasta, " _
                    & " " & SucursalDesde & " , " _
                    & " " & SucursalHasta & " ,  " _
                    & codEmpresa & ", " _
                    & " " & codUsuario & ", " _
                    & " " & candecimalesimporte & " , " _
                    & " @NumTipoCliente, " _
                    & " " & CodCentroCosto & ", " + "''" _
                    & "  select @RV as mensaje " _
                    & " "
            Else
                sql = " DECLARE @RV integer" _
                    & " EXEC @RV = [DBO].[PA_PROCESAR_REGISTROS] " _
                    & " @FechaDesde, " _
                    & " @FechaHasta, " _
                    & " @SucursalDesde , " _
                    & " @SucursalHasta ,  " _
                    & codEmpresa & ", " _
                    & " " & codUsuario & ", " _
                    & " " & candecimalesimporte & " , " _
                    & " @NumTipoCliente, " _
                    & " " & CodCentroCosto & ", " + "''" _
                    & "  select @RV as mensaje " _
                    & " "
            End If
            cmd.Parameters.AddWithValue("@FechaDesde", If(FechaDesde = "NULL", DBNull.Value, CObj(FechaDesde)))
            cmd.Parameters.AddWithValue("@FechaHasta", If(FechaHasta = "NULL", DBNull.Value, CObj(FechaHasta)))
            cmd.Parameters.AddWithValue("@SucursalDesde", If(SucursalDesde = "NULL", DBNull.Value, CObj(SucursalDesde)))
            cmd.Parameters.AddWithValue("@SucursalHasta", If(SucursalHasta = "NULL", DBNull.Value, CObj(SucursalHasta)))
            ' A Nothing client type is sent as an empty string, not as NULL.
            cmd.Parameters.AddWithValue("@NumTipoCliente", If(numTipoCliente, ""))
            cmd.CommandText = sql
            cmd.CommandTimeout = 600000000
            dr = cmd.ExecuteReader()
            Dim sw As String
            sw = 0
            ' A failure while reading the result goes to the rollback, so the commit below
            ' does not run.
            Try
                dr.Read()
                sw = dr.Item("mensaje")
            Catch ex As Exception
                Throw
            Finally
                ' The reader has to be closed before Commit, because the connection cannot commit
                ' while a reader is still open on it.
                dr.Close()
            End Try

            retorno = "El proceso de integración de la fecha " & FechaDesde & " ha culminado satisfactoriamente!"

            myTrans.Commit()
            Return retorno

        Catch ex As Exception

            MsgBox(ex.ToString)
            Try
                ' Rolls back using the same name that was given to BeginTransaction.
                myTrans.Rollback("IntegracionContableVentas")

            Catch ex2 As Exception
                ' Both paths return the same message, and any failure of the rollback itself is
                ' not reported further.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

                End If
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after either Return, so the connection is closed on both success and failure.
            ser.Cerrar(cnn)
        End Try

    End Function
End Class
End Namespace
