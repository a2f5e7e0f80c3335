Imports System.Data.SqlClient
Imports System.Xml
Namespace Integracion_Contable
''' <summary>
''' Ingreso al sistema: usuario, contraseña, empresa y sucursal. Si la base reconoce al usuario en
''' esa empresa, deja Principal.Entrar distinto de 0 y escribe la sesión (usuario, empresa,
''' sucursal y máquina) en ElriVo.xml, de donde la lee Principal.Configuraciones. Cerrar sin
''' ingresar deja Entrar en 0 y el programa termina.
''' </summary>
Public Class Acceso

    ''' <summary>
    ''' ser opens and closes every connection that Consulta uses, and sentUsuario.ExisteUsuario is
    ''' the credential check that cmdAceptar_Click runs before reading the user row.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim sentUsuario As New sentUsuario.Usuario

    Private Sub Acceso_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            cboEmpresa.DisplayMember = "DESEMPRESA"
            cboEmpresa.ValueMember = "CODEMPRESA"
            ' DisplayMember and ValueMember are set before DataSource so the binding already
            ' yields CODEMPRESA values, and the SelectedValueChanged raised by binding loads the
            ' branches of the first company. If the query throws, Aceptar is disabled, so no login
            ' is tried without a database.
            cboEmpresa.DataSource = Consulta("SELECT CODEMPRESA, RTRIM(DESEMPRESA) AS DESEMPRESA FROM EMPRESA ORDER BY CODEMPRESA")
        Catch ex As Exception
            lblMensaje.Text = "No se pudo conectar con la base de datos: " & ex.Message
            cmdAceptar.Enabled = False
        End Try
    End Sub

    Private Function Consulta(ByVal sql As String, ByVal ParamArray parametros() As Object) As DataTable
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            For i As Integer = 0 To parametros.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, parametros(i))
            Next
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    Private Sub cboEmpresa_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        ' This skips events raised while the combo has no value, or while its value is a whole
        ' DataRowView rather than a company code, so SUCURSAL is only queried with a real
        ' CODEMPRESA.
        If cboEmpresa.SelectedValue Is Nothing OrElse TypeOf cboEmpresa.SelectedValue Is DataRowView Then Exit Sub
        cboSucursal.DisplayMember = "DESSUCURSAL"
        cboSucursal.ValueMember = "CODSUCURSAL"
        cboSucursal.DataSource = Consulta("SELECT CODSUCURSAL, RTRIM(DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL WHERE CODEMPRESA = @p0 ORDER BY NUMSUCURSAL", cboEmpresa.SelectedValue)
    End Sub

    Private Sub cmdAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAceptar.Click
        ' Both choices are required, because the company code is converted with CLng and the
        ' branch code is written to the session.
        If cboEmpresa.SelectedValue Is Nothing Or cboSucursal.SelectedValue Is Nothing Then
            lblMensaje.Text = "Elija la empresa y la sucursal"
            Exit Sub
        End If
        Dim empresa As Long = CLng(cboEmpresa.SelectedValue)
        ' The failed check clears only the password, so the user name and the company stay for the
        ' next try.
        If Not sentUsuario.ExisteUsuario(txtUsuario.Text.Trim, txtPassword.Text, empresa) Then
            lblMensaje.Text = "Usuario o contraseña incorrectos"
            txtPassword.Text = ""
            txtPassword.Focus()
            Exit Sub
        End If

        ' This reads the matching user again with the same three values. Rows(0) relies on
        ' ExisteUsuario having found a row, and ORDER BY CODUSUARIO DESC takes the highest code
        ' when several rows match.
        Dim usuario As DataRow = Consulta("SELECT CODUSUARIO, RTRIM(DESUSUARIO) AS DESUSUARIO, NIVELCUENTA FROM USUARIO " & _
            "WHERE DESUSUARIO = @p0 AND PASSUSUARIO = @p1 AND CODEMPRESA = @p2 ORDER BY CODUSUARIO DESC", txtUsuario.Text.Trim, txtPassword.Text, empresa).Rows(0)
        ' Appending "" turns a DBNull NIVELCUENTA into an empty string. The descriptions come from
        ' the combo texts, not from the tables.
        GuardarSesion(New String(,) {{"UsuCodigo", usuario("CODUSUARIO").ToString}, {"UsuDescripcion", usuario("DESUSUARIO").ToString}, _
            {"UsuNivel", usuario("NIVELCUENTA") & ""}, {"EmpCodigo", empresa.ToString}, {"EmpDescripcion", cboEmpresa.Text}, _
            {"SucCodigo", cboSucursal.SelectedValue.ToString}, {"SucDescripcion", cboSucursal.Text}, {"IpMaquina", DireccionMaquina()}})
        ' The password stays only in memory and is never written to the XML.
        UsuPassword = txtPassword.Text
        ' A nonzero Entrar marks a successful login, and setting DialogResult closes the modal
        ' form.
        Entrar = CLng(usuario("CODUSUARIO"))
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>Escribe cada clave de la sesión en configuration/Usuario de ElriVo.xml, junto al ejecutable.</summary>
    Private Sub GuardarSesion(ByVal valores(,) As String)
        ' The XML file must already exist beside the executable, because Load throws if it is
        ' missing.
        Dim archivo As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\ElriVo.xml"
        Dim DocumentoXML As New XmlDocument
        DocumentoXML.Load(archivo)
        For i As Integer = 0 To valores.GetUpperBound(0)
            ' Each key is looked up under configuration/Usuario. An existing add element is
            ' reused, and otherwise one is created. Both parent elements must exist.
            Dim nodo As XmlElement = CType(DocumentoXML.SelectSingleNode("configuration/Usuario/add[@key='" & valores(i, 0) & "']"), XmlElement)
            If nodo Is Nothing Then
                nodo = DocumentoXML.CreateElement("add")
                nodo.SetAttribute("key", valores(i, 0))
                DocumentoXML("configuration")("Usuario").AppendChild(nodo)
            End If
            ' Overwriting value means each login replaces the previous session instead of adding
            ' duplicate keys.
            nodo.SetAttribute("value", valores(i, 1))
        Next
        DocumentoXML.Save(archivo)
    End Sub

    ''' <summary>La primera dirección IPv4 de esta máquina (la de bucle local si no tiene otra).</summary>
    Private Function DireccionMaquina() As String
        Try
            For Each direccion As Net.IPAddress In Net.Dns.GetHostAddresses(Net.Dns.GetHostName())
                If direccion.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then Return direccion.ToString
            Next
        Catch
        End Try
        Return Net.IPAddress.Loopback.ToString
    End Function

End Class
End Namespace
