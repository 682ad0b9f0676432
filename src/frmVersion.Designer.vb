<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVersion
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.nudVersion = New System.Windows.Forms.NumericUpDown()
        Me.txtMejora = New System.Windows.Forms.TextBox()
        Me.btnRegistrar = New System.Windows.Forms.Button()
        CType(Me.nudVersion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'nudVersion
        '
        Me.nudVersion.Location = New System.Drawing.Point(178, 24)
        Me.nudVersion.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.nudVersion.Name = "nudVersion"
        Me.nudVersion.Size = New System.Drawing.Size(120, 23)
        Me.nudVersion.TabIndex = 0
        '
        'txtMejora
        '
        Me.txtMejora.Location = New System.Drawing.Point(178, 58)
        Me.txtMejora.Name = "txtMejora"
        Me.txtMejora.Size = New System.Drawing.Size(475, 23)
        Me.txtMejora.TabIndex = 1
        '
        'btnRegistrar
        '
        Me.btnRegistrar.Location = New System.Drawing.Point(178, 94)
        Me.btnRegistrar.Name = "btnRegistrar"
        Me.btnRegistrar.Size = New System.Drawing.Size(142, 23)
        Me.btnRegistrar.TabIndex = 2
        Me.btnRegistrar.Text = "Registrar versión"
        Me.btnRegistrar.UseVisualStyleBackColor = True
        '
        'frmVersion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.btnRegistrar)
        Me.Controls.Add(Me.txtMejora)
        Me.Controls.Add(Me.nudVersion)
        Me.Name = "frmVersion"
        Me.Text = "frmVersion"
        CType(Me.nudVersion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents nudVersion As NumericUpDown
    Friend WithEvents txtMejora As TextBox
    Friend WithEvents btnRegistrar As Button
End Class
