Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Funciones comunes de consulta sobre las tablas de la empresa. Las búsquedas devuelven "0" o 0
''' cuando no encuentran nada. Los argumentos de campo y tabla pueden llevar texto SQL (una
''' condición delante del campo clave, un WHERE detrás de la tabla), por eso se concatenan.
''' </summary>
Public Class Funcion

#Region "Variables"
    Dim ser As New BD.ABD
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
#End Region

#Region "Consultas"
    ''' <summary>Primer valor de la consulta, o Nothing si no hay filas o falla.</summary>
    Private Function Valor(ByVal sql As String, ByVal ParamArray parametros() As Object) As Object
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cnn)
            For i As Integer = 0 To parametros.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(parametros(i), DBNull.Value))
            Next
            Dim resultado As Object = cmd.ExecuteScalar()
            If resultado Is DBNull.Value Then Return Nothing
            Return resultado
        Catch
            Return Nothing
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    Private Function Consulta(ByVal sql As String, ByVal ParamArray parametros() As Object) As DataSet
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            For i As Integer = 0 To parametros.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, If(parametros(i), DBNull.Value))
            Next
            Dim ds As New DataSet
            da.Fill(ds)
            Return ds
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>Valor de campo en la fila de tabla cuyo campoClave es valor; "0" si no existe.</summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoClave As String, ByVal valor As Object, ByVal codEmpresa As Long) As String
        Dim resultado As Object = Me.Valor("SELECT " & campo & " FROM " & tabla & " WHERE " & campoClave & " = @p0 AND CODEMPRESA = @p1", valor, codEmpresa)
        If resultado Is Nothing Then Return "0"
        Return CStr(resultado)
    End Function

    ''' <summary>Código interno (campoCodigo) de la fila cuyo campoNumero es valor; 0 si no existe.</summary>
    Public Function Validar_Tabla(ByVal campoCodigo As String, ByVal tabla As String, ByVal campoNumero As String, ByVal valor As Object, ByVal codEmpresa As Object) As Long
        Dim resultado As Object = Me.Valor("SELECT " & campoCodigo & " FROM " & tabla & " WHERE " & campoNumero & " = @p0 AND CODEMPRESA = @p1", valor, codEmpresa)
        If resultado Is Nothing Then Return 0
        Return CLng(resultado)
    End Function

    ''' <summary>Siguiente clave de la tabla (MAX + 1) sobre la conexión del llamador; 0 si la tabla está vacía.</summary>
    Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Long
        Dim cmd As New SqlCommand("SELECT MAX(" & campo & ") FROM " & tabla, cnn)
        Dim resultado As Object = cmd.ExecuteScalar()
        If resultado Is DBNull.Value Then Return 0
        Return CLng(resultado) + 1
    End Function

    ''' <summary>MAX(campo) de la tabla (que puede llevar su WHERE); 0 si no hay filas.</summary>
    Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
        Dim resultado As Object = Valor("SELECT MAX(" & campo & ") FROM " & tabla)
        If resultado Is Nothing Then Return 0
        Return CLng(resultado)
    End Function

    ''' <summary>Tabla "Table" con la columna NUMCODIGO de la fila cuyo campoCodigo es valorCodigo.</summary>
    Public Function DsRecorrerTabla(ByVal campoNumero As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal valorCodigo As String, ByVal codEmpresa As Long) As DataSet
        Return Consulta("SELECT " & campoNumero & " AS NUMCODIGO FROM " & tabla & " WHERE " & campoCodigo & " = @p0 AND CODEMPRESA = @p1", valorCodigo, codEmpresa)
    End Function

    ''' <summary>La fila predeterminada (prioridad 1) de la tabla para la empresa.</summary>
    Public Function Predeterminado(ByVal campoCodigo As String, ByVal campoNumero As String, ByVal campoDescripcion As String, ByVal tabla As String, ByVal codEmpresa As Long, ByVal campoPrioridad As String) As DataSet
        Return Consulta("SELECT " & campoCodigo & ", " & campoNumero & ", " & campoDescripcion & " FROM " & tabla & " WHERE CODEMPRESA = @p0 AND " & campoPrioridad & " = 1", codEmpresa)
    End Function

    Public Function ExistePrioridad(ByVal tabla As String, ByVal campoClave As String, ByVal codEmpresa As String, ByVal campoEmpresa As String, ByVal campoPrioridad As String) As Boolean
        Return CLng(If(Valor("SELECT COUNT(" & campoClave & ") FROM " & tabla & " WHERE " & campoEmpresa & " = @p0 AND " & campoPrioridad & " = 1", codEmpresa), 0)) > 0
    End Function

    ''' <summary>Quita la prioridad a todas las filas de la empresa, dejando usuario y fecha del cambio.</summary>
    Public Sub EstablerPrioridad(ByVal tabla As String, ByVal codUsuario As Integer, ByVal codEmpresa As String, ByVal campoUsuario As String, ByVal campoFecgra As String, ByVal campoEmpresa As String, ByVal campoPrioridad As String)
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand("UPDATE " & tabla & " SET " & campoPrioridad & " = 0, " & campoUsuario & " = @p0, " & campoFecgra & " = GETDATE() WHERE " & campoEmpresa & " = @p1", cnn)
            cmd.Parameters.AddWithValue("@p0", codUsuario)
            cmd.Parameters.AddWithValue("@p1", codEmpresa)
            cmd.ExecuteNonQuery()
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub
#End Region

#Region "Monedas y Periodo"
    ''' <summary>
    ''' Cotizaciones de la moneda en la fecha: Cotizacion1 la expresa en la moneda principal
    ''' (CONFIGURACION.MONEDA1) y Cotizacion2 en la segunda (MONEDA2). Cada moneda vale su último
    ''' FACTORVENTA (Compra: FACTORCOBRO) hasta la fecha; la principal vale 1; sin cotización, 0.
    ''' Los valores vuelven como texto con "." de miles y "," decimal.
    ''' </summary>
    Public Function Moneda_Cotizacion(ByVal codEmpresa As Long, ByVal codMoneda As Long, ByVal fecha As String) As DataSet
        Dim sql As String = "SELECT M.CODMONEDA, " & _
            "(SELECT TOP 1 C.FACTORVENTA FROM COTIZACION C WHERE C.CODEMPRESA = @p0 AND C.CODMONEDA = M.CODMONEDA AND C.FECHAMOVIMIENTO <= @p1 ORDER BY C.FECHAMOVIMIENTO DESC) AS VENTA, " & _
            "(SELECT TOP 1 C.FACTORCOBRO FROM COTIZACION C WHERE C.CODEMPRESA = @p0 AND C.CODMONEDA = M.CODMONEDA AND C.FECHAMOVIMIENTO <= @p1 ORDER BY C.FECHAMOVIMIENTO DESC) AS COMPRA, " & _
            "CASE WHEN M.CODMONEDA = F.MONEDA1 THEN 1 WHEN M.CODMONEDA = F.MONEDA2 THEN 2 ELSE 0 END AS ORDEN " & _
            "FROM MONEDA M, CONFIGURACION F WHERE M.CODEMPRESA = @p0 AND F.CODEMPRESA = @p0 " & _
            "AND (M.CODMONEDA = @p2 OR M.CODMONEDA = F.MONEDA1 OR M.CODMONEDA = F.MONEDA2)"
        Dim dt As DataTable = Consulta(sql, codEmpresa, Date.Parse(fecha, formato), codMoneda).Tables(0)
        Dim venta(2), compra(2) As Double
        For Each fila As DataRow In dt.Rows
            Dim factorVenta As Double = If(fila("ORDEN") = 1, 1, If(IsDBNull(fila("VENTA")), 0, fila("VENTA")))
            Dim factorCompra As Double = If(fila("ORDEN") = 1, 1, If(IsDBNull(fila("COMPRA")), 0, fila("COMPRA")))
            For Each indice As Integer In New Integer() {If(fila("CODMONEDA") = codMoneda, 0, -1), fila("ORDEN")}
                If indice >= 0 Then venta(indice) = factorVenta : compra(indice) = factorCompra
            Next
        Next
        Dim ds As New DataSet
        Dim resultado As DataTable = ds.Tables.Add("Table")
        For Each columna As String In New String() {"Cotizacion1venta", "Cotizacion2venta", "Cotizacion1Compra", "Cotizacion2Compra"}
            resultado.Columns.Add(columna, GetType(String))
        Next
        resultado.Rows.Add(Cotizacion(venta(0), venta(1)), Cotizacion(venta(0), venta(2)), Cotizacion(compra(0), compra(1)), Cotizacion(compra(0), compra(2)))
        Return ds
    End Function

    Private Function Cotizacion(ByVal valorMoneda As Double, ByVal valorReferencia As Double) As String
        If valorReferencia = 0 Then Return (0).ToString("#,##0.#####", formato)
        Return (valorMoneda / valorReferencia).ToString("#,##0.#####", formato)
    End Function

    ''' <summary>Si la moneda principal de la empresa usa decimales.</summary>
    Public Function DecimalPrincipal(ByVal codEmpresa As Long) As Boolean
        Return CLng(If(Valor("SELECT M.DECIMALES FROM MONEDA M, CONFIGURACION F WHERE M.CODEMPRESA = @p0 AND F.CODEMPRESA = @p0 AND M.CODMONEDA = F.MONEDA1", codEmpresa), 0)) > 0
    End Function

    ''' <summary>Si la fecha cae dentro del periodo fiscal (CONPARAMETRO.INICIO a FIN) de la empresa.</summary>
    Public Function FechaEnPeriodo(ByVal fecha As String, ByVal codEmpresa As Long) As Boolean
        Dim dia As Date
        If Not Date.TryParse(fecha, formato, Globalization.DateTimeStyles.None, dia) Then Return False
        Return CLng(If(Valor("SELECT COUNT(*) FROM CONPARAMETRO WHERE CODEMPRESA = @p0 AND @p1 BETWEEN INICIO AND FIN", codEmpresa, dia.Date), 0)) > 0
    End Function
#End Region

#Region "Permisos"
    ''' <summary>Código del módulo si el usuario puede entrar en él; 0 si no.</summary>
    Public Function Entrar_OpciondeMenu(ByVal usuCodigo As Long, ByVal modulo As String, ByVal empCodigo As Long, ByVal numSistemas As String) As Long
        Dim fila As DataRow = Permiso(modulo, numSistemas, usuCodigo, "MODULOS", "SISTEMAS", "MODULOUSUARIO", empCodigo)
        If fila Is Nothing OrElse Val(fila("SELECTS") & "") <> 1 Then Return 0
        Return fila("CODMODULO")
    End Function

    Private Function Permiso(ByVal modulo As String, ByVal numSistemas As String, ByVal usuCodigo As Long, ByVal tablaModulos As String, ByVal tablaSistemas As String, ByVal tablaModuloUsuario As String, ByVal empCodigo As Long) As DataRow
        Dim dt As DataTable = Consulta("SELECT M.CODMODULO, MU.[SELECT] AS SELECTS, MU.[INSERT] AS INSERTS, MU.[UPDATE] AS UPDATES, MU.[DELETE] AS DELETES, MU.[PRINT] AS PRINTS " & _
            "FROM " & tablaModulos & " M, " & tablaSistemas & " S, " & tablaModuloUsuario & " MU " & _
            "WHERE M.DESMODULO = @p0 AND M.CODSISTEMAS = S.CODSISTEMAS AND S.NUMSISTEMAS = @p1 AND M.CODEMPRESA = @p3 " & _
            "AND MU.CODMODULO = M.CODMODULO AND MU.CODUSUARIO = @p2 AND MU.CODEMPRESA = @p3", modulo, numSistemas, usuCodigo, empCodigo).Tables(0)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    ''' <summary>Habilita o no el botón del informe según el permiso de impresión; False si el usuario no tiene el módulo.</summary>
    Public Function Otorgarpermisos_reportes(ByVal modulo As String, ByVal numSistemas As String, ByVal usuCodigo As Long, ByVal tablaModulos As String, ByVal tablaUsuario As String, ByVal tablaSistemas As String, ByVal tablaModuloUsuario As String, ByVal boton As Button, ByVal empCodigo As Long) As Boolean
        Dim fila As DataRow = Permiso(modulo, numSistemas, usuCodigo, tablaModulos, tablaSistemas, tablaModuloUsuario, empCodigo)
        If fila Is Nothing Then Return False
        Habilitar(boton, fila("PRINTS"))
        Return True
    End Function

    ''' <summary>Habilita los botones de una pantalla de mantenimiento según los permisos del usuario.</summary>
    Public Function Otorgarpermisos_sin_reporte(ByVal modulo As String, ByVal numSistemas As String, ByVal usuCodigo As Long, ByVal tablaModulos As String, ByVal tablaUsuario As String, ByVal tablaSistemas As String, ByVal tablaModuloUsuario As String, _
        ByVal cmdAnterior As Button, ByVal cmdPrimero As Button, ByVal cmdSiguiente As Button, ByVal cmdUltimo As Button, ByVal cmdEliminar As Button, ByVal cmdBuscar As Button, ByVal cmdNuevo As Button, ByVal cmdModificar As Button, ByVal empCodigo As Long) As Boolean
        Dim fila As DataRow = Permiso(modulo, numSistemas, usuCodigo, tablaModulos, tablaSistemas, tablaModuloUsuario, empCodigo)
        If fila Is Nothing Then Return False
        For Each boton As Button In New Button() {cmdAnterior, cmdPrimero, cmdSiguiente, cmdUltimo, cmdBuscar}
            Habilitar(boton, fila("SELECTS"))
        Next
        Habilitar(cmdNuevo, fila("INSERTS"))
        Habilitar(cmdModificar, fila("UPDATES"))
        Habilitar(cmdEliminar, fila("DELETES"))
        Return True
    End Function

    ''' <summary>El botón recuerda en Tag si falta el permiso, para que una validación no lo vuelva a habilitar.</summary>
    Private Sub Habilitar(ByVal boton As Button, ByVal permiso As Object)
        boton.Enabled = Val(permiso & "") = 1
        boton.Tag = If(boton.Enabled, Nothing, "0")
    End Sub
#End Region

#Region "Validaciones de Pantalla"
    ''' <summary>
    ''' Muestra en la etiqueta la descripción del número escrito en un cuadro de rango. Devuelve el
    ''' mensaje para el usuario, o "0" si no hay nada que decir.
    ''' </summary>
    Public Function descripcion_rango(ByVal txt As TextBox, ByVal lbl As Label, ByVal campoNumero As String, ByVal tabla As String, ByVal campoDescripcion As String, ByVal codEmpresa As Object) As String
        lbl.Text = ""
        If Trim(txt.Text) = "" Then Return "0"
        Dim descripcion As String = Descripcion_Tabla(campoDescripcion, tabla, campoNumero, Trim(txt.Text), codEmpresa)
        If descripcion = "0" Then Return "El número " & Trim(txt.Text) & " no existe"
        lbl.Text = descripcion
        Return "0"
    End Function

    ''' <summary>
    ''' Valida el número escrito en un cuadro de código: deja el código interno en txt.Tag y la
    ''' descripción en la etiqueta, y habilita el botón de la pantalla solo si el número existe.
    ''' </summary>
    Public Function validacion_codigo_tabla_dependiente(ByVal boton As Button, ByVal txt As TextBox, ByVal lbl As Label, ByVal campoCodigo As String, ByVal tabla As String, ByVal campoDescripcion As String, ByVal campoNumero As String, ByVal codEmpresa As Object) As String
        txt.Tag = 0
        lbl.Text = ""
        If Trim(txt.Text) = "" Then Return "0"
        Dim dt As DataTable = Consulta("SELECT " & campoCodigo & ", " & campoDescripcion & " FROM " & tabla & " WHERE " & campoNumero & " = @p0 AND CODEMPRESA = @p1", Trim(txt.Text), codEmpresa).Tables(0)
        If dt.Rows.Count = 0 Then
            boton.Enabled = False
            Return "El número " & Trim(txt.Text) & " no existe"
        End If
        txt.Tag = dt.Rows(0)(0)
        lbl.Text = dt.Rows(0)(1) & ""
        boton.Enabled = Not "0".Equals(boton.Tag)
        Return "0"
    End Function
#End Region

#Region "Colores"
    ' Los colores de CONFIGURACION se guardan como texto "R,G,B" (o el nombre de un color).
    Public Function ColorRed(ByVal color As String) As Integer
        Return Componente(color, 0)
    End Function

    Public Function ColorGreen(ByVal color As String) As Integer
        Return Componente(color, 1)
    End Function

    Public Function ColorBlue(ByVal color As String) As Integer
        Return Componente(color, 2)
    End Function

    Private Function Componente(ByVal color As String, ByVal indice As Integer) As Integer
        Dim partes() As String = (color & "").Split(","c)
        If partes.Length = 3 Then Return Math.Max(0, Math.Min(255, CInt(Val(partes(indice)))))
        Dim nombrado As System.Drawing.Color = System.Drawing.Color.FromName(Trim(color & ""))
        Return New Integer() {nombrado.R, nombrado.G, nombrado.B}(indice)
    End Function
#End Region

End Class
