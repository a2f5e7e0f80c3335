Public Class Cotizacion

#Region "Clases"
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
#End Region

#Region "Variables"
    Dim sql As String
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    Dim cnn As SqlClient.SqlConnection
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, fechaSistema As Date
#End Region

#Region "Utilidades"
    Public Function Insertar(ByVal fecha_movimiento As String,
                             ByVal codigo_moneda As Integer,
                             ByVal codigo_usuario As Integer,
                             ByVal codigo_empresa As Integer,
                             ByVal factor_venta As Long,
                             ByVal factor_cobro As Long) As Boolean
        'Instanciar conexion
        cnn = New SqlClient.SqlConnection
        'abrir conexion
        cnn = ser.Abrir
        'captura fecha del sistema
        fechaSistema = Date.Parse(Now, formato)
        ' FECGRA receives this text quoted inside the statement, so its layout is whatever CStr
        ' produces for a Date in the current culture.
        strFecha = CStr(fechaSistema)
        Try
            sql = ""
            sql = "INSERT INTO COTIZACION(" &
                  "FECHAMOVIMIENTO, " &
                  "CODMONEDA, " &
                  "CODUSUARIO, " &
                  "CODEMPRESA, " &
                  "FACTORVENTA, " &
                  "FACTORCOBRO, " &
                  "FECGRA) " &
                  "VALUES (@fecha, " &
                  codigo_moneda & ", " &
                  codigo_usuario & "," &
                  codigo_empresa & ", " &
                   factor_venta & ", " &
                   factor_cobro & ", '" &
                  strFecha & "' )"
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' If(fecha_movimiento, "") sends an empty string when the date is Nothing, so the row
            ' gets an empty varchar rather than NULL.
            cmd.Parameters.Add("@fecha", SqlDbType.VarChar).Value = If(fecha_movimiento, "")
            ' There is no Catch, so a failing insert reaches the caller after Finally closes the
            ' connection. True is returned only when execution completes.
            cmd.ExecuteNonQuery()
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function
    Public Function ExisteCotizacionDeHoy(ByVal fecha_movimiento As String,
                                          ByVal codigo_moneda As Integer,
                                          ByVal codigo_empresa As Integer) As Boolean
        ' The ser field is replaced by a fresh instance, and later calls on this object use it
        ' too.
        ser = New BD.ABD
        cnn = ser.Abrir

        sql = ""
        ' The same count is evaluated twice and returned as the text 'True' or 'False' in column
        ' Existe. For example, two matching rows give 2 > 0, which yields 'True'.
        sql = "select case when (SELECT count(*) as cantidad FROM cotizacion where codempresa = " & codigo_empresa &
              " and fechamovimiento = @fecha" &
              " and codmoneda = " & codigo_moneda &
              ") <= 0  then 'False' when (SELECT count(*) as cantidad FROM cotizacion where codempresa = " & codigo_empresa &
              " and fechamovimiento = @fecha" &
              " and codmoneda = " & codigo_moneda &
              ") > 0  then 'True' end as Existe "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.Add("@fecha", SqlDbType.VarChar).Value = If(fecha_movimiento, "")
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' The test compares against the string "True". The inner Finally closes the reader
                ' before the outer Finally closes the connection.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    Public Function Eliminar(ByVal fecha_movimiento As String,
                             ByVal codigo_moneda As Integer,
                             ByVal codigo_empresa As Integer) As Boolean
        cnn = ser.Abrir
        sql = ""
        Try
            sql = "DELETE FROM COTIZACION " &
                  "WHERE FECHAMOVIMIENTO = @fecha " &
                  "AND CODMONEDA = " & codigo_moneda &
                  " AND CODEMPRESA = " & codigo_empresa & ""
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' Unlike the other methods, the date is trimmed here. A Nothing date throws inside the
            ' Try, and the Catch turns that into False.
            cmd.Parameters.Add("@fecha", SqlDbType.VarChar).Value = fecha_movimiento.Trim
            cmd.ExecuteNonQuery()
        Catch
            ' Any exception becomes False, and the connection is still closed. A delete that
            ' matches zero rows still returns True.
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function
    Public Function Modificar(ByVal fecha_movimiento As String,
                             ByVal codigo_moneda As Integer,
                             ByVal codigo_usuario As Integer,
                             ByVal codigo_empresa As Integer,
                             ByVal factor_venta As Long,
                             ByVal factor_cobro As Long) As Boolean

        fechaSistema = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)
        'Instanciar conexion
        cnn = New SqlClient.SqlConnection
        'abrir conexion
        cnn = ser.Abrir
        'captura fecha del sistema
        fechaSistema = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)
        Try
            sql = ""
            ' Only the two factors and FECGRA change, while the key columns stay as they are. An
            ' update matching no row still returns True.
            sql = "UPDATE COTIZACION SET " &
                  "FACTORVENTA          = " & factor_venta & " , " &
                  "FACTORCOBRO          = " & factor_cobro & " , " &
                  "FECGRA               = '" & strFecha & "'                 " &
                  "WHERE CODEMPRESA     = " & codigo_empresa & " " &
                  "AND FECHAMOVIMIENTO = @fecha " &
                  "AND CODMONEDA =  " & codigo_moneda & ""
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.Add("@fecha", SqlDbType.VarChar).Value = If(fecha_movimiento, "")
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    Public Function CargarCotizacion(ByVal codigo_empresa As Integer,
                            ByVal codigo_moneda As Integer,
                            ByVal canDecimales As Integer) As DataSet
        cnn = New SqlClient.SqlConnection
        da = New SqlClient.SqlDataAdapter
        cnn = ser.Abrir()
        sql = ""
        ' Dates come back as text in style 103 (dd/mm/yyyy), and STR pads each factor to width 10
        ' with canDecimales decimals. For example, 7350.5 with 2 decimals gives "   7350.50". Rows
        ' are sorted newest first by the date cast to DATETIME.
        sql = "SELECT CONVERT(VARCHAR(10), " &
              "FECHAMOVIMIENTO, 103) AS FECHAMOVIMIENTO, " &
              "STR(FACTORVENTA, 10, " & canDecimales & " )" &
              "AS FACTORVENTA , " &
              "STR(FACTORCOBRO, 10, " & canDecimales & ") AS FACTORCOBRO " &
              "FROM COTIZACION " &
              "WHERE CODEMPRESA = " & codigo_empresa &
              " AND CODMONEDA = " & codigo_moneda &
              " ORDER BY CAST(FECHAMOVIMIENTO AS DATETIME) DESC"

        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        ' The caller gets the filled DataSet from the shared ds field. Its first table holds the
        ' rows.
        Return ds
    End Function


    Public Function DsRecuperarRegistro(ByVal codigo_de_empresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlClient.SqlDataAdapter
        Try
            ' Every CONPARAMETRO column is returned for the given company, unchanged.
            da = New SqlClient.SqlDataAdapter("SELECT * FROM CONPARAMETRO WHERE CODEMPRESA = " & codigo_de_empresa & "", cnn)
            ds = New DataSet
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
#End Region

End Class
