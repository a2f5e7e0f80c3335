Namespace Integracion_Contable
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfirmaIntegracion
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblAtencion As System.Windows.Forms.Label
    Friend WithEvents dgSaldo As System.Windows.Forms.DataGrid
    Friend WithEvents lblMensaje As System.Windows.Forms.Label
    Friend WithEvents cmdSi As System.Windows.Forms.Button
    Friend WithEvents cmdNo As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblAtencion = New System.Windows.Forms.Label
        Me.dgSaldo = New System.Windows.Forms.DataGrid
        Me.lblMensaje = New System.Windows.Forms.Label
        Me.cmdSi = New System.Windows.Forms.Button
        Me.cmdNo = New System.Windows.Forms.Button
        CType(Me.dgSaldo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAtencion
        '
        Me.lblAtencion.ForeColor = System.Drawing.Color.DarkRed
        Me.lblAtencion.Location = New System.Drawing.Point(8, 8)
        Me.lblAtencion.Name = "lblAtencion"
        Me.lblAtencion.Size = New System.Drawing.Size(440, 40)
        Me.lblAtencion.TabIndex = 0
        Me.lblAtencion.Text = "lblAtencion"
        '
        'dgSaldo
        '
        Me.dgSaldo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgSaldo.BackgroundColor = System.Drawing.Color.White
        Me.dgSaldo.CaptionBackColor = System.Drawing.Color.SkyBlue
        Me.dgSaldo.CaptionForeColor = System.Drawing.Color.Black
        Me.dgSaldo.DataMember = ""
        Me.dgSaldo.FlatMode = True
        Me.dgSaldo.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.dgSaldo.Location = New System.Drawing.Point(8, 56)
        Me.dgSaldo.Name = "dgSaldo"
        Me.dgSaldo.ReadOnly = True
        Me.dgSaldo.Size = New System.Drawing.Size(440, 200)
        Me.dgSaldo.TabIndex = 1
        '
        'lblMensaje
        '
        Me.lblMensaje.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMensaje.Location = New System.Drawing.Point(8, 264)
        Me.lblMensaje.Name = "lblMensaje"
        Me.lblMensaje.Size = New System.Drawing.Size(440, 20)
        Me.lblMensaje.TabIndex = 2
        Me.lblMensaje.Text = "lblMensaje"
        '
        'cmdSi
        '
        Me.cmdSi.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSi.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.cmdSi.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdSi.Location = New System.Drawing.Point(8, 288)
        Me.cmdSi.Name = "cmdSi"
        Me.cmdSi.Size = New System.Drawing.Size(160, 23)
        Me.cmdSi.TabIndex = 3
        Me.cmdSi.Text = "&Si"
        '
        'cmdNo
        '
        Me.cmdNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNo.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdNo.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdNo.Location = New System.Drawing.Point(288, 288)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(160, 23)
        Me.cmdNo.TabIndex = 4
        Me.cmdNo.Text = "&No"
        '
        'frmConfirmaIntegracion
        '
        Me.AcceptButton = Me.cmdSi
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdNo
        Me.ClientSize = New System.Drawing.Size(456, 320)
        Me.Controls.Add(Me.cmdNo)
        Me.Controls.Add(Me.cmdSi)
        Me.Controls.Add(Me.lblMensaje)
        Me.Controls.Add(Me.dgSaldo)
        Me.Controls.Add(Me.lblAtencion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmConfirmaIntegracion"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Confirmar Integración"
        CType(Me.dgSaldo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
