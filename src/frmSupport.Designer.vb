<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSupport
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
        lvClients = New ListView()
        ClientAlias = New ColumnHeader()
        GUID = New ColumnHeader()
        btnRefresh = New Button()
        btnConnect = New Button()
        Label1 = New Label()
        txtTargetGuid = New TextBox()
        btnNuevaVersion = New Button()
        btnDesconectar = New Button()
        picScreen = New FocusablePictureBox()
        CType(picScreen, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lvClients
        ' 
        lvClients.Columns.AddRange(New ColumnHeader() {ClientAlias, GUID})
        lvClients.FullRowSelect = True
        lvClients.Location = New Point(327, 4)
        lvClients.MultiSelect = False
        lvClients.Name = "lvClients"
        lvClients.Size = New Size(416, 93)
        lvClients.TabIndex = 0
        lvClients.UseCompatibleStateImageBehavior = False
        lvClients.View = View.Details
        ' 
        ' ClientAlias
        ' 
        ClientAlias.Text = "Alias"
        ClientAlias.Width = 150
        ' 
        ' GUID
        ' 
        GUID.Text = "GUID"
        GUID.Width = 250
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Location = New Point(749, 3)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(105, 25)
        btnRefresh.TabIndex = 1
        btnRefresh.Text = "Actualizar lista"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' btnConnect
        ' 
        btnConnect.Location = New Point(749, 35)
        btnConnect.Name = "btnConnect"
        btnConnect.Size = New Size(105, 25)
        btnConnect.TabIndex = 2
        btnConnect.Text = "Conectar"
        btnConnect.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(0, 8)
        Label1.Name = "Label1"
        Label1.Size = New Size(89, 13)
        Label1.TabIndex = 3
        Label1.Text = "GUID de destino:"
        ' 
        ' txtTargetGuid
        ' 
        txtTargetGuid.Location = New Point(95, 5)
        txtTargetGuid.Name = "txtTargetGuid"
        txtTargetGuid.Size = New Size(227, 20)
        txtTargetGuid.TabIndex = 4
        ' 
        ' btnNuevaVersion
        ' 
        btnNuevaVersion.Location = New Point(95, 29)
        btnNuevaVersion.Name = "btnNuevaVersion"
        btnNuevaVersion.Size = New Size(180, 20)
        btnNuevaVersion.TabIndex = 6
        btnNuevaVersion.Text = "Nueva versión"
        btnNuevaVersion.UseVisualStyleBackColor = True
        ' 
        ' btnDesconectar
        ' 
        btnDesconectar.BackColor = Color.IndianRed
        btnDesconectar.Location = New Point(749, 66)
        btnDesconectar.Name = "btnDesconectar"
        btnDesconectar.Size = New Size(105, 31)
        btnDesconectar.TabIndex = 7
        btnDesconectar.Text = "Desconectar"
        btnDesconectar.UseVisualStyleBackColor = False
        btnDesconectar.Visible = False
        ' 
        ' picScreen
        ' 
        picScreen.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        picScreen.Location = New Point(0, 103)
        picScreen.Name = "picScreen"
        picScreen.Size = New Size(867, 381)
        picScreen.SizeMode = PictureBoxSizeMode.StretchImage
        picScreen.TabIndex = 5
        ' 
        ' frmSupport
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(867, 484)
        Controls.Add(btnDesconectar)
        Controls.Add(btnNuevaVersion)
        Controls.Add(picScreen)
        Controls.Add(txtTargetGuid)
        Controls.Add(Label1)
        Controls.Add(btnConnect)
        Controls.Add(btnRefresh)
        Controls.Add(lvClients)
        KeyPreview = True
        Name = "frmSupport"
        Text = "frmSupport"
        CType(picScreen, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lvClients As ListView
    Friend WithEvents ClientAlias As ColumnHeader
    Friend WithEvents GUID As ColumnHeader
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnConnect As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtTargetGuid As TextBox
    Friend WithEvents picScreen As FocusablePictureBox
    Friend WithEvents btnNuevaVersion As Button
    Friend WithEvents btnDesconectar As Button
End Class
