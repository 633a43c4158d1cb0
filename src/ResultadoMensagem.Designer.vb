<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ResultadoMensagem
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ResultadoMensagem))
        Me.txtTela = New System.Windows.Forms.TextBox()
        Me.btnSim = New System.Windows.Forms.Button()
        Me.btnNao = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'txtTela
        '
        Me.txtTela.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTela.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTela.Location = New System.Drawing.Point(20, 15)
        Me.txtTela.Margin = New System.Windows.Forms.Padding(4)
        Me.txtTela.Multiline = True
        Me.txtTela.Name = "txtTela"
        Me.txtTela.Size = New System.Drawing.Size(743, 156)
        Me.txtTela.TabIndex = 8
        Me.txtTela.TabStop = False
        '
        'btnSim
        '
        Me.btnSim.BackColor = System.Drawing.Color.GreenYellow
        Me.btnSim.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSim.Location = New System.Drawing.Point(129, 192)
        Me.btnSim.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSim.Name = "btnSim"
        Me.btnSim.Size = New System.Drawing.Size(152, 41)
        Me.btnSim.TabIndex = 7
        Me.btnSim.Text = "Sim"
        Me.btnSim.UseVisualStyleBackColor = False
        '
        'btnNao
        '
        Me.btnNao.BackColor = System.Drawing.Color.GreenYellow
        Me.btnNao.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNao.Location = New System.Drawing.Point(315, 192)
        Me.btnNao.Margin = New System.Windows.Forms.Padding(4)
        Me.btnNao.Name = "btnNao"
        Me.btnNao.Size = New System.Drawing.Size(152, 41)
        Me.btnNao.TabIndex = 6
        Me.btnNao.Text = "Não"
        Me.btnNao.UseVisualStyleBackColor = False
        '
        'btnCancelar
        '
        Me.btnCancelar.BackColor = System.Drawing.Color.GreenYellow
        Me.btnCancelar.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelar.Location = New System.Drawing.Point(501, 192)
        Me.btnCancelar.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(152, 41)
        Me.btnCancelar.TabIndex = 5
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = False
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'ResultadoMensagem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(780, 248)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtTela)
        Me.Controls.Add(Me.btnSim)
        Me.Controls.Add(Me.btnNao)
        Me.Controls.Add(Me.btnCancelar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ResultadoMensagem"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aviso"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtTela As System.Windows.Forms.TextBox
    Friend WithEvents btnSim As System.Windows.Forms.Button
    Friend WithEvents btnNao As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
