Namespace Integracion_Contable
''' <summary>
''' Usuarios de la empresa (sentUsuario.Usuario) y sus permisos en los módulos de este sistema
''' (sentUsuarios.sentUsuarios): la grilla marca, por módulo, los permisos que se graban con el
''' usuario.
''' </summary>
Public Class Usuario
    Dim objUsuario As New sentUsuario.Usuario
    Dim objUsuarios As New sentUsuarios.sentUsuarios
    Dim CodSistema As Long
    Dim dtModulos As DataTable
    'Permisos de MODULOUSUARIO, en el orden en que los reciben InsertarModuloUsuario y ModificarModuloUsuario
    Dim Permisos() As String = {"SELECTS", "INSERTS", "UPDATES", "DELETES", "PRINTS", "VENCIDAS", "LIMITECREDITO", "DESCS", "ANULAR"}

    'El MDI pasa el botón de búsqueda de esta pantalla con este nombre
    Friend ReadOnly Property cmdBuscarCodigo() As Button
        Get
            Return cmdBuscar
        End Get
    End Property

    Protected Overrides Function LeerCodigos() As DataTable
        Return objUsuario.DsRecorrerUsuario(EmpCodigo).Tables(0)
    End Function

    Protected Overrides Sub Mostrar()
        Dim fila As DataRow = objUsuario.DsRecorrerUsuarioDescripcion(Codigo).Tables(0).Rows(0)
        TextBox1.Text = fila("DESUSUARIO") & ""
        TextBox2.Text = fila("PASSUSUARIO") & ""
        TextBox3.Text = fila("NIVELCUENTA") & ""
        CargarModulos()
    End Sub

    Protected Overrides Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        CargarModulos()
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Lists the modules of this system with the permissions the user shown holds in each.
    ''' </summary>
    Private Sub CargarModulos()
        CodSistema = funcion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", NumSistemas, EmpCodigo)
        dtModulos = objUsuario.DsRecorrerModulos(CodSistema, EmpCodigo).Tables(0)
        Dim dtPermisos As DataTable = objUsuario.DsRecorrerModulos1(CodSistema, Codigo).Tables(0)
        For Each permiso As String In Permisos
            dtModulos.Columns.Add(permiso, GetType(Boolean))
        Next
        For Each fila As DataRow In dtModulos.Rows
            Dim concedido() As DataRow = dtPermisos.Select("CODMODULO = '" & fila("CODMODULO") & "'")
            For Each permiso As String In Permisos
                fila(permiso) = concedido.Length > 0 AndAlso Val(concedido(0)(permiso) & "") = 1
            Next
        Next
        ' From here on only the rows the user changes count as changed.
        dtModulos.AcceptChanges()
        dgModulos.DataSource = dtModulos
    End Sub

    ''' <summary>
    ''' Saves the rows changed in the grid: a module with some permission is added or changed, and
    ''' one left with none is taken from the user.
    ''' </summary>
    Private Function GrabarModulos(ByVal codigoUsuario As Long) As Boolean
        For Each fila As DataRow In dtModulos.Select("", "", DataViewRowState.ModifiedCurrent)
            Dim p(8) As Integer
            For i As Integer = 0 To 8
                p(i) = If(fila(Permisos(i)), 1, 0)
            Next
            Dim existe As Boolean = objUsuarios.ExisteModuloUsuario(CodSistema, codigoUsuario, fila("CODMODULO"), EmpCodigo) <> 0
            Dim grabado As Boolean = True
            If Array.IndexOf(p, 1) < 0 Then
                If existe Then grabado = objUsuarios.EliminarModuloUsuario(codigoUsuario, fila("CODMODULO"), EmpCodigo)
            ElseIf existe Then
                grabado = objUsuarios.ModificarModuloUsuario(fila("CODMODULO"), codigoUsuario, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), EmpCodigo)
            Else
                grabado = objUsuarios.InsertarModuloUsuario(fila("CODMODULO"), codigoUsuario, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), EmpCodigo)
            End If
            If Not grabado Then Return False
        Next
        Return True
    End Function

    Protected Overrides Function Validaciones() As Boolean
        If TextBox1.Text.Trim = "" Or TextBox2.Text.Trim = "" Then
            Mensaje("Ingrese el nombre y la contraseña del usuario")
            TextBox1.Focus()
            Return False
        End If
        Return True
    End Function

    Protected Overrides Function Insertar() As Long
        Dim codigoNuevo As Long = objUsuario.Insertar(EmpCodigo, TextBox1.Text.Trim, TextBox2.Text.Trim, Val(TextBox3.Text), UsuCodigo)
        If codigoNuevo <> 0 Then GrabarModulos(codigoNuevo)
        Return codigoNuevo
    End Function

    Protected Overrides Function Modificar() As Boolean
        Return objUsuario.Modificar(Codigo, EmpCodigo, TextBox1.Text.Trim, TextBox2.Text.Trim, Val(TextBox3.Text), UsuCodigo) AndAlso GrabarModulos(Codigo)
    End Function

    ''' <summary>
    ''' The user's modules go with it, so a later user that gets the same code starts with none.
    ''' </summary>
    Protected Overrides Function Eliminar() As Boolean
        For Each fila As DataRow In objUsuario.DsRecorrerModulos1(CodSistema, Codigo).Tables(0).Rows
            objUsuarios.EliminarModuloUsuario(Codigo, fila("CODMODULO"), EmpCodigo)
        Next
        Return objUsuario.Eliminar(Codigo, EmpCodigo)
    End Function

    Protected Overrides Function Buscar() As Long
        Buscar_Tabla("USUARIO", "DESUSUARIO", "CODUSUARIO", "CODUSUARIO", "Buscar Usuarios")
        Return Campo_clave_tablas
    End Function

End Class
End Namespace
