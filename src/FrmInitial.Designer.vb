<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmInitial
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmInitial))
        Me.PanelFooter = New System.Windows.Forms.Panel()
        Me.lblPorcentaje = New System.Windows.Forms.Label()
        Me.lblBytes = New System.Windows.Forms.Label()
        Me.lblPatch = New System.Windows.Forms.Label()
        Me.ProgressDownload = New System.Windows.Forms.ProgressBar()
        Me.PanelFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelFooter
        '
        Me.PanelFooter.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(28, Byte), Integer))
        Me.PanelFooter.Controls.Add(Me.lblPorcentaje)
        Me.PanelFooter.Controls.Add(Me.lblBytes)
        Me.PanelFooter.Controls.Add(Me.lblPatch)
        Me.PanelFooter.Controls.Add(Me.ProgressDownload)
        Me.PanelFooter.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelFooter.Location = New System.Drawing.Point(0, 0)
        Me.PanelFooter.Name = "PanelFooter"
        Me.PanelFooter.Size = New System.Drawing.Size(565, 65)
        Me.PanelFooter.TabIndex = 4
        '
        'lblPorcentaje
        '
        Me.lblPorcentaje.BackColor = System.Drawing.Color.Transparent
        Me.lblPorcentaje.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblPorcentaje.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPorcentaje.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblPorcentaje.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPorcentaje.Location = New System.Drawing.Point(498, 38)
        Me.lblPorcentaje.Name = "lblPorcentaje"
        Me.lblPorcentaje.Size = New System.Drawing.Size(54, 22)
        Me.lblPorcentaje.TabIndex = 31
        Me.lblPorcentaje.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBytes
        '
        Me.lblBytes.BackColor = System.Drawing.Color.Transparent
        Me.lblBytes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblBytes.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBytes.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblBytes.Location = New System.Drawing.Point(152, 38)
        Me.lblBytes.Name = "lblBytes"
        Me.lblBytes.Size = New System.Drawing.Size(271, 22)
        Me.lblBytes.TabIndex = 30
        Me.lblBytes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblPatch
        '
        Me.lblPatch.BackColor = System.Drawing.Color.Transparent
        Me.lblPatch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblPatch.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPatch.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblPatch.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPatch.Location = New System.Drawing.Point(44, 0)
        Me.lblPatch.Name = "lblPatch"
        Me.lblPatch.Size = New System.Drawing.Size(444, 22)
        Me.lblPatch.TabIndex = 29
        Me.lblPatch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressDownload
        '
        Me.ProgressDownload.Location = New System.Drawing.Point(47, 25)
        Me.ProgressDownload.Name = "ProgressDownload"
        Me.ProgressDownload.Size = New System.Drawing.Size(505, 10)
        Me.ProgressDownload.TabIndex = 28
        '
        'FrmInitial
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(565, 65)
        Me.Controls.Add(Me.PanelFooter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmInitial"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AGUpdate"
        Me.PanelFooter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelFooter As Panel
    Friend WithEvents lblPorcentaje As Label
    Friend WithEvents lblBytes As Label
    Friend WithEvents lblPatch As Label
    Friend WithEvents ProgressDownload As ProgressBar
End Class
