Namespace Integracion_Contable
''' <summary>
''' Report screen shared by the Informes menu entries that had none: number ranges over tables and
''' a date range, checked and turned into the condiciones that a TalnoTec.Informes function appends
''' to its query, in the frame of Madre, with '*' to search. ControlMovimiento and RangoConCta add
''' their inputs; each screen names its title, ranges, date column, and the function and report
''' class it shows.
''' </summary>
Public MustInherit Class PantallaInforme
    Inherits Madre

    ''' <summary>A range of numbers over one table: its boxes, their description labels, the
    ''' column the query filters on, and the table that '*' searches.</summary>
    Private Class Rango
        Public Desde, Hasta As TextBox
        Public DesdeDescripcion, HastaDescripcion As Label
        Public Columna, Tabla, CampoDescripcion, CampoCodigo, CampoNumero, Titulo As String
    End Class

    Protected TalnoTec As New TalnoTec.Informes
    Dim sentFuncion As New Funcion.Funcion
    Protected condiciones As String = ""
    Dim campoFecha As String
    Dim rangos As New List(Of Rango)

    ''' <param name="nombre">Form name, also its key in ElriVo.xml.</param>
    ''' <param name="campoFecha">Date column of the function's query, such as A.FECHAAJUSTE; "" for
    ''' a report without dates, whose date boxes the screen hides.</param>
    Protected Sub New(ByVal nombre As String, ByVal titulo As String, ByVal campoFecha As String)
        MyBase.New()
        InitializeComponent()
        Me.Name = nombre
        Me.Text = titulo
        Me.campoFecha = campoFecha
    End Sub

    ''' <summary>
    ''' Computes the report's DataSet with the screen's TalnoTec function from the inputs and
    ''' condiciones, and sets Principal.reporte to the screen's report class.
    ''' </summary>
    Protected MustOverride Function Informe(ByVal direccion As String) As DataSet

    ''' <summary>Joins a range of the screen: its boxes filter columna, and '*' searches tabla.</summary>
    Protected Sub AgregarRango(ByVal desde As TextBox, ByVal hasta As TextBox, ByVal desdeDescripcion As Label, ByVal hastaDescripcion As Label, _
        ByVal columna As String, ByVal tabla As String, ByVal campoDescripcion As String, ByVal campoCodigo As String, ByVal campoNumero As String, ByVal titulo As String)
        rangos.Add(New Rango With {.Desde = desde, .Hasta = hasta, .DesdeDescripcion = desdeDescripcion, .HastaDescripcion = hastaDescripcion, _
            .Columna = columna, .Tabla = tabla, .CampoDescripcion = campoDescripcion, .CampoCodigo = campoCodigo, .CampoNumero = campoNumero, .Titulo = titulo})
        For Each caja As TextBox In New TextBox() {desde, hasta}
            AddHandler caja.KeyPress, AddressOf Entrada_KeyPress
            AddHandler caja.KeyDown, AddressOf Entrada_KeyDown
            AddHandler caja.Validated, AddressOf Rango_Validated
        Next
    End Sub

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ToolTip1.SetToolTip(cmdMostrar, "Muestra el Informe")
        ToolTip1.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")
        Limpiar()
    End Sub

    ''' <summary>Empties the ranges and the "desde" date; the "hasta" date is today.</summary>
    Protected Overridable Sub Limpiar()
        For Each r As Rango In rangos
            r.Desde.Text = ""
            r.Hasta.Text = ""
            r.DesdeDescripcion.Text = ""
            r.HastaDescripcion.Text = ""
        Next
        Fecha1.Text = ""
        Fecha2.Text = Now.ToShortDateString
    End Sub

    Private Function RangoDe(ByVal caja As Object) As Rango
        Return rangos.Find(Function(r) r.Desde Is caja Or r.Hasta Is caja)
    End Function

    ''' <summary>
    ''' Keys outside StringCadena are swallowed and Enter moves to the next input. '*' searches the
    ''' range's table from a range box and shows the date control's message in a date box.
    ''' </summary>
    Private Sub Entrada_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress, Fecha2.KeyPress
        If InStr(StringCadena, e.KeyChar) = 0 Then
            e.Handled = True
        ElseIf e.KeyChar = Chr(13) Then
            Me.SelectNextControl(sender, True, True, False, True)
        ElseIf e.KeyChar = "*" Then
            If TypeOf sender Is Fecha.Fecha Then
                Mensaje(sender.Mensaje)
            Else
                Dim r As Rango = RangoDe(sender)
                MdBuscador.Buscar_Tabla(r.Tabla, r.CampoDescripcion, r.CampoCodigo, r.CampoNumero, "Buscar " & r.Titulo)
                ' A key of 0 means the search was cancelled and the box keeps its text.
                If Campo_clave_tablas <> 0 Then
                    Dim descripcion As Label = IIf(sender Is r.Desde, r.DesdeDescripcion, r.HastaDescripcion)
                    sender.Text = Campo_numero_tablas
                    descripcion.Text = Campo_descripcion_tablas
                End If
                e.Handled = True
            End If
        End If
    End Sub

    ' The arrows move to the previous or next input, wrapping around.
    Private Sub Entrada_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown, Fecha2.KeyDown
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
            Me.SelectNextControl(sender, e.KeyCode = Keys.Down, True, False, True)
        End If
    End Sub

    Private Sub Rango_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim r As Rango = RangoDe(sender)
        Mensaje(sentFuncion.descripcion_rango(sender, IIf(sender Is r.Desde, r.DesdeDescripcion, r.HastaDescripcion), r.CampoNumero, r.Tabla, r.CampoDescripcion, EmpCodigo))
    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty "hasta" date falls back to today, the same default that Limpiar sets.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            ArmarCondicion()
            Dim datos As DataSet = Informe(New Funcion.Sistema().AppPath(False) & "\DsBalance.xsd")
            Ver = New VerInformes
            reporte.SetDataSource(datos)
            Ver.MyCrystalReportViewer1.DisplayGroupTree = False
            Ver.MyCrystalReportViewer1.ReportSource = reporte
            Ver.WindowState = FormWindowState.Maximized
            Ver.Show()
        End If
    End Sub

    Private Function Validaciones() As Boolean
        ' Numbers are compared as text, the same way ArmarCondicion filters them.
        For Each r As Rango In rangos
            If r.Desde.Text.Trim.Length <> 0 And r.Hasta.Text.Trim.Length <> 0 Then
                If r.Desde.Text.Trim > r.Hasta.Text.Trim Then
                    Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                    r.Hasta.Focus()
                    Return False
                End If
            End If
        Next
        If campoFecha <> "" And Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every fragment starts with AND and ends with a space, as the functions append condiciones
    ''' after their own WHERE, some before their ORDER BY. An empty end leaves that side of a range
    ''' open. The screens add their own filters after these.
    ''' </summary>
    Protected Overridable Sub ArmarCondicion()
        condiciones = ""
        For Each r As Rango In rangos
            If r.Desde.Text.Trim.Length <> 0 Then
                condiciones = condiciones & "AND " & r.Columna & " >= '" & r.Desde.Text.Trim.Replace("'", "''") & "' "
            End If
            If r.Hasta.Text.Trim.Length <> 0 Then
                condiciones = condiciones & "AND " & r.Columna & " <= '" & r.Hasta.Text.Trim.Replace("'", "''") & "' "
            End If
        Next
        If campoFecha <> "" And Fecha1.FechaCadena <> "" Then
            condiciones = condiciones & "AND " & campoFecha & " >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If campoFecha <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND " & campoFecha & " <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
    End Sub

End Class
End Namespace
