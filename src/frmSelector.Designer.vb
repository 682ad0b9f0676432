<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelector
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnCliente = New System.Windows.Forms.Button()
        Me.btnSoporte = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnCliente
        '
        Me.btnCliente.Location = New System.Drawing.Point(260, 35)
        Me.btnCliente.Name = "btnCliente"
        Me.btnCliente.Size = New System.Drawing.Size(130, 23)
        Me.btnCliente.TabIndex = 0
        Me.btnCliente.Text = "Modo cliente"
        Me.btnCliente.UseVisualStyleBackColor = True
        '
        'btnSoporte
        '
        Me.btnSoporte.Location = New System.Drawing.Point(398, 35)
        Me.btnSoporte.Name = "btnSoporte"
        Me.btnSoporte.Size = New System.Drawing.Size(130, 23)
        Me.btnSoporte.TabIndex = 1
        Me.btnSoporte.Text = "Modo soporte"
        Me.btnSoporte.UseVisualStyleBackColor = True
        '
        'frmSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.btnSoporte)
        Me.Controls.Add(Me.btnCliente)
        Me.Name = "frmSelector"
        Me.Text = "frmSelector"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnCliente As Button
    Friend WithEvents btnSoporte As Button
End Class
