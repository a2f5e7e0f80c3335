' Runs a stored procedure that generates summary accounting entries for a date range, branch
' range, company, user and type, inside one snapshot transaction. Empty or "NULL" filters go to
' the procedure as database nulls. The command, connection, transaction and SQL text live in
' class-level fields, so calls must not overlap. On failure it shows the error, rolls back, and
' returns an error message rather than throwing.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data
Imports BD

Namespace WelriTix
Partial Public Class IntegracionContable
#Region "CONTABILIDAD"
    Public Function TraspasoContabilidadCajaResumen(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal FECHADESDE As String, ByVal FECHAHASTA As String, ByVal sucursaldesde As String, ByVal sucursalhasta As String, ByVal tipo As String) As String
        ' Empty inputs become the text "NULL". The date, branch and type parameters turn that text back
        ' into DBNull before sending.
        If (FECHADESDE = "") Then
            FECHADESDE = "NULL"
        End If
        If (FECHAHASTA = "") Then
            FECHAHASTA = "NULL"
        End If
        If (sucursaldesde = "") Then
            sucursaldesde = "NULL"
        End If
        If (sucursalhasta = "") Then
            sucursalhasta = "NULL"
        End If
        Try
            cmd = New SqlCommand
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' The transaction is named so the rollback below can target the same name. The
            ' database must allow snapshot isolation.
            myTrans = cnn.BeginTransaction(Data.IsolationLevel.Snapshot, "IntegracionResumenAsiento")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            sql = ""
            sql = " DECLARE @RV VARCHAR(500) " & vbCrLf
            sql = sql & " EXEC @RV = [DBO].[P_GeneracionAsientosResumenIngEgr] " & vbCrLf
            sql = sql & " @FechaDesde, " & vbCrLf
            sql = sql & " @FechaHasta, " & vbCrLf
            sql = sql & " @SucursalDesde , " & vbCrLf
            sql = sql & " @SucursalHasta , " & vbCrLf
            sql = sql & " @EmpCodigo, " & vbCrLf
            ' The empty string literal fills the procedure's seventh positional argument, between
            ' the user code and the type.
            sql = sql & " @UsuCodigo, '', @Tipo  "

            ' The time suffixes make the range cover whole days, from the start of the first date
            ' to the end of the last.
            cmd.Parameters.AddWithValue("@FechaDesde", If(FECHADESDE = "NULL", CObj(DBNull.Value), CObj(FECHADESDE & " 00:00:00")))
            cmd.Parameters.AddWithValue("@FechaHasta", If(FECHAHASTA = "NULL", CObj(DBNull.Value), CObj(FECHAHASTA & " 23:59:59")))
            cmd.Parameters.AddWithValue("@SucursalDesde", If(sucursaldesde = "NULL", CObj(DBNull.Value), CObj(sucursaldesde)))
            cmd.Parameters.AddWithValue("@SucursalHasta", If(sucursalhasta = "NULL", CObj(DBNull.Value), CObj(sucursalhasta)))
            cmd.Parameters.AddWithValue("@EmpCodigo", empCodigo)
            cmd.Parameters.AddWithValue("@UsuCodigo", usuCodigo)
            ' The type is nulled when it is Nothing or reads "null" in any case with surrounding
            ' spaces. An empty type is sent as an empty string.
            cmd.Parameters.AddWithValue("@Tipo", If(tipo Is Nothing OrElse tipo.Trim().ToUpperInvariant() = "NULL", CObj(DBNull.Value), CObj(tipo)))

            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999

            ' The procedure's return value stays inside the batch, so success means only that no
            ' exception was raised.
            cmd.ExecuteNonQuery()
            ' An empty date appears as "NULL" in this message.
            Dim cadena As String = "El proceso de integración del  " & FECHADESDE & " hasta el " & FECHAHASTA & " ha culminado satisfactoriamente!"
            myTrans.Commit()
            Return cadena
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionResumenAsiento")
            Catch ex2 As Exception
                ' If the rollback itself fails, its error is shown as well.
                If myTrans.Connection IsNot Nothing Then
                    MsgBox(ex2.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!  "
        Finally
            ' Runs on every path, including the returns inside Catch, so the connection is always
            ' handed back for closing.
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region
End Class
End Namespace
