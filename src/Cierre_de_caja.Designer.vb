<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Cierre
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
        Me.Buttoncrsalir = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Buttoncrsalir
        '
        Me.Buttoncrsalir.BackColor = System.Drawing.Color.Gold
        Me.Buttoncrsalir.Font = New System.Drawing.Font("Courgette", 18.0!)
        Me.Buttoncrsalir.Location = New System.Drawing.Point(12, 12)
        Me.Buttoncrsalir.Name = "Buttoncrsalir"
        Me.Buttoncrsalir.Size = New System.Drawing.Size(94, 43)
        Me.Buttoncrsalir.TabIndex = 0
        Me.Buttoncrsalir.Text = "Salir"
        Me.Buttoncrsalir.UseVisualStyleBackColor = False
        '
        'Cierre
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Teal
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.Buttoncrsalir)
        Me.Name = "Cierre"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cierre de caja"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Buttoncrsalir As Button
End Class
