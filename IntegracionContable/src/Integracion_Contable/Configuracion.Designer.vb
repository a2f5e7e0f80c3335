Namespace Integracion_Contable
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Configuracion
    Inherits Madre

    Friend WithEvents cmdGrabar As System.Windows.Forms.Button
    Friend WithEvents cmdEliminar As System.Windows.Forms.Button
    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdGrabar = New System.Windows.Forms.Button
        Me.cmdEliminar = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmdGrabar
        '
        Me.cmdGrabar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGrabar.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdGrabar.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdGrabar.Location = New System.Drawing.Point(640, 16)
        Me.cmdGrabar.Size = New System.Drawing.Size(88, 24)
        Me.cmdGrabar.Text = "&Grabar"
        Me.cmdGrabar.Name = "cmdGrabar"
        Me.cmdGrabar.TabIndex = 0
        '
        'cmdEliminar
        '
        Me.cmdEliminar.BackColor = System.Drawing.Color.Transparent
        Me.cmdEliminar.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdEliminar.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdEliminar.Location = New System.Drawing.Point(548, 16)
        Me.cmdEliminar.Size = New System.Drawing.Size(88, 24)
        Me.cmdEliminar.Text = "&Eliminar"
        Me.cmdEliminar.Name = "cmdEliminar"
        Me.cmdEliminar.TabIndex = 1
        '
        'Configuracion
        '
        Me.ClientSize = New System.Drawing.Size(744, 465)
        Me.Controls.Add(Me.cmdGrabar)
        Me.Controls.Add(Me.cmdEliminar)
        Me.AutoScroll = True
        Me.Name = "Configuracion"
        Me.Text = "Configuración del Sistema"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
