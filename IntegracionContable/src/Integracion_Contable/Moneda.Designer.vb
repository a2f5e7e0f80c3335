Namespace Integracion_Contable
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Moneda
    Inherits Registro

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Fecha1 As Fecha.Fecha
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TxtMoneda1 As TxtMoneda.TxtMoneda
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TxtMoneda2 As TxtMoneda.TxtMoneda
    Friend WithEvents cmdGrabarCotizacion As System.Windows.Forms.Button
    Friend WithEvents cmdEliminarCotizacion As System.Windows.Forms.Button
    Friend WithEvents dgCotizacion As System.Windows.Forms.DataGrid
    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Fecha1 = New Fecha.Fecha
        Me.Label6 = New System.Windows.Forms.Label
        Me.TxtMoneda1 = New TxtMoneda.TxtMoneda
        Me.Label7 = New System.Windows.Forms.Label
        Me.TxtMoneda2 = New TxtMoneda.TxtMoneda
        Me.cmdGrabarCotizacion = New System.Windows.Forms.Button
        Me.cmdEliminarCotizacion = New System.Windows.Forms.Button
        Me.dgCotizacion = New System.Windows.Forms.DataGrid
        CType(Me.dgCotizacion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(16, 56)
        Me.Label1.Size = New System.Drawing.Size(110, 20)
        Me.Label1.Text = "Número"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Location = New System.Drawing.Point(130, 56)
        Me.TextBox1.Size = New System.Drawing.Size(80, 20)
        Me.TextBox1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBox1.MaxLength = 20
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(16, 80)
        Me.Label2.Size = New System.Drawing.Size(110, 20)
        Me.Label2.Text = "Descripción"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 2
        '
        'TextBox2
        '
        Me.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox2.Location = New System.Drawing.Point(130, 80)
        Me.TextBox2.Size = New System.Drawing.Size(300, 20)
        Me.TextBox2.MaxLength = 100
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(16, 104)
        Me.Label3.Size = New System.Drawing.Size(110, 20)
        Me.Label3.Text = "Símbolo"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 4
        '
        'TextBox3
        '
        Me.TextBox3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox3.Location = New System.Drawing.Point(130, 104)
        Me.TextBox3.Size = New System.Drawing.Size(80, 20)
        Me.TextBox3.MaxLength = 100
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(16, 128)
        Me.Label4.Size = New System.Drawing.Size(110, 20)
        Me.Label4.Text = "Decimales"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 6
        '
        'TextBox4
        '
        Me.TextBox4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox4.Location = New System.Drawing.Point(130, 128)
        Me.TextBox4.Size = New System.Drawing.Size(40, 20)
        Me.TextBox4.MaxLength = 2
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.TabIndex = 7
        '
        'CheckBox1
        '
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Location = New System.Drawing.Point(130, 152)
        Me.CheckBox1.Size = New System.Drawing.Size(200, 20)
        Me.CheckBox1.Text = "Moneda Principal"
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(16, 192)
        Me.Label5.Size = New System.Drawing.Size(110, 20)
        Me.Label5.Text = "Fecha"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 9
        '
        'Fecha1
        '
        Me.Fecha1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Fecha1.Location = New System.Drawing.Point(130, 192)
        Me.Fecha1.Size = New System.Drawing.Size(80, 20)
        Me.Fecha1.Name = "Fecha1"
        Me.Fecha1.TabIndex = 10
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Location = New System.Drawing.Point(16, 216)
        Me.Label6.Size = New System.Drawing.Size(110, 20)
        Me.Label6.Text = "Cotización Venta"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 11
        '
        'TxtMoneda1
        '
        Me.TxtMoneda1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TxtMoneda1.Location = New System.Drawing.Point(130, 216)
        Me.TxtMoneda1.Size = New System.Drawing.Size(100, 20)
        Me.TxtMoneda1.Name = "TxtMoneda1"
        Me.TxtMoneda1.TabIndex = 12
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Location = New System.Drawing.Point(16, 240)
        Me.Label7.Size = New System.Drawing.Size(110, 20)
        Me.Label7.Text = "Cotización Cobro"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 13
        '
        'TxtMoneda2
        '
        Me.TxtMoneda2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TxtMoneda2.Location = New System.Drawing.Point(130, 240)
        Me.TxtMoneda2.Size = New System.Drawing.Size(100, 20)
        Me.TxtMoneda2.Name = "TxtMoneda2"
        Me.TxtMoneda2.TabIndex = 14
        '
        'cmdGrabarCotizacion
        '
        Me.cmdGrabarCotizacion.BackColor = System.Drawing.Color.Transparent
        Me.cmdGrabarCotizacion.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdGrabarCotizacion.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdGrabarCotizacion.Location = New System.Drawing.Point(260, 192)
        Me.cmdGrabarCotizacion.Size = New System.Drawing.Size(130, 24)
        Me.cmdGrabarCotizacion.Text = "&Grabar Cotización"
        Me.cmdGrabarCotizacion.Name = "cmdGrabarCotizacion"
        Me.cmdGrabarCotizacion.TabIndex = 15
        '
        'cmdEliminarCotizacion
        '
        Me.cmdEliminarCotizacion.BackColor = System.Drawing.Color.Transparent
        Me.cmdEliminarCotizacion.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdEliminarCotizacion.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdEliminarCotizacion.Location = New System.Drawing.Point(260, 216)
        Me.cmdEliminarCotizacion.Size = New System.Drawing.Size(130, 24)
        Me.cmdEliminarCotizacion.Text = "E&liminar Cotización"
        Me.cmdEliminarCotizacion.Name = "cmdEliminarCotizacion"
        Me.cmdEliminarCotizacion.TabIndex = 16
        '
        'dgCotizacion
        '
        Me.dgCotizacion.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgCotizacion.BackgroundColor = System.Drawing.Color.White
        Me.dgCotizacion.CaptionVisible = False
        Me.dgCotizacion.DataMember = ""
        Me.dgCotizacion.Location = New System.Drawing.Point(16, 272)
        Me.dgCotizacion.ReadOnly = True
        Me.dgCotizacion.Size = New System.Drawing.Size(712, 160)
        Me.dgCotizacion.Name = "dgCotizacion"
        Me.dgCotizacion.TabIndex = 17
        '
        'Moneda
        '
        Me.ClientSize = New System.Drawing.Size(744, 465)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Fecha1)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TxtMoneda1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.TxtMoneda2)
        Me.Controls.Add(Me.cmdGrabarCotizacion)
        Me.Controls.Add(Me.cmdEliminarCotizacion)
        Me.Controls.Add(Me.dgCotizacion)
        Me.Name = "Moneda"
        Me.Text = "Monedas y Cotización"
        CType(Me.dgCotizacion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
