Namespace Integracion_Contable
Partial Class ProcesoIntegracionContable
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WinPopup1 = New WinPopup.WinPopup
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.TopLeftColor = New LaMarvin.Windows.Forms.ColorPicker
        Me.BottomRightColor = New LaMarvin.Windows.Forms.ColorPicker
        Me.cmdLimpiar = New System.Windows.Forms.Button
        Me.cmdIntegrar = New System.Windows.Forms.Button
        Me.Fecha2 = New Fecha.Fecha
        Me.Fecha1 = New Fecha.Fecha
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.TextBox5 = New System.Windows.Forms.TextBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.RadioButton6 = New System.Windows.Forms.RadioButton
        Me.RadioButton5 = New System.Windows.Forms.RadioButton
        Me.CheckBox6 = New System.Windows.Forms.CheckBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.RadioButton10 = New System.Windows.Forms.RadioButton
        Me.RadioButton9 = New System.Windows.Forms.RadioButton
        Me.CheckBox7 = New System.Windows.Forms.CheckBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.CheckBox8 = New System.Windows.Forms.CheckBox
        Me.RadioButton8 = New System.Windows.Forms.RadioButton
        Me.RadioButton7 = New System.Windows.Forms.RadioButton
        Me.CheckBox9 = New System.Windows.Forms.CheckBox
        Me.CheckBox10 = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.CheckBox4 = New System.Windows.Forms.CheckBox
        Me.CheckBox3 = New System.Windows.Forms.CheckBox
        Me.CheckBox5 = New System.Windows.Forms.CheckBox
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.CheckBox11 = New System.Windows.Forms.CheckBox
        Me.CheckBox12 = New System.Windows.Forms.CheckBox
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.RadioButton14 = New System.Windows.Forms.RadioButton
        Me.RadioButton13 = New System.Windows.Forms.RadioButton
        Me.GroupBox9 = New System.Windows.Forms.GroupBox
        Me.RadioButton17 = New System.Windows.Forms.RadioButton
        Me.RadioButton16 = New System.Windows.Forms.RadioButton
        Me.RadioButton15 = New System.Windows.Forms.RadioButton
        Me.CheckBox13 = New System.Windows.Forms.CheckBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.RadioButton23 = New System.Windows.Forms.RadioButton
        Me.RadioButton22 = New System.Windows.Forms.RadioButton
        Me.RadioButton21 = New System.Windows.Forms.RadioButton
        Me.CheckBox14 = New System.Windows.Forms.CheckBox
        Me.GroupBox10 = New System.Windows.Forms.GroupBox
        Me.GroupBox11 = New System.Windows.Forms.GroupBox
        Me.RadioButton26 = New System.Windows.Forms.RadioButton
        Me.RadioButton25 = New System.Windows.Forms.RadioButton
        Me.RadioButton24 = New System.Windows.Forms.RadioButton
        Me.CheckBox15 = New System.Windows.Forms.CheckBox
        Me.GroupBox12 = New System.Windows.Forms.GroupBox
        Me.RadioButton29 = New System.Windows.Forms.RadioButton
        Me.RadioButton28 = New System.Windows.Forms.RadioButton
        Me.RadioButton27 = New System.Windows.Forms.RadioButton
        Me.CheckBox16 = New System.Windows.Forms.CheckBox
        Me.GroupBox13 = New System.Windows.Forms.GroupBox
        Me.RadioButton32 = New System.Windows.Forms.RadioButton
        Me.RadioButton31 = New System.Windows.Forms.RadioButton
        Me.RadioButton30 = New System.Windows.Forms.RadioButton
        Me.CheckBox17 = New System.Windows.Forms.CheckBox
        Me.GroupBox14 = New System.Windows.Forms.GroupBox
        Me.RadioButton20 = New System.Windows.Forms.RadioButton
        Me.RadioButton19 = New System.Windows.Forms.RadioButton
        Me.RadioButton18 = New System.Windows.Forms.RadioButton
        Me.CheckBox18 = New System.Windows.Forms.CheckBox
        Me.GroupBox15 = New System.Windows.Forms.GroupBox
        Me.RadioButton35 = New System.Windows.Forms.RadioButton
        Me.RadioButton34 = New System.Windows.Forms.RadioButton
        Me.RadioButton33 = New System.Windows.Forms.RadioButton
        Me.CheckBox19 = New System.Windows.Forms.CheckBox
        Me.GroupBox16 = New System.Windows.Forms.GroupBox
        Me.RadioButton38 = New System.Windows.Forms.RadioButton
        Me.RadioButton37 = New System.Windows.Forms.RadioButton
        Me.RadioButton36 = New System.Windows.Forms.RadioButton
        Me.CheckBox20 = New System.Windows.Forms.CheckBox
        Me.GroupBox17 = New System.Windows.Forms.GroupBox
        Me.RadioButton4 = New System.Windows.Forms.RadioButton
        Me.RadioButton3 = New System.Windows.Forms.RadioButton
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupBox18 = New System.Windows.Forms.GroupBox
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.label4 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.GroupBox19 = New System.Windows.Forms.GroupBox
        Me.RadioButton40 = New System.Windows.Forms.RadioButton
        Me.RadioButton41 = New System.Windows.Forms.RadioButton
        Me.RadioButton11 = New System.Windows.Forms.RadioButton
        Me.RadioButton12 = New System.Windows.Forms.RadioButton
        Me.RadioButton39 = New System.Windows.Forms.RadioButton
        Me.CheckBox21 = New System.Windows.Forms.CheckBox
        Me.GroupBox20 = New System.Windows.Forms.GroupBox
        Me.RadioButton44 = New System.Windows.Forms.RadioButton
        Me.RadioButton43 = New System.Windows.Forms.RadioButton
        Me.RadioButton42 = New System.Windows.Forms.RadioButton
        Me.CheckBox22 = New System.Windows.Forms.CheckBox
        Me.GroupBox23 = New System.Windows.Forms.GroupBox
        Me.RadioButton47 = New System.Windows.Forms.RadioButton
        Me.RadioButton48 = New System.Windows.Forms.RadioButton
        Me.CheckBox25 = New System.Windows.Forms.CheckBox
        Me.GroupBox22 = New System.Windows.Forms.GroupBox
        Me.RadioButton45 = New System.Windows.Forms.RadioButton
        Me.RadioButton46 = New System.Windows.Forms.RadioButton
        Me.CheckBox24 = New System.Windows.Forms.CheckBox
        Me.GroupBox21 = New System.Windows.Forms.GroupBox
        Me.CheckBox23 = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.GroupBox13.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        Me.GroupBox15.SuspendLayout()
        Me.GroupBox16.SuspendLayout()
        Me.GroupBox17.SuspendLayout()
        Me.GroupBox18.SuspendLayout()
        Me.GroupBox19.SuspendLayout()
        Me.GroupBox20.SuspendLayout()
        Me.GroupBox23.SuspendLayout()
        Me.GroupBox22.SuspendLayout()
        Me.GroupBox21.SuspendLayout()
        Me.SuspendLayout()
        '
        'WinPopup1
        '
        Me.WinPopup1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WinPopup1.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.WinPopup1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.WinPopup1.Location = New System.Drawing.Point(794, 584)
        Me.WinPopup1.Name = "WinPopup1"
        Me.WinPopup1.Size = New System.Drawing.Size(230, 100)
        Me.WinPopup1.TabIndex = 140
        Me.WinPopup1.Visible = False
        Me.WinPopup1.WinPopupAutoHide = False
        Me.WinPopup1.WinPopupAutoShow = False
        Me.WinPopup1.WinPopupGosth = False
        Me.WinPopup1.WinPopupGosthSpeed = 25
        Me.WinPopup1.WinPopupMensaje = "Fuck You - Deja de Truchar"
        Me.WinPopup1.WinPopupTitulo = "by soporte@correo.example"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(-8, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(168, 23)
        Me.Label2.TabIndex = 159
        Me.Label2.Text = "Label2"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label3.Location = New System.Drawing.Point(-8, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(168, 23)
        Me.Label3.TabIndex = 158
        Me.Label3.Text = "Label3"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TopLeftColor
        '
        Me.TopLeftColor.Color = System.Drawing.SystemColors.Control
        Me.TopLeftColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TopLeftColor.ForeColor = System.Drawing.Color.Cyan
        Me.TopLeftColor.Location = New System.Drawing.Point(0, 0)
        Me.TopLeftColor.Name = "TopLeftColor"
        Me.TopLeftColor.Size = New System.Drawing.Size(12, 12)
        Me.TopLeftColor.TabIndex = 165
        Me.TopLeftColor.Text = "ColorPicker1"
        Me.TopLeftColor.TextDisplayed = False
        '
        'BottomRightColor
        '
        Me.BottomRightColor.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BottomRightColor.Color = System.Drawing.SystemColors.Control
        Me.BottomRightColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.BottomRightColor.Location = New System.Drawing.Point(1069, 683)
        Me.BottomRightColor.Name = "BottomRightColor"
        Me.BottomRightColor.Size = New System.Drawing.Size(12, 12)
        Me.BottomRightColor.TabIndex = 166
        Me.BottomRightColor.Text = "ColorPicker1"
        Me.BottomRightColor.TextDisplayed = False
        '
        'cmdLimpiar
        '
        Me.cmdLimpiar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdLimpiar.BackColor = System.Drawing.Color.Transparent
        Me.cmdLimpiar.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdLimpiar.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdLimpiar.Location = New System.Drawing.Point(921, 64)
        Me.cmdLimpiar.Name = "cmdLimpiar"
        Me.cmdLimpiar.Size = New System.Drawing.Size(104, 24)
        Me.cmdLimpiar.TabIndex = 168
        Me.cmdLimpiar.Text = "&Marcar Todos"
        Me.cmdLimpiar.UseVisualStyleBackColor = False
        '
        'cmdIntegrar
        '
        Me.cmdIntegrar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdIntegrar.BackColor = System.Drawing.Color.Transparent
        Me.cmdIntegrar.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdIntegrar.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdIntegrar.ForeColor = System.Drawing.Color.SteelBlue
        Me.cmdIntegrar.Location = New System.Drawing.Point(818, 24)
        Me.cmdIntegrar.Name = "cmdIntegrar"
        Me.cmdIntegrar.Size = New System.Drawing.Size(207, 40)
        Me.cmdIntegrar.TabIndex = 167
        Me.cmdIntegrar.Text = "&Integrar"
        Me.cmdIntegrar.UseVisualStyleBackColor = False
        '
        'Fecha2
        '
        Me.Fecha2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Fecha2.FechaDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.Fecha2.Location = New System.Drawing.Point(168, 40)
        Me.Fecha2.MaxLength = 10
        Me.Fecha2.Name = "Fecha2"
        Me.Fecha2.Size = New System.Drawing.Size(100, 20)
        Me.Fecha2.TabIndex = 266
        Me.Fecha2.Text = "Fecha2"
        '
        'Fecha1
        '
        Me.Fecha1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Fecha1.FechaDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.Fecha1.Location = New System.Drawing.Point(168, 16)
        Me.Fecha1.MaxLength = 10
        Me.Fecha1.Name = "Fecha1"
        Me.Fecha1.Size = New System.Drawing.Size(100, 20)
        Me.Fecha1.TabIndex = 265
        Me.Fecha1.Text = "Fecha1"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label1.Location = New System.Drawing.Point(272, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(504, 23)
        Me.Label1.TabIndex = 269
        Me.Label1.Text = "Label1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.Transparent
        Me.Label8.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label8.Location = New System.Drawing.Point(-8, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(168, 23)
        Me.Label8.TabIndex = 268
        Me.Label8.Text = "Label8"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TextBox5
        '
        Me.TextBox5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox5.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBox5.Location = New System.Drawing.Point(168, 64)
        Me.TextBox5.MaxLength = 10
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(100, 20)
        Me.TextBox5.TabIndex = 267
        Me.TextBox5.Text = "TEXTBOX5"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.CheckBox2)
        Me.GroupBox1.Controls.Add(Me.CheckBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 104)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox1.TabIndex = 270
        Me.GroupBox1.TabStop = False
        '
        'CheckBox2
        '
        Me.CheckBox2.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox2.Location = New System.Drawing.Point(8, 32)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(248, 18)
        Me.CheckBox2.TabIndex = 176
        Me.CheckBox2.Text = "CheckBox2"
        Me.CheckBox2.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox1.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(248, 18)
        Me.CheckBox1.TabIndex = 173
        Me.CheckBox1.Text = "CheckBox1"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox3.Controls.Add(Me.RadioButton6)
        Me.GroupBox3.Controls.Add(Me.RadioButton5)
        Me.GroupBox3.Controls.Add(Me.CheckBox6)
        Me.GroupBox3.Location = New System.Drawing.Point(280, 232)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox3.TabIndex = 272
        Me.GroupBox3.TabStop = False
        '
        'RadioButton6
        '
        Me.RadioButton6.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton6.Checked = True
        Me.RadioButton6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton6.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton6.Name = "RadioButton6"
        Me.RadioButton6.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton6.TabIndex = 175
        Me.RadioButton6.TabStop = True
        Me.RadioButton6.Text = "Diario"
        Me.RadioButton6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton5
        '
        Me.RadioButton5.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton5.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton5.Name = "RadioButton5"
        Me.RadioButton5.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton5.TabIndex = 174
        Me.RadioButton5.Text = "Movimiento"
        Me.RadioButton5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox6
        '
        Me.CheckBox6.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox6.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox6.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.Size = New System.Drawing.Size(168, 18)
        Me.CheckBox6.TabIndex = 173
        Me.CheckBox6.Text = "CheckBox6"
        Me.CheckBox6.UseVisualStyleBackColor = False
        '
        'GroupBox4
        '
        Me.GroupBox4.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox4.Controls.Add(Me.RadioButton10)
        Me.GroupBox4.Controls.Add(Me.RadioButton9)
        Me.GroupBox4.Controls.Add(Me.CheckBox7)
        Me.GroupBox4.Location = New System.Drawing.Point(280, 296)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox4.TabIndex = 273
        Me.GroupBox4.TabStop = False
        '
        'RadioButton10
        '
        Me.RadioButton10.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton10.Checked = True
        Me.RadioButton10.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton10.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton10.Name = "RadioButton10"
        Me.RadioButton10.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton10.TabIndex = 175
        Me.RadioButton10.TabStop = True
        Me.RadioButton10.Text = "Diario"
        Me.RadioButton10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton9
        '
        Me.RadioButton9.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton9.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton9.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton9.Name = "RadioButton9"
        Me.RadioButton9.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton9.TabIndex = 174
        Me.RadioButton9.Text = "Movimiento"
        Me.RadioButton9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox7
        '
        Me.CheckBox7.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox7.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox7.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox7.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox7.Name = "CheckBox7"
        Me.CheckBox7.Size = New System.Drawing.Size(192, 18)
        Me.CheckBox7.TabIndex = 173
        Me.CheckBox7.Text = "CheckBox7"
        Me.CheckBox7.UseVisualStyleBackColor = False
        '
        'GroupBox5
        '
        Me.GroupBox5.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox5.Controls.Add(Me.CheckBox8)
        Me.GroupBox5.Controls.Add(Me.RadioButton8)
        Me.GroupBox5.Controls.Add(Me.RadioButton7)
        Me.GroupBox5.Location = New System.Drawing.Point(16, 296)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox5.TabIndex = 274
        Me.GroupBox5.TabStop = False
        '
        'CheckBox8
        '
        Me.CheckBox8.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox8.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox8.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox8.Name = "CheckBox8"
        Me.CheckBox8.Size = New System.Drawing.Size(152, 18)
        Me.CheckBox8.TabIndex = 173
        Me.CheckBox8.Text = "CheckBox8"
        Me.CheckBox8.UseVisualStyleBackColor = False
        '
        'RadioButton8
        '
        Me.RadioButton8.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton8.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton8.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton8.Name = "RadioButton8"
        Me.RadioButton8.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton8.TabIndex = 177
        Me.RadioButton8.Text = "Diario"
        Me.RadioButton8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton7
        '
        Me.RadioButton7.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton7.Checked = True
        Me.RadioButton7.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton7.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton7.Name = "RadioButton7"
        Me.RadioButton7.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton7.TabIndex = 176
        Me.RadioButton7.TabStop = True
        Me.RadioButton7.Text = "Movimiento"
        Me.RadioButton7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox9
        '
        Me.CheckBox9.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox9.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox9.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox9.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox9.Name = "CheckBox9"
        Me.CheckBox9.Size = New System.Drawing.Size(168, 18)
        Me.CheckBox9.TabIndex = 173
        Me.CheckBox9.Text = "CheckBox9"
        Me.CheckBox9.UseVisualStyleBackColor = False
        '
        'CheckBox10
        '
        Me.CheckBox10.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox10.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox10.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox10.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox10.Name = "CheckBox10"
        Me.CheckBox10.Size = New System.Drawing.Size(248, 18)
        Me.CheckBox10.TabIndex = 178
        Me.CheckBox10.Text = "CheckBox10"
        Me.CheckBox10.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox2.Controls.Add(Me.CheckBox4)
        Me.GroupBox2.Controls.Add(Me.CheckBox3)
        Me.GroupBox2.Location = New System.Drawing.Point(280, 104)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox2.TabIndex = 276
        Me.GroupBox2.TabStop = False
        '
        'CheckBox4
        '
        Me.CheckBox4.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox4.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox4.Location = New System.Drawing.Point(8, 40)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(272, 18)
        Me.CheckBox4.TabIndex = 177
        Me.CheckBox4.Text = "CheckBox4"
        Me.CheckBox4.UseVisualStyleBackColor = False
        '
        'CheckBox3
        '
        Me.CheckBox3.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox3.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox3.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(272, 18)
        Me.CheckBox3.TabIndex = 173
        Me.CheckBox3.Text = "CheckBox3"
        Me.CheckBox3.UseVisualStyleBackColor = False
        '
        'CheckBox5
        '
        Me.CheckBox5.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox5.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox5.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(192, 18)
        Me.CheckBox5.TabIndex = 176
        Me.CheckBox5.Text = "CheckBox5"
        Me.CheckBox5.UseVisualStyleBackColor = False
        '
        'GroupBox7
        '
        Me.GroupBox7.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox7.Controls.Add(Me.CheckBox11)
        Me.GroupBox7.Location = New System.Drawing.Point(16, 168)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox7.TabIndex = 277
        Me.GroupBox7.TabStop = False
        '
        'CheckBox11
        '
        Me.CheckBox11.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox11.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox11.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox11.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox11.Name = "CheckBox11"
        Me.CheckBox11.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox11.TabIndex = 178
        Me.CheckBox11.Text = "CheckBox11"
        Me.CheckBox11.UseVisualStyleBackColor = False
        '
        'CheckBox12
        '
        Me.CheckBox12.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox12.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox12.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox12.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox12.Name = "CheckBox12"
        Me.CheckBox12.Size = New System.Drawing.Size(176, 18)
        Me.CheckBox12.TabIndex = 173
        Me.CheckBox12.Text = "CheckBox12"
        Me.CheckBox12.UseVisualStyleBackColor = False
        '
        'GroupBox8
        '
        Me.GroupBox8.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox8.Controls.Add(Me.RadioButton14)
        Me.GroupBox8.Controls.Add(Me.RadioButton13)
        Me.GroupBox8.Controls.Add(Me.CheckBox9)
        Me.GroupBox8.Location = New System.Drawing.Point(280, 360)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox8.TabIndex = 278
        Me.GroupBox8.TabStop = False
        '
        'RadioButton14
        '
        Me.RadioButton14.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton14.Checked = True
        Me.RadioButton14.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton14.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton14.Name = "RadioButton14"
        Me.RadioButton14.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton14.TabIndex = 175
        Me.RadioButton14.TabStop = True
        Me.RadioButton14.Text = "Diario"
        Me.RadioButton14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton13
        '
        Me.RadioButton13.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton13.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton13.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton13.Name = "RadioButton13"
        Me.RadioButton13.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton13.TabIndex = 174
        Me.RadioButton13.Text = "Movimiento"
        Me.RadioButton13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox9
        '
        Me.GroupBox9.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox9.Controls.Add(Me.RadioButton17)
        Me.GroupBox9.Controls.Add(Me.RadioButton16)
        Me.GroupBox9.Controls.Add(Me.RadioButton15)
        Me.GroupBox9.Controls.Add(Me.CheckBox13)
        Me.GroupBox9.Location = New System.Drawing.Point(16, 424)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox9.TabIndex = 279
        Me.GroupBox9.TabStop = False
        '
        'RadioButton17
        '
        Me.RadioButton17.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton17.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton17.Location = New System.Drawing.Point(160, 40)
        Me.RadioButton17.Name = "RadioButton17"
        Me.RadioButton17.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton17.TabIndex = 176
        Me.RadioButton17.Text = "Mensual"
        Me.RadioButton17.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton16
        '
        Me.RadioButton16.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton16.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton16.Location = New System.Drawing.Point(80, 40)
        Me.RadioButton16.Name = "RadioButton16"
        Me.RadioButton16.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton16.TabIndex = 175
        Me.RadioButton16.Text = "Diario"
        Me.RadioButton16.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton15
        '
        Me.RadioButton15.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton15.Checked = True
        Me.RadioButton15.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton15.Location = New System.Drawing.Point(0, 40)
        Me.RadioButton15.Name = "RadioButton15"
        Me.RadioButton15.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton15.TabIndex = 174
        Me.RadioButton15.TabStop = True
        Me.RadioButton15.Text = "Movimiento"
        Me.RadioButton15.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox13
        '
        Me.CheckBox13.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox13.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox13.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox13.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox13.Name = "CheckBox13"
        Me.CheckBox13.Size = New System.Drawing.Size(232, 18)
        Me.CheckBox13.TabIndex = 173
        Me.CheckBox13.Text = "CheckBox13"
        Me.CheckBox13.UseVisualStyleBackColor = False
        '
        'GroupBox6
        '
        Me.GroupBox6.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox6.Controls.Add(Me.RadioButton23)
        Me.GroupBox6.Controls.Add(Me.RadioButton22)
        Me.GroupBox6.Controls.Add(Me.RadioButton21)
        Me.GroupBox6.Controls.Add(Me.CheckBox14)
        Me.GroupBox6.Location = New System.Drawing.Point(544, 104)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox6.TabIndex = 280
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Orden de Producción"
        '
        'RadioButton23
        '
        Me.RadioButton23.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton23.Checked = True
        Me.RadioButton23.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton23.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton23.Name = "RadioButton23"
        Me.RadioButton23.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton23.TabIndex = 176
        Me.RadioButton23.TabStop = True
        Me.RadioButton23.Text = "Mensual"
        Me.RadioButton23.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton22
        '
        Me.RadioButton22.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton22.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton22.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton22.Name = "RadioButton22"
        Me.RadioButton22.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton22.TabIndex = 175
        Me.RadioButton22.Text = "Diario"
        Me.RadioButton22.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton21
        '
        Me.RadioButton21.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton21.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton21.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton21.Name = "RadioButton21"
        Me.RadioButton21.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton21.TabIndex = 174
        Me.RadioButton21.Text = "Movimiento"
        Me.RadioButton21.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox14
        '
        Me.CheckBox14.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox14.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox14.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox14.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox14.Name = "CheckBox14"
        Me.CheckBox14.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox14.TabIndex = 173
        Me.CheckBox14.Text = "CheckBox14"
        Me.CheckBox14.UseVisualStyleBackColor = False
        '
        'GroupBox10
        '
        Me.GroupBox10.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox10.Controls.Add(Me.CheckBox10)
        Me.GroupBox10.Location = New System.Drawing.Point(16, 360)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox10.TabIndex = 281
        Me.GroupBox10.TabStop = False
        '
        'GroupBox11
        '
        Me.GroupBox11.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox11.Controls.Add(Me.RadioButton26)
        Me.GroupBox11.Controls.Add(Me.RadioButton25)
        Me.GroupBox11.Controls.Add(Me.RadioButton24)
        Me.GroupBox11.Controls.Add(Me.CheckBox15)
        Me.GroupBox11.Location = New System.Drawing.Point(544, 168)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox11.TabIndex = 282
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Orden de Producción"
        '
        'RadioButton26
        '
        Me.RadioButton26.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton26.Checked = True
        Me.RadioButton26.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton26.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton26.Name = "RadioButton26"
        Me.RadioButton26.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton26.TabIndex = 176
        Me.RadioButton26.TabStop = True
        Me.RadioButton26.Text = "Mensual"
        Me.RadioButton26.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton25
        '
        Me.RadioButton25.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton25.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton25.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton25.Name = "RadioButton25"
        Me.RadioButton25.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton25.TabIndex = 175
        Me.RadioButton25.Text = "Diario"
        Me.RadioButton25.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton24
        '
        Me.RadioButton24.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton24.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton24.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton24.Name = "RadioButton24"
        Me.RadioButton24.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton24.TabIndex = 174
        Me.RadioButton24.Text = "Movimiento"
        Me.RadioButton24.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox15
        '
        Me.CheckBox15.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox15.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox15.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox15.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox15.Name = "CheckBox15"
        Me.CheckBox15.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox15.TabIndex = 173
        Me.CheckBox15.Text = "CheckBox15"
        Me.CheckBox15.UseVisualStyleBackColor = False
        '
        'GroupBox12
        '
        Me.GroupBox12.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox12.Controls.Add(Me.RadioButton29)
        Me.GroupBox12.Controls.Add(Me.RadioButton28)
        Me.GroupBox12.Controls.Add(Me.RadioButton27)
        Me.GroupBox12.Controls.Add(Me.CheckBox16)
        Me.GroupBox12.Location = New System.Drawing.Point(544, 240)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox12.TabIndex = 283
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Orden de Producción"
        '
        'RadioButton29
        '
        Me.RadioButton29.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton29.Checked = True
        Me.RadioButton29.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton29.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton29.Name = "RadioButton29"
        Me.RadioButton29.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton29.TabIndex = 176
        Me.RadioButton29.TabStop = True
        Me.RadioButton29.Text = "Mensual"
        Me.RadioButton29.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton28
        '
        Me.RadioButton28.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton28.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton28.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton28.Name = "RadioButton28"
        Me.RadioButton28.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton28.TabIndex = 175
        Me.RadioButton28.Text = "Diario"
        Me.RadioButton28.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton27
        '
        Me.RadioButton27.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton27.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton27.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton27.Name = "RadioButton27"
        Me.RadioButton27.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton27.TabIndex = 174
        Me.RadioButton27.Text = "Movimiento"
        Me.RadioButton27.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox16
        '
        Me.CheckBox16.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox16.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox16.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox16.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox16.Name = "CheckBox16"
        Me.CheckBox16.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox16.TabIndex = 173
        Me.CheckBox16.Text = "CheckBox16"
        Me.CheckBox16.UseVisualStyleBackColor = False
        '
        'GroupBox13
        '
        Me.GroupBox13.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox13.Controls.Add(Me.RadioButton32)
        Me.GroupBox13.Controls.Add(Me.RadioButton31)
        Me.GroupBox13.Controls.Add(Me.RadioButton30)
        Me.GroupBox13.Controls.Add(Me.CheckBox17)
        Me.GroupBox13.Location = New System.Drawing.Point(544, 304)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox13.TabIndex = 284
        Me.GroupBox13.TabStop = False
        Me.GroupBox13.Text = "Orden de Producción"
        '
        'RadioButton32
        '
        Me.RadioButton32.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton32.Checked = True
        Me.RadioButton32.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton32.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton32.Name = "RadioButton32"
        Me.RadioButton32.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton32.TabIndex = 176
        Me.RadioButton32.TabStop = True
        Me.RadioButton32.Text = "Mensual"
        Me.RadioButton32.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton31
        '
        Me.RadioButton31.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton31.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton31.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton31.Name = "RadioButton31"
        Me.RadioButton31.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton31.TabIndex = 175
        Me.RadioButton31.Text = "Diario"
        Me.RadioButton31.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton30
        '
        Me.RadioButton30.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton30.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton30.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton30.Name = "RadioButton30"
        Me.RadioButton30.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton30.TabIndex = 174
        Me.RadioButton30.Text = "Movimiento"
        Me.RadioButton30.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox17
        '
        Me.CheckBox17.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox17.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox17.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox17.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox17.Name = "CheckBox17"
        Me.CheckBox17.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox17.TabIndex = 173
        Me.CheckBox17.Text = "CheckBox17"
        Me.CheckBox17.UseVisualStyleBackColor = False
        '
        'GroupBox14
        '
        Me.GroupBox14.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox14.Controls.Add(Me.RadioButton20)
        Me.GroupBox14.Controls.Add(Me.RadioButton19)
        Me.GroupBox14.Controls.Add(Me.RadioButton18)
        Me.GroupBox14.Controls.Add(Me.CheckBox18)
        Me.GroupBox14.Location = New System.Drawing.Point(280, 424)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox14.TabIndex = 285
        Me.GroupBox14.TabStop = False
        '
        'RadioButton20
        '
        Me.RadioButton20.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton20.Checked = True
        Me.RadioButton20.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton20.Location = New System.Drawing.Point(160, 40)
        Me.RadioButton20.Name = "RadioButton20"
        Me.RadioButton20.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton20.TabIndex = 176
        Me.RadioButton20.TabStop = True
        Me.RadioButton20.Text = "Mensual"
        Me.RadioButton20.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton19
        '
        Me.RadioButton19.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton19.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton19.Location = New System.Drawing.Point(80, 40)
        Me.RadioButton19.Name = "RadioButton19"
        Me.RadioButton19.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton19.TabIndex = 175
        Me.RadioButton19.Text = "Diario"
        Me.RadioButton19.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton18
        '
        Me.RadioButton18.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton18.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton18.Location = New System.Drawing.Point(0, 40)
        Me.RadioButton18.Name = "RadioButton18"
        Me.RadioButton18.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton18.TabIndex = 174
        Me.RadioButton18.Text = "Movimiento"
        Me.RadioButton18.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox18
        '
        Me.CheckBox18.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox18.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox18.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox18.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox18.Name = "CheckBox18"
        Me.CheckBox18.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox18.TabIndex = 173
        Me.CheckBox18.Text = "CheckBox18"
        Me.CheckBox18.UseVisualStyleBackColor = False
        '
        'GroupBox15
        '
        Me.GroupBox15.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox15.Controls.Add(Me.RadioButton35)
        Me.GroupBox15.Controls.Add(Me.RadioButton34)
        Me.GroupBox15.Controls.Add(Me.RadioButton33)
        Me.GroupBox15.Controls.Add(Me.CheckBox19)
        Me.GroupBox15.Location = New System.Drawing.Point(544, 376)
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox15.TabIndex = 286
        Me.GroupBox15.TabStop = False
        '
        'RadioButton35
        '
        Me.RadioButton35.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton35.Checked = True
        Me.RadioButton35.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton35.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton35.Name = "RadioButton35"
        Me.RadioButton35.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton35.TabIndex = 176
        Me.RadioButton35.TabStop = True
        Me.RadioButton35.Text = "Mensual"
        Me.RadioButton35.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton34
        '
        Me.RadioButton34.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton34.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton34.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton34.Name = "RadioButton34"
        Me.RadioButton34.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton34.TabIndex = 175
        Me.RadioButton34.Text = "Diario"
        Me.RadioButton34.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton33
        '
        Me.RadioButton33.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton33.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton33.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton33.Name = "RadioButton33"
        Me.RadioButton33.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton33.TabIndex = 174
        Me.RadioButton33.Text = "Movimiento"
        Me.RadioButton33.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox19
        '
        Me.CheckBox19.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox19.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox19.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox19.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox19.Name = "CheckBox19"
        Me.CheckBox19.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox19.TabIndex = 173
        Me.CheckBox19.Text = "CheckBox19"
        Me.CheckBox19.UseVisualStyleBackColor = False
        '
        'GroupBox16
        '
        Me.GroupBox16.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox16.Controls.Add(Me.RadioButton38)
        Me.GroupBox16.Controls.Add(Me.RadioButton37)
        Me.GroupBox16.Controls.Add(Me.RadioButton36)
        Me.GroupBox16.Controls.Add(Me.CheckBox20)
        Me.GroupBox16.Location = New System.Drawing.Point(544, 440)
        Me.GroupBox16.Name = "GroupBox16"
        Me.GroupBox16.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox16.TabIndex = 287
        Me.GroupBox16.TabStop = False
        '
        'RadioButton38
        '
        Me.RadioButton38.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton38.Checked = True
        Me.RadioButton38.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton38.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton38.Name = "RadioButton38"
        Me.RadioButton38.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton38.TabIndex = 176
        Me.RadioButton38.TabStop = True
        Me.RadioButton38.Text = "Mensual"
        Me.RadioButton38.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton37
        '
        Me.RadioButton37.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton37.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton37.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton37.Name = "RadioButton37"
        Me.RadioButton37.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton37.TabIndex = 175
        Me.RadioButton37.Text = "Diario"
        Me.RadioButton37.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton36
        '
        Me.RadioButton36.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton36.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton36.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton36.Name = "RadioButton36"
        Me.RadioButton36.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton36.TabIndex = 174
        Me.RadioButton36.Text = "Movimiento"
        Me.RadioButton36.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox20
        '
        Me.CheckBox20.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox20.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox20.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox20.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox20.Name = "CheckBox20"
        Me.CheckBox20.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox20.TabIndex = 173
        Me.CheckBox20.Text = "CheckBox20"
        Me.CheckBox20.UseVisualStyleBackColor = False
        '
        'GroupBox17
        '
        Me.GroupBox17.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox17.Controls.Add(Me.RadioButton4)
        Me.GroupBox17.Controls.Add(Me.RadioButton3)
        Me.GroupBox17.Controls.Add(Me.CheckBox12)
        Me.GroupBox17.Location = New System.Drawing.Point(16, 232)
        Me.GroupBox17.Name = "GroupBox17"
        Me.GroupBox17.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox17.TabIndex = 288
        Me.GroupBox17.TabStop = False
        '
        'RadioButton4
        '
        Me.RadioButton4.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton4.Checked = True
        Me.RadioButton4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton4.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton4.TabIndex = 177
        Me.RadioButton4.TabStop = True
        Me.RadioButton4.Text = "Mensual"
        Me.RadioButton4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton3
        '
        Me.RadioButton3.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton3.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton3.TabIndex = 176
        Me.RadioButton3.Text = "Diario"
        Me.RadioButton3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.SteelBlue
        Me.Label9.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label9.Location = New System.Drawing.Point(0, 671)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(1028, 23)
        Me.Label9.TabIndex = 289
        Me.Label9.Text = "Este proceso tardara varios minutos..."
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox18
        '
        Me.GroupBox18.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox18.Controls.Add(Me.RadioButton2)
        Me.GroupBox18.Controls.Add(Me.RadioButton1)
        Me.GroupBox18.Controls.Add(Me.CheckBox5)
        Me.GroupBox18.Location = New System.Drawing.Point(280, 168)
        Me.GroupBox18.Name = "GroupBox18"
        Me.GroupBox18.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox18.TabIndex = 291
        Me.GroupBox18.TabStop = False
        '
        'RadioButton2
        '
        Me.RadioButton2.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton2.Checked = True
        Me.RadioButton2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton2.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton2.TabIndex = 177
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Mensual"
        Me.RadioButton2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton1
        '
        Me.RadioButton1.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton1.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton1.TabIndex = 176
        Me.RadioButton1.Text = "Diario"
        Me.RadioButton1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'label4
        '
        Me.label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.label4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.label4.Location = New System.Drawing.Point(818, 104)
        Me.label4.MaxLength = 0
        Me.label4.Multiline = True
        Me.label4.Name = "label4"
        Me.label4.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.label4.Size = New System.Drawing.Size(210, 557)
        Me.label4.TabIndex = 292
        Me.label4.TabStop = False
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.BackColor = System.Drawing.Color.Transparent
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button1.ForeColor = System.Drawing.Color.SteelBlue
        Me.Button1.Location = New System.Drawing.Point(818, 64)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(104, 24)
        Me.Button1.TabIndex = 293
        Me.Button1.Text = "&Desmarcar Todos"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'GroupBox19
        '
        Me.GroupBox19.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox19.Controls.Add(Me.RadioButton40)
        Me.GroupBox19.Controls.Add(Me.RadioButton41)
        Me.GroupBox19.Controls.Add(Me.RadioButton11)
        Me.GroupBox19.Controls.Add(Me.RadioButton12)
        Me.GroupBox19.Controls.Add(Me.RadioButton39)
        Me.GroupBox19.Controls.Add(Me.CheckBox21)
        Me.GroupBox19.Location = New System.Drawing.Point(16, 496)
        Me.GroupBox19.Name = "GroupBox19"
        Me.GroupBox19.Size = New System.Drawing.Size(520, 96)
        Me.GroupBox19.TabIndex = 294
        Me.GroupBox19.TabStop = False
        '
        'RadioButton40
        '
        Me.RadioButton40.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton40.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton40.Location = New System.Drawing.Point(376, 40)
        Me.RadioButton40.Name = "RadioButton40"
        Me.RadioButton40.Size = New System.Drawing.Size(128, 24)
        Me.RadioButton40.TabIndex = 178
        Me.RadioButton40.Text = "Diario por lote"
        Me.RadioButton40.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton41
        '
        Me.RadioButton41.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton41.Checked = True
        Me.RadioButton41.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton41.Location = New System.Drawing.Point(376, 64)
        Me.RadioButton41.Name = "RadioButton41"
        Me.RadioButton41.Size = New System.Drawing.Size(128, 24)
        Me.RadioButton41.TabIndex = 177
        Me.RadioButton41.TabStop = True
        Me.RadioButton41.Text = "Mensual por Lote"
        Me.RadioButton41.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton11
        '
        Me.RadioButton11.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton11.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton11.Location = New System.Drawing.Point(304, 16)
        Me.RadioButton11.Name = "RadioButton11"
        Me.RadioButton11.Size = New System.Drawing.Size(200, 24)
        Me.RadioButton11.TabIndex = 176
        Me.RadioButton11.Text = "Por Movimiento"
        Me.RadioButton11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton12
        '
        Me.RadioButton12.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton12.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton12.Location = New System.Drawing.Point(232, 40)
        Me.RadioButton12.Name = "RadioButton12"
        Me.RadioButton12.Size = New System.Drawing.Size(128, 24)
        Me.RadioButton12.TabIndex = 175
        Me.RadioButton12.Text = "Diario por Granja"
        Me.RadioButton12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton39
        '
        Me.RadioButton39.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton39.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton39.Location = New System.Drawing.Point(232, 64)
        Me.RadioButton39.Name = "RadioButton39"
        Me.RadioButton39.Size = New System.Drawing.Size(128, 24)
        Me.RadioButton39.TabIndex = 174
        Me.RadioButton39.Text = "Mensual por Granja"
        Me.RadioButton39.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox21
        '
        Me.CheckBox21.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox21.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox21.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox21.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox21.Name = "CheckBox21"
        Me.CheckBox21.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox21.TabIndex = 173
        Me.CheckBox21.Text = "Transferencias"
        Me.CheckBox21.UseVisualStyleBackColor = False
        '
        'GroupBox20
        '
        Me.GroupBox20.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox20.Controls.Add(Me.RadioButton44)
        Me.GroupBox20.Controls.Add(Me.RadioButton43)
        Me.GroupBox20.Controls.Add(Me.RadioButton42)
        Me.GroupBox20.Controls.Add(Me.CheckBox22)
        Me.GroupBox20.Location = New System.Drawing.Point(546, 510)
        Me.GroupBox20.Name = "GroupBox20"
        Me.GroupBox20.Size = New System.Drawing.Size(264, 64)
        Me.GroupBox20.TabIndex = 288
        Me.GroupBox20.TabStop = False
        '
        'RadioButton44
        '
        Me.RadioButton44.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton44.Checked = True
        Me.RadioButton44.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton44.Location = New System.Drawing.Point(176, 40)
        Me.RadioButton44.Name = "RadioButton44"
        Me.RadioButton44.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton44.TabIndex = 176
        Me.RadioButton44.TabStop = True
        Me.RadioButton44.Text = "Mensual"
        Me.RadioButton44.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton43
        '
        Me.RadioButton43.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton43.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton43.Location = New System.Drawing.Point(96, 40)
        Me.RadioButton43.Name = "RadioButton43"
        Me.RadioButton43.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton43.TabIndex = 175
        Me.RadioButton43.Text = "Diario"
        Me.RadioButton43.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton42
        '
        Me.RadioButton42.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton42.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton42.Location = New System.Drawing.Point(16, 40)
        Me.RadioButton42.Name = "RadioButton42"
        Me.RadioButton42.Size = New System.Drawing.Size(80, 24)
        Me.RadioButton42.TabIndex = 174
        Me.RadioButton42.Text = "Movimiento"
        Me.RadioButton42.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox22
        '
        Me.CheckBox22.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox22.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox22.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox22.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox22.Name = "CheckBox22"
        Me.CheckBox22.Size = New System.Drawing.Size(264, 18)
        Me.CheckBox22.TabIndex = 173
        Me.CheckBox22.Text = "Producción Pollitos"
        Me.CheckBox22.UseVisualStyleBackColor = False
        '
        'GroupBox23
        '
        Me.GroupBox23.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox23.Controls.Add(Me.RadioButton47)
        Me.GroupBox23.Controls.Add(Me.RadioButton48)
        Me.GroupBox23.Controls.Add(Me.CheckBox25)
        Me.GroupBox23.Location = New System.Drawing.Point(546, 599)
        Me.GroupBox23.Name = "GroupBox23"
        Me.GroupBox23.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox23.TabIndex = 297
        Me.GroupBox23.TabStop = False
        '
        'RadioButton47
        '
        Me.RadioButton47.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton47.Checked = True
        Me.RadioButton47.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton47.Location = New System.Drawing.Point(152, 32)
        Me.RadioButton47.Name = "RadioButton47"
        Me.RadioButton47.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton47.TabIndex = 175
        Me.RadioButton47.TabStop = True
        Me.RadioButton47.Text = "Diario"
        Me.RadioButton47.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton47.Visible = False
        '
        'RadioButton48
        '
        Me.RadioButton48.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton48.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton48.Location = New System.Drawing.Point(152, 8)
        Me.RadioButton48.Name = "RadioButton48"
        Me.RadioButton48.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton48.TabIndex = 174
        Me.RadioButton48.Text = "Movimiento"
        Me.RadioButton48.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton48.Visible = False
        '
        'CheckBox25
        '
        Me.CheckBox25.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox25.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox25.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox25.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox25.Name = "CheckBox25"
        Me.CheckBox25.Size = New System.Drawing.Size(168, 18)
        Me.CheckBox25.TabIndex = 173
        Me.CheckBox25.Text = "CheckBox25"
        Me.CheckBox25.UseVisualStyleBackColor = False
        '
        'GroupBox22
        '
        Me.GroupBox22.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox22.Controls.Add(Me.RadioButton45)
        Me.GroupBox22.Controls.Add(Me.RadioButton46)
        Me.GroupBox22.Controls.Add(Me.CheckBox24)
        Me.GroupBox22.Location = New System.Drawing.Point(16, 599)
        Me.GroupBox22.Name = "GroupBox22"
        Me.GroupBox22.Size = New System.Drawing.Size(256, 64)
        Me.GroupBox22.TabIndex = 299
        Me.GroupBox22.TabStop = False
        '
        'RadioButton45
        '
        Me.RadioButton45.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton45.Checked = True
        Me.RadioButton45.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton45.Location = New System.Drawing.Point(145, 34)
        Me.RadioButton45.Name = "RadioButton45"
        Me.RadioButton45.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton45.TabIndex = 175
        Me.RadioButton45.TabStop = True
        Me.RadioButton45.Text = "Diario"
        Me.RadioButton45.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RadioButton46
        '
        Me.RadioButton46.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RadioButton46.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.RadioButton46.Location = New System.Drawing.Point(145, 12)
        Me.RadioButton46.Name = "RadioButton46"
        Me.RadioButton46.Size = New System.Drawing.Size(96, 24)
        Me.RadioButton46.TabIndex = 174
        Me.RadioButton46.Text = "Movimiento"
        Me.RadioButton46.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBox24
        '
        Me.CheckBox24.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox24.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox24.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox24.Location = New System.Drawing.Point(8, 11)
        Me.CheckBox24.Name = "CheckBox24"
        Me.CheckBox24.Size = New System.Drawing.Size(168, 40)
        Me.CheckBox24.TabIndex = 173
        Me.CheckBox24.Text = "CheckBox24"
        Me.CheckBox24.UseVisualStyleBackColor = False
        '
        'GroupBox21
        '
        Me.GroupBox21.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox21.Controls.Add(Me.CheckBox23)
        Me.GroupBox21.Location = New System.Drawing.Point(284, 600)
        Me.GroupBox21.Name = "GroupBox21"
        Me.GroupBox21.Size = New System.Drawing.Size(256, 68)
        Me.GroupBox21.TabIndex = 298
        Me.GroupBox21.TabStop = False
        '
        'CheckBox23
        '
        Me.CheckBox23.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox23.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox23.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBox23.Location = New System.Drawing.Point(8, 16)
        Me.CheckBox23.Name = "CheckBox23"
        Me.CheckBox23.Size = New System.Drawing.Size(248, 18)
        Me.CheckBox23.TabIndex = 178
        Me.CheckBox23.Text = "CheckBox23"
        Me.CheckBox23.UseVisualStyleBackColor = False
        '
        'ProcesoIntegracionContable
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1028, 694)
        Me.Controls.Add(Me.WinPopup1)
        Me.Controls.Add(Me.GroupBox23)
        Me.Controls.Add(Me.GroupBox22)
        Me.Controls.Add(Me.GroupBox21)
        Me.Controls.Add(Me.GroupBox20)
        Me.Controls.Add(Me.GroupBox19)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.GroupBox18)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.GroupBox17)
        Me.Controls.Add(Me.GroupBox16)
        Me.Controls.Add(Me.GroupBox15)
        Me.Controls.Add(Me.GroupBox14)
        Me.Controls.Add(Me.GroupBox13)
        Me.Controls.Add(Me.GroupBox12)
        Me.Controls.Add(Me.GroupBox11)
        Me.Controls.Add(Me.GroupBox10)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox9)
        Me.Controls.Add(Me.GroupBox8)
        Me.Controls.Add(Me.GroupBox7)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.TextBox5)
        Me.Controls.Add(Me.Fecha2)
        Me.Controls.Add(Me.Fecha1)
        Me.Controls.Add(Me.cmdLimpiar)
        Me.Controls.Add(Me.cmdIntegrar)
        Me.Controls.Add(Me.BottomRightColor)
        Me.Controls.Add(Me.TopLeftColor)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Name = "ProcesoIntegracionContable"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Proceso de Integracion Contable"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox13.ResumeLayout(False)
        Me.GroupBox14.ResumeLayout(False)
        Me.GroupBox15.ResumeLayout(False)
        Me.GroupBox16.ResumeLayout(False)
        Me.GroupBox17.ResumeLayout(False)
        Me.GroupBox18.ResumeLayout(False)
        Me.GroupBox19.ResumeLayout(False)
        Me.GroupBox20.ResumeLayout(False)
        Me.GroupBox23.ResumeLayout(False)
        Me.GroupBox22.ResumeLayout(False)
        Me.GroupBox21.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
