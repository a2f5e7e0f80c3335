Namespace Integracion_Contable
''' <summary>
''' Screen of the Informes › Control de Movimientos reports: a branch range and a date range over
''' the operations, and their integration state. Each report screen inherits it and names its
''' window key and title, the date column, the count that tells whether an operation was
''' integrated, and the TalnoTec function and report class it shows.
''' </summary>
Public MustInherit Class ControlMovimiento
    Inherits PantallaInforme

    Dim integrado As String

    ''' <param name="integrado">Subquery that counts the accounting rows of one operation.</param>
    ''' <param name="conSucursal">False for the bank reports, whose functions take no branch range.</param>
    Protected Sub New(ByVal nombre As String, ByVal titulo As String, ByVal campoFecha As String, ByVal integrado As String, Optional ByVal conSucursal As Boolean = True)
        MyBase.New(nombre, titulo, campoFecha)
        InitializeComponent()
        Me.integrado = integrado
        If conSucursal Then
            AgregarRango(TextBox3, TextBox4, Label8, Label9, "S.NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Sucursal")
        Else
            For Each ctrl As Control In New Control() {Label3, Label4, Label8, Label9, TextBox3, TextBox4}
                ctrl.Visible = False
            Next
        End If
    End Sub

    Protected Overrides Sub Limpiar()
        MyBase.Limpiar()
        FlatComboBox1.SelectedIndex = 0
        If FlatComboBox2.Items.Count > 0 Then FlatComboBox2.SelectedIndex = 0
    End Sub

    Protected Overrides Sub ArmarCondicion()
        MyBase.ArmarCondicion()
        Select Case FlatComboBox1.SelectedIndex
            Case 1
                'integrada
                condiciones = condiciones & "AND " & integrado & " > 0 "
            Case 2
                'no integrada
                condiciones = condiciones & "AND " & integrado & " = 0 "
        End Select
    End Sub

End Class
End Namespace
