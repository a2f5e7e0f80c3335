Namespace Integracion_Contable
''' <summary>
''' Screen of the Informes › Control de Cuenta Contable reports, in the shape of
''' RangoClientesConCta: a number range over one table, with or without its ledger account
''' (CODPLANCUENTA), and for suppliers also an entry-date range and a zone range. Each report
''' screen inherits it and names its window key and title, the table, and the TalnoTec function
''' and report class it shows.
''' </summary>
Public MustInherit Class RangoConCta
    Inherits PantallaInforme

    Dim aliasTabla As String

    ''' <param name="etiqueta">What the range holds, as the labels and the search title show it.</param>
    ''' <param name="aliasTabla">Alias of tabla in the function's query; its CODPLANCUENTA is the account.</param>
    ''' <param name="campoFecha">Entry-date column; when given, the date and zone ranges show too.</param>
    Protected Sub New(ByVal nombre As String, ByVal titulo As String, ByVal etiqueta As String, ByVal tabla As String, ByVal campoDescripcion As String, _
        ByVal campoCodigo As String, ByVal campoNumero As String, ByVal aliasTabla As String, Optional ByVal campoFecha As String = "")
        MyBase.New(nombre, titulo, campoFecha)
        InitializeComponent()
        Me.aliasTabla = aliasTabla
        Label3.Text = "Desde " & etiqueta & "*"
        Label4.Text = "Hasta " & etiqueta & "*"
        AgregarRango(TextBox1, TextBox2, Label6, Label7, aliasTabla & "." & campoNumero, tabla, campoDescripcion, campoCodigo, campoNumero, etiqueta)
        If campoFecha <> "" Then
            AgregarRango(TextBox3, TextBox4, Label8, Label9, "Z.NUMZONA", "ZONA", "DESZONA", "CODZONA", "NUMZONA", "Zona")
        Else
            For Each ctrl As Control In New Control() {Label1, Label2, Fecha1, Fecha2, Label5, Label10, Label8, Label9, TextBox3, TextBox4}
                ctrl.Visible = False
            Next
        End If
    End Sub

    ''' <summary>Ambos is the default, as in RangoClientesConCta.</summary>
    Protected Overrides Sub Limpiar()
        MyBase.Limpiar()
        RadioButton3.Checked = True
    End Sub

    ''' <summary>Ambos adds no account filter.</summary>
    Protected Overrides Sub ArmarCondicion()
        MyBase.ArmarCondicion()
        If RadioButton1.Checked Then condiciones = condiciones & "AND " & aliasTabla & ".CODPLANCUENTA IS NOT NULL "
        If RadioButton2.Checked Then condiciones = condiciones & "AND " & aliasTabla & ".CODPLANCUENTA IS NULL "
    End Sub

End Class
End Namespace
