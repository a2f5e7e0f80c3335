Namespace Integracion_Contable
''' <summary>
''' Pantalla de registro: recorre las filas de la empresa en orden de código (primero, anterior,
''' siguiente, último), las agrega, modifica, elimina y busca. Moneda y Usuario la heredan y dicen
''' cómo se leen, muestran y graban sus filas. El MDI pasa sus botones a Otorgarpermisos_sin_reporte.
''' </summary>
Public MustInherit Class Registro
    Dim Codigos As New List(Of Long)
    Dim Posicion As Integer
    Dim Nuevo As Boolean
    'Código de la fila que se muestra; 0 si no hay ninguna
    Protected Codigo As Long

    Protected MustOverride Function LeerCodigos() As DataTable
    Protected MustOverride Sub Mostrar()
    Protected MustOverride Sub Limpiar()
    Protected MustOverride Function Validaciones() As Boolean
    'Devuelve el código de la fila agregada, o 0 si no se grabó
    Protected MustOverride Function Insertar() As Long
    Protected MustOverride Function Modificar() As Boolean
    Protected MustOverride Function Eliminar() As Boolean
    'Devuelve el código elegido en el buscador, o 0
    Protected MustOverride Function Buscar() As Long

    Private Sub Cargar()
        Codigos.Clear()
        For Each fila As DataRow In LeerCodigos().Rows
            Codigos.Add(fila(0))
        Next
        Codigos.Sort()
    End Sub

    ''' <summary>
    ''' Shows the row at the given position, kept inside the list; with no rows the screen is
    ''' cleared.
    ''' </summary>
    Private Sub Ir(ByVal indice As Integer)
        Nuevo = False
        cmdNuevo.Text = "&Nuevo"
        Posicion = Math.Max(0, Math.Min(indice, Codigos.Count - 1))
        If Codigos.Count = 0 Then
            Codigo = 0
            Limpiar()
        Else
            Codigo = Codigos(Posicion)
            Mostrar()
        End If
    End Sub

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Cargar()
        Ir(0)
    End Sub

    Private Sub cmdPrimero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrimero.Click
        Ir(0)
    End Sub

    Private Sub cmdAnterior_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnterior.Click
        Ir(Posicion - 1)
    End Sub

    Private Sub cmdSiguiente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSiguiente.Click
        Ir(Posicion + 1)
    End Sub

    Private Sub cmdUltimo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUltimo.Click
        Ir(Codigos.Count - 1)
    End Sub

    ''' <summary>
    ''' The first click clears the screen for the new row; the second one saves it.
    ''' </summary>
    Private Sub cmdNuevo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNuevo.Click
        If Not Nuevo Then
            Codigo = 0
            Limpiar()
            Nuevo = True
            cmdNuevo.Text = "&Grabar"
        ElseIf Validaciones() Then
            Dim codigoNuevo As Long = Insertar()
            If codigoNuevo = 0 Then
                Mensaje("El registro no se ha grabado, vuelva a intentarlo")
            Else
                Cargar()
                Ir(Codigos.IndexOf(codigoNuevo))
                Mensaje("Registro grabado correctamente")
            End If
        End If
    End Sub

    Private Sub cmdModificar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdModificar.Click
        If Codigo = 0 Then Exit Sub
        If Validaciones() Then
            If Modificar() Then
                Ir(Posicion)
                Mensaje("Registro modificado correctamente")
            Else
                Mensaje("El registro no se ha modificado, vuelva a intentarlo")
            End If
        End If
    End Sub

    Private Sub cmdEliminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEliminar.Click
        If Codigo = 0 Then Exit Sub
        If Confirmar("Esta seguro de eliminar el registro?") Then
            If Eliminar() Then
                Cargar()
                Ir(Posicion)
                Mensaje("Registro eliminado correctamente")
            Else
                Mensaje("El registro no se ha eliminado, vuelva a intentarlo")
            End If
        End If
    End Sub

    Private Sub cmdBuscar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBuscar.Click
        Dim encontrado As Long = Buscar()
        If Codigos.Contains(encontrado) Then Ir(Codigos.IndexOf(encontrado))
    End Sub

End Class
End Namespace
