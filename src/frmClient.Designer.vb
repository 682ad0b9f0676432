<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmClient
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmClient))
        Me.lblGUID = New System.Windows.Forms.Label()
        Me.txtGuid = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnCopiar = New System.Windows.Forms.Button()
        Me.btnWeb = New System.Windows.Forms.Button()
        Me.btnWhatsapp = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnDesconectar = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblGUID
        '
        Me.lblGUID.AutoSize = True
        Me.lblGUID.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblGUID.Location = New System.Drawing.Point(51, 154)
        Me.lblGUID.Name = "lblGUID"
        Me.lblGUID.Size = New System.Drawing.Size(63, 21)
        Me.lblGUID.TabIndex = 0
        Me.lblGUID.Text = "Código:"
        '
        'txtGuid
        '
        Me.txtGuid.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.txtGuid.Location = New System.Drawing.Point(120, 151)
        Me.txtGuid.Name = "txtGuid"
        Me.txtGuid.Size = New System.Drawing.Size(469, 29)
        Me.txtGuid.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(195, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(185, 37)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Lanrelin Desk"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(195, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(286, 28)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Sistema de escritorio remoto"
        '
        'btnCopiar
        '
        Me.btnCopiar.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.btnCopiar.Location = New System.Drawing.Point(120, 186)
        Me.btnCopiar.Name = "btnCopiar"
        Me.btnCopiar.Size = New System.Drawing.Size(244, 34)
        Me.btnCopiar.TabIndex = 4
        Me.btnCopiar.Text = "Copiar código"
        Me.btnCopiar.UseVisualStyleBackColor = True
        '
        'btnWeb
        '
        Me.btnWeb.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.btnWeb.Location = New System.Drawing.Point(120, 266)
        Me.btnWeb.Name = "btnWeb"
        Me.btnWeb.Size = New System.Drawing.Size(244, 34)
        Me.btnWeb.TabIndex = 5
        Me.btnWeb.Text = "Visitar lanrelin.example"
        Me.btnWeb.UseVisualStyleBackColor = True
        '
        'btnWhatsapp
        '
        Me.btnWhatsapp.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.btnWhatsapp.Location = New System.Drawing.Point(120, 226)
        Me.btnWhatsapp.Name = "btnWhatsapp"
        Me.btnWhatsapp.Size = New System.Drawing.Size(244, 34)
        Me.btnWhatsapp.TabIndex = 6
        Me.btnWhatsapp.Text = "Enviar por WhatsApp"
        Me.btnWhatsapp.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(51, 21)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(138, 107)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'btnDesconectar
        '
        Me.btnDesconectar.BackColor = System.Drawing.Color.IndianRed
        Me.btnDesconectar.Location = New System.Drawing.Point(414, 183)
        Me.btnDesconectar.Name = "btnDesconectar"
        Me.btnDesconectar.Size = New System.Drawing.Size(175, 34)
        Me.btnDesconectar.TabIndex = 8
        Me.btnDesconectar.Text = "Desconectar"
        Me.btnDesconectar.UseVisualStyleBackColor = False
        Me.btnDesconectar.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(195, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(151, 28)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Versión: 1.0.03"
        '
        'frmClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(688, 363)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnDesconectar)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnWhatsapp)
        Me.Controls.Add(Me.btnWeb)
        Me.Controls.Add(Me.btnCopiar)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtGuid)
        Me.Controls.Add(Me.lblGUID)
        Me.Name = "frmClient"
        Me.Text = "Lanrelin Desk"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblGUID As Label
    Friend WithEvents txtGuid As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents btnCopiar As Button
    Friend WithEvents btnWeb As Button
    Friend WithEvents btnWhatsapp As Button
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents btnDesconectar As Button
    Friend WithEvents Label3 As Label
End Class
