<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MenuB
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
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Buttonventa = New System.Windows.Forms.Button()
        Me.Buttoncierre = New System.Windows.Forms.Button()
        Me.Buttonsalir = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Courgette", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(45, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(254, 81)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Calrirel"
        '
        'Buttonventa
        '
        Me.Buttonventa.Font = New System.Drawing.Font("Courgette", 14.0!)
        Me.Buttonventa.Location = New System.Drawing.Point(44, 100)
        Me.Buttonventa.Name = "Buttonventa"
        Me.Buttonventa.Size = New System.Drawing.Size(277, 40)
        Me.Buttonventa.TabIndex = 1
        Me.Buttonventa.Text = "Venta"
        Me.Buttonventa.UseVisualStyleBackColor = True
        '
        'Buttoncierre
        '
        Me.Buttoncierre.Font = New System.Drawing.Font("Courgette", 14.0!)
        Me.Buttoncierre.Location = New System.Drawing.Point(44, 146)
        Me.Buttoncierre.Name = "Buttoncierre"
        Me.Buttoncierre.Size = New System.Drawing.Size(277, 40)
        Me.Buttoncierre.TabIndex = 2
        Me.Buttoncierre.Text = "Cierre de caja"
        Me.Buttoncierre.UseVisualStyleBackColor = True
        '
        'Buttonsalir
        '
        Me.Buttonsalir.Font = New System.Drawing.Font("Courgette", 14.0!)
        Me.Buttonsalir.Location = New System.Drawing.Point(44, 192)
        Me.Buttonsalir.Name = "Buttonsalir"
        Me.Buttonsalir.Size = New System.Drawing.Size(277, 40)
        Me.Buttonsalir.TabIndex = 3
        Me.Buttonsalir.Text = "Salir"
        Me.Buttonsalir.UseVisualStyleBackColor = True
        '
        'MenuB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Teal
        Me.ClientSize = New System.Drawing.Size(369, 253)
        Me.Controls.Add(Me.Buttonsalir)
        Me.Controls.Add(Me.Buttoncierre)
        Me.Controls.Add(Me.Buttonventa)
        Me.Controls.Add(Me.Label3)
        Me.Font = New System.Drawing.Font("Courgette", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MenuB"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Menú"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label3 As Label
    Friend WithEvents Buttonventa As Button
    Friend WithEvents Buttoncierre As Button
    Friend WithEvents Buttonsalir As Button
End Class
