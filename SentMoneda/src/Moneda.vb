' Reads and writes rows of the MONEDA table in SQL Server, each call scoped by a company code.
' Each method except MonedasRecorrer opens its own connection through ser.Abrir and releases it
' through ser.Cerrar. Insertar and Modificar share the same priority step: when the row is saved
' with PRIORIDAD 1, sentFuncion is consulted and updated before the row itself is written. The
' connection, command, adapter, dataset, SQL text and date string are instance fields that every
' call overwrites.
Imports System
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class Moneda

    Dim sql As String
    Dim ser As New BD.ABD()
    Dim sentFuncion As New Funcion.Funcion()
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim strFecha As String
    ''' <summary>
    ''' Culture used only to parse the current time before it is stored in FECGRA.
    ''' </summary>
    Dim formato As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("es-PY", True)
    Private fecha As New DateTime
    Dim fechaSistema As New DateTime


    ''' <summary>
    ''' The codMoneda argument is discarded and replaced by the value MaximoMas1 returns for
    ''' CODMONEDA. The result is the key that was written, or 0 when the insert fails.
    ''' </summary>
    Function Insertar(ByVal codMoneda As Integer, ByVal codUsuario As Integer, ByVal codEmpresa As String, ByVal numMoneda As String, _
    ByVal desMoneda As String, ByVal prioRidad As Integer, ByVal decimales As Integer, ByVal Simbolo As String) As Integer

        cnn = New SqlConnection()

        ' convirtiendo fecha corecto para guardar en el SQL SERVER
        cnn = ser.Abrir()
        codMoneda = sentFuncion.MaximoMas1("CODMONEDA", "MONEDA", cnn)


        ' A result of 0 is turned into 1, so 0 remains free to signal failure to the caller.
        If codMoneda = 0 Then
            codMoneda = 1
        End If

        ' The priority call happens before the insert and outside the Try, so it has already run
        ' even if the insert later fails.
        If prioRidad = 1 Then
            If sentFuncion.ExistePrioridad("MONEDA", "CODMONEDA", codEmpresa, "codempresa", "prioridad") Then
                sentFuncion.EstablerPrioridad("MONEDA", codUsuario, codEmpresa, _
                "CODUSUARIO", "FECGRA", "codempresa", "prioridad")

            End If
        End If


        ' Now is turned into text and parsed back with the es-PY culture. strFecha then holds that
        ' DateTime converted to a string, and that string is what gets written to FECGRA.
        fechaSistema = DateTime.Parse(Now, formato)

        strFecha = fechaSistema

        Try
            sql = ""

            sql = "INSERT INTO MONEDA(CODMONEDA, CODUSUARIO, CODEMPRESA, NUMMONEDA, DESMONEDA, FECGRA, PRIORIDAD, DECIMALES, SIMBOLO) VALUES( @CODMONEDA, @CODUSUARIO, @CODEMPRESA, @NUMMONEDA, @DESMONEDA, @FECGRA, @PRIORIDAD, @DECIMALES, @SIMBOLO )"


            cmd = New SqlCommand(sql, cnn)
            ' Numeric codes are sent as strings. Each If(x, "") sends an empty string when the
            ' argument is Nothing.
            cmd.Parameters.AddWithValue("@CODMONEDA", CStr(codMoneda))
            cmd.Parameters.AddWithValue("@CODUSUARIO", CStr(codUsuario))
            cmd.Parameters.AddWithValue("@CODEMPRESA", If(codEmpresa, ""))
            cmd.Parameters.AddWithValue("@NUMMONEDA", If(numMoneda, ""))
            cmd.Parameters.AddWithValue("@DESMONEDA", If(desMoneda, ""))
            cmd.Parameters.AddWithValue("@FECGRA", If(strFecha, ""))
            cmd.Parameters.AddWithValue("@PRIORIDAD", CStr(prioRidad))
            cmd.Parameters.AddWithValue("@DECIMALES", decimales)
            cmd.Parameters.AddWithValue("@SIMBOLO", If(Simbolo, ""))
            cmd.ExecuteNonQuery()
        Catch
            ' Any exception returns 0. The Finally block still closes the connection before the
            ' method returns.
            Return 0

        Finally
            'Cerramos la conexion
            ser.Cerrar(cnn)
        End Try


        Return codMoneda
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even when no row has the trimmed key, because the
    ''' affected-row count is ignored.
    ''' </summary>
    Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean

        cnn = ser.Abrir()

        sql = ""
        Try
            sql = "DELETE FROM MONEDA WHERE CODMONEDA = @CODMONEDA"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODMONEDA", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch e As Exception
            Return False

        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the row by codMoneda and overwrites every other column, including CODEMPRESA and
    ''' FECGRA. Returns False on any exception.
    ''' </summary>
    Function Modificar(ByVal codMoneda As Integer, ByVal codUsuario As Integer, ByVal codEmpresa As String, ByVal numMoneda As String, _
    ByVal desMoneda As String, ByVal Prioridad As Integer, ByVal decimales As Integer, ByVal Simbolo As String) As Boolean
        cnn = New SqlConnection()

        cnn = ser.Abrir()

        ' convirtiendo fecha corecto para guardar en el SQL SERVER
        fechaSistema = DateTime.Parse(Now, formato)

        strFecha = fechaSistema

        If Prioridad = 1 Then
            If sentFuncion.ExistePrioridad("MONEDA", "CODMONEDA", codEmpresa, "codempresa", "prioridad") Then
                sentFuncion.EstablerPrioridad("MONEDA", codUsuario, codEmpresa, _
                "CODUSUARIO", "FECGRA", "codempresa", "prioridad")

            End If
        End If

        Try
            sql = ""
            sql = "UPDATE MONEDA SET CODUSUARIO = @CODUSUARIO, CODEMPRESA = @CODEMPRESA, NUMMONEDA = @NUMMONEDA, DESMONEDA = @DESMONEDA, FECGRA = @FECGRA, PRIORIDAD = @PRIORIDAD, DECIMALES = @DECIMALES, SIMBOLO = @SIMBOLO WHERE CODMONEDA=@CODMONEDA"

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODUSUARIO", CStr(codUsuario))
            cmd.Parameters.AddWithValue("@CODEMPRESA", If(codEmpresa, ""))
            ' A space is appended, so a Nothing value is stored as " ". The reads below rtrim
            ' NUMMONEDA, which strips that space again.
            cmd.Parameters.AddWithValue("@NUMMONEDA", numMoneda & " ")
            cmd.Parameters.AddWithValue("@DESMONEDA", If(desMoneda, ""))
            cmd.Parameters.AddWithValue("@FECGRA", If(strFecha, ""))
            cmd.Parameters.AddWithValue("@PRIORIDAD", CStr(Prioridad))
            cmd.Parameters.AddWithValue("@DECIMALES", decimales)
            cmd.Parameters.AddWithValue("@SIMBOLO", If(Simbolo, ""))
            cmd.Parameters.AddWithValue("@CODMONEDA", CStr(codMoneda))
            cmd.ExecuteNonQuery()
        Catch e As Exception
            Return False

        Finally
            'Cerramos la conexion
            ser.Cerrar(cnn)
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Returns one table holding the CODMONEDA of every row for the company. Fill loads every row
    ''' before the connection is closed, so the DataSet stays usable afterwards.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Integer) As DataSet
        cnn = New SqlConnection()

        cnn = ser.Abrir()
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CODMONEDA FROM MONEDA WHERE CODEMPRESA = " & codigo_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Integer) As DataSet

        cnn = New SqlConnection()
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""


        ' Filters on both key and company, so the table has no rows when the key belongs to
        ' another company. The text columns come back right-trimmed.
        sql = "SELECT CODUSUARIO, rtrim(DESMONEDA) as DESMONEDA, rtrim(NUMMONEDA) as NUMMONEDA, FECGRA, PRIORIDAD, DECIMALES, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA WHERE CODMONEDA = " & codigo_de_busqueda & " AND CODEMPRESA = " & codigo_empresa & ""
        da = New Data.SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Replaces ser with a fresh instance before opening the connection.
    ''' </summary>
    Public Function MonedasRecorrer(ByVal Codigo_de_Empresa As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "select * from moneda where codempresa =  " & Codigo_de_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            ' The reader needs the connection to stay open, so the caller must close the reader,
            ' which also closes the connection.
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

            Return dr

        Catch
            ' If the command fails, the connection is closed here and the exception is passed on
            ' to the caller.
            ser.Cerrar(cnn)
            Throw
        Finally

        End Try


    End Function

    Public Function ComBoMonedas(ByVal Codigo_De_Empresa As Integer) As DataSet

        'Abrimos coneccion con la clase servidor
        cnn = New SqlConnection()

        cnn = ser.Abrir()

        da = New SqlDataAdapter

        sql = ""


        ' Rows come back sorted by ascending PRIORIDAD. For example, a row with 1 is listed before
        ' rows with 2 or 3.
        sql = "SELECT  CODMONEDA, CODUSUARIO, CODEMPRESA, rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA, FECGRA, PRIORIDAD, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA WHERE codempresa = " & Codigo_De_Empresa & " ORDER BY prioridad"
        da = New Data.SqlClient.SqlDataAdapter(sql, cnn)

        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        cnn.Close()

        Return ds

    End Function

End Class
