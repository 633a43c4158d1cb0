<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormBancoDados
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormBancoDados))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cbxWhileOuTempo = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CbxHorasReiniciarApp = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cbxSegundosIniciar = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cbxMonitorarMesAtual = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbxSalvarXmlDiaria = New System.Windows.Forms.ComboBox()
        Me.cbxEnviarEmailXml = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cbxMinutosPesquisa = New System.Windows.Forms.ComboBox()
        Me.cbxDiasBuscas = New System.Windows.Forms.ComboBox()
        Me.cbxHabilitarTeset = New System.Windows.Forms.CheckBox()
        Me.cbxXMLPasta = New System.Windows.Forms.CheckBox()
        Me.btnSairSistema = New System.Windows.Forms.Button()
        Me.btnReiniciar = New System.Windows.Forms.Button()
        Me.lblInforme = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.btnGravar = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txbSenhaBancoDados = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txbUsuarioBancoDados = New System.Windows.Forms.TextBox()
        Me.txbNomeBancoDados = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txbLocalServidor = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cbxTipoEmissao = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 1, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(746, 517)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.cbxTipoEmissao)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.cbxWhileOuTempo)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.CbxHorasReiniciarApp)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.cbxSegundosIniciar)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.cbxMonitorarMesAtual)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.cbxSalvarXmlDiaria)
        Me.GroupBox1.Controls.Add(Me.cbxEnviarEmailXml)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.cbxMinutosPesquisa)
        Me.GroupBox1.Controls.Add(Me.cbxDiasBuscas)
        Me.GroupBox1.Controls.Add(Me.cbxHabilitarTeset)
        Me.GroupBox1.Controls.Add(Me.cbxXMLPasta)
        Me.GroupBox1.Controls.Add(Me.btnSairSistema)
        Me.GroupBox1.Controls.Add(Me.btnReiniciar)
        Me.GroupBox1.Controls.Add(Me.lblInforme)
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Controls.Add(Me.Button3)
        Me.GroupBox1.Controls.Add(Me.btnGravar)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txbSenhaBancoDados)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txbUsuarioBancoDados)
        Me.GroupBox1.Controls.Add(Me.txbNomeBancoDados)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txbLocalServidor)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(23, 23)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(700, 471)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.Red
        Me.Label13.Location = New System.Drawing.Point(364, 407)
        Me.Label13.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(286, 18)
        Me.Label13.TabIndex = 81
        Me.Label13.Text = "TIPO DE BUSCA WHILE OU TEMPO"
        '
        'cbxWhileOuTempo
        '
        Me.cbxWhileOuTempo.FormattingEnabled = True
        Me.cbxWhileOuTempo.Items.AddRange(New Object() {"WHILE", "TEMPO"})
        Me.cbxWhileOuTempo.Location = New System.Drawing.Point(367, 427)
        Me.cbxWhileOuTempo.Name = "cbxWhileOuTempo"
        Me.cbxWhileOuTempo.Size = New System.Drawing.Size(295, 24)
        Me.cbxWhileOuTempo.TabIndex = 80
        Me.cbxWhileOuTempo.Text = "WHILE"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(402, 375)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(162, 17)
        Me.Label12.TabIndex = 79
        Me.Label12.Text = "Horas para reiniciar App"
        '
        'CbxHorasReiniciarApp
        '
        Me.CbxHorasReiniciarApp.FormattingEnabled = True
        Me.CbxHorasReiniciarApp.Items.AddRange(New Object() {"0", "6", "8", "12", "24"})
        Me.CbxHorasReiniciarApp.Location = New System.Drawing.Point(573, 373)
        Me.CbxHorasReiniciarApp.Margin = New System.Windows.Forms.Padding(4)
        Me.CbxHorasReiniciarApp.Name = "CbxHorasReiniciarApp"
        Me.CbxHorasReiniciarApp.Size = New System.Drawing.Size(89, 24)
        Me.CbxHorasReiniciarApp.TabIndex = 78
        Me.CbxHorasReiniciarApp.Text = "0"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(354, 346)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(210, 17)
        Me.Label11.TabIndex = 77
        Me.Label11.Text = "Segundos para Iniciar Aplicativo"
        '
        'cbxSegundosIniciar
        '
        Me.cbxSegundosIniciar.FormattingEnabled = True
        Me.cbxSegundosIniciar.Items.AddRange(New Object() {"5", "10", "20", "30", "40", "50", "60"})
        Me.cbxSegundosIniciar.Location = New System.Drawing.Point(573, 344)
        Me.cbxSegundosIniciar.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxSegundosIniciar.Name = "cbxSegundosIniciar"
        Me.cbxSegundosIniciar.Size = New System.Drawing.Size(89, 24)
        Me.cbxSegundosIniciar.TabIndex = 76
        Me.cbxSegundosIniciar.Text = "30"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(61, 283)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(134, 17)
        Me.Label10.TabIndex = 75
        Me.Label10.Text = "Monitorar Mês Atual"
        '
        'cbxMonitorarMesAtual
        '
        Me.cbxMonitorarMesAtual.FormattingEnabled = True
        Me.cbxMonitorarMesAtual.Items.AddRange(New Object() {"Sim", "Não"})
        Me.cbxMonitorarMesAtual.Location = New System.Drawing.Point(208, 279)
        Me.cbxMonitorarMesAtual.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxMonitorarMesAtual.Name = "cbxMonitorarMesAtual"
        Me.cbxMonitorarMesAtual.Size = New System.Drawing.Size(89, 24)
        Me.cbxMonitorarMesAtual.TabIndex = 74
        Me.cbxMonitorarMesAtual.Text = "Sim"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(440, 320)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(124, 17)
        Me.Label8.TabIndex = 73
        Me.Label8.Text = "Enviar Xml Mensal"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(48, 368)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(153, 17)
        Me.Label9.TabIndex = 72
        Me.Label9.Text = "Salvar Xml diáriamente"
        '
        'cbxSalvarXmlDiaria
        '
        Me.cbxSalvarXmlDiaria.FormattingEnabled = True
        Me.cbxSalvarXmlDiaria.Items.AddRange(New Object() {"Sim", "Não"})
        Me.cbxSalvarXmlDiaria.Location = New System.Drawing.Point(208, 364)
        Me.cbxSalvarXmlDiaria.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxSalvarXmlDiaria.Name = "cbxSalvarXmlDiaria"
        Me.cbxSalvarXmlDiaria.Size = New System.Drawing.Size(89, 24)
        Me.cbxSalvarXmlDiaria.TabIndex = 71
        Me.cbxSalvarXmlDiaria.Text = "Não"
        '
        'cbxEnviarEmailXml
        '
        Me.cbxEnviarEmailXml.FormattingEnabled = True
        Me.cbxEnviarEmailXml.Items.AddRange(New Object() {"Sim", "Não"})
        Me.cbxEnviarEmailXml.Location = New System.Drawing.Point(573, 316)
        Me.cbxEnviarEmailXml.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxEnviarEmailXml.Name = "cbxEnviarEmailXml"
        Me.cbxEnviarEmailXml.Size = New System.Drawing.Size(89, 24)
        Me.cbxEnviarEmailXml.TabIndex = 70
        Me.cbxEnviarEmailXml.Text = "Sim"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(45, 336)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(147, 17)
        Me.Label7.TabIndex = 69
        Me.Label7.Text = "Dias anteriro p/ busca"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(14, 307)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(181, 17)
        Me.Label6.TabIndex = 68
        Me.Label6.Text = "Minu p/ iniciar Busca venda"
        '
        'cbxMinutosPesquisa
        '
        Me.cbxMinutosPesquisa.FormattingEnabled = True
        Me.cbxMinutosPesquisa.Items.AddRange(New Object() {"5", "10", "20", "30", "40", "50", "60"})
        Me.cbxMinutosPesquisa.Location = New System.Drawing.Point(208, 307)
        Me.cbxMinutosPesquisa.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxMinutosPesquisa.Name = "cbxMinutosPesquisa"
        Me.cbxMinutosPesquisa.Size = New System.Drawing.Size(89, 24)
        Me.cbxMinutosPesquisa.TabIndex = 67
        Me.cbxMinutosPesquisa.Text = "30"
        '
        'cbxDiasBuscas
        '
        Me.cbxDiasBuscas.FormattingEnabled = True
        Me.cbxDiasBuscas.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.cbxDiasBuscas.Location = New System.Drawing.Point(208, 336)
        Me.cbxDiasBuscas.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxDiasBuscas.Name = "cbxDiasBuscas"
        Me.cbxDiasBuscas.Size = New System.Drawing.Size(89, 24)
        Me.cbxDiasBuscas.TabIndex = 66
        Me.cbxDiasBuscas.Text = "2"
        '
        'cbxHabilitarTeset
        '
        Me.cbxHabilitarTeset.AutoSize = True
        Me.cbxHabilitarTeset.Location = New System.Drawing.Point(172, 249)
        Me.cbxHabilitarTeset.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxHabilitarTeset.Name = "cbxHabilitarTeset"
        Me.cbxHabilitarTeset.Size = New System.Drawing.Size(117, 21)
        Me.cbxHabilitarTeset.TabIndex = 65
        Me.cbxHabilitarTeset.Text = "Habilitar teste"
        Me.cbxHabilitarTeset.UseVisualStyleBackColor = True
        '
        'cbxXMLPasta
        '
        Me.cbxXMLPasta.AutoSize = True
        Me.cbxXMLPasta.Location = New System.Drawing.Point(47, 249)
        Me.cbxXMLPasta.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxXMLPasta.Name = "cbxXMLPasta"
        Me.cbxXMLPasta.Size = New System.Drawing.Size(117, 21)
        Me.cbxXMLPasta.TabIndex = 64
        Me.cbxXMLPasta.Text = "Xml Em Pasta"
        Me.cbxXMLPasta.UseVisualStyleBackColor = True
        '
        'btnSairSistema
        '
        Me.btnSairSistema.BackColor = System.Drawing.Color.GreenYellow
        Me.btnSairSistema.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSairSistema.Location = New System.Drawing.Point(534, 273)
        Me.btnSairSistema.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSairSistema.Name = "btnSairSistema"
        Me.btnSairSistema.Size = New System.Drawing.Size(128, 28)
        Me.btnSairSistema.TabIndex = 63
        Me.btnSairSistema.Text = "Sair Sistema"
        Me.btnSairSistema.UseVisualStyleBackColor = False
        '
        'btnReiniciar
        '
        Me.btnReiniciar.BackColor = System.Drawing.Color.GreenYellow
        Me.btnReiniciar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReiniciar.Location = New System.Drawing.Point(534, 193)
        Me.btnReiniciar.Margin = New System.Windows.Forms.Padding(4)
        Me.btnReiniciar.Name = "btnReiniciar"
        Me.btnReiniciar.Size = New System.Drawing.Size(128, 28)
        Me.btnReiniciar.TabIndex = 62
        Me.btnReiniciar.Text = "Reiniciar"
        Me.btnReiniciar.UseVisualStyleBackColor = False
        '
        'lblInforme
        '
        Me.lblInforme.AutoSize = True
        Me.lblInforme.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInforme.ForeColor = System.Drawing.Color.Red
        Me.lblInforme.Location = New System.Drawing.Point(42, 48)
        Me.lblInforme.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblInforme.Name = "lblInforme"
        Me.lblInforme.Size = New System.Drawing.Size(83, 25)
        Me.lblInforme.TabIndex = 61
        Me.lblInforme.Text = "informe"
        Me.lblInforme.Visible = False
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.GreenYellow
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(534, 145)
        Me.Button2.Margin = New System.Windows.Forms.Padding(4)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(128, 28)
        Me.Button2.TabIndex = 60
        Me.Button2.Text = "Cancelar"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.GreenYellow
        Me.Button3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.Location = New System.Drawing.Point(534, 235)
        Me.Button3.Margin = New System.Windows.Forms.Padding(4)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(128, 28)
        Me.Button3.TabIndex = 59
        Me.Button3.Text = "Sair"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'btnGravar
        '
        Me.btnGravar.BackColor = System.Drawing.Color.GreenYellow
        Me.btnGravar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGravar.Location = New System.Drawing.Point(534, 103)
        Me.btnGravar.Margin = New System.Windows.Forms.Padding(4)
        Me.btnGravar.Name = "btnGravar"
        Me.btnGravar.Size = New System.Drawing.Size(128, 28)
        Me.btnGravar.TabIndex = 58
        Me.btnGravar.Text = "Gravar"
        Me.btnGravar.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(42, 18)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(597, 29)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Configurações de acesso ao banco de dados SQL"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(44, 213)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(205, 20)
        Me.Label4.TabIndex = 56
        Me.Label4.Text = "Senha do Banco de dados"
        '
        'txbSenhaBancoDados
        '
        Me.txbSenhaBancoDados.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txbSenhaBancoDados.Location = New System.Drawing.Point(285, 204)
        Me.txbSenhaBancoDados.Margin = New System.Windows.Forms.Padding(4)
        Me.txbSenhaBancoDados.Name = "txbSenhaBancoDados"
        Me.txbSenhaBancoDados.Size = New System.Drawing.Size(203, 26)
        Me.txbSenhaBancoDados.TabIndex = 55
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(44, 175)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(220, 20)
        Me.Label3.TabIndex = 54
        Me.Label3.Text = "Usuário do Banco de Dados"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(44, 138)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(206, 20)
        Me.Label2.TabIndex = 53
        Me.Label2.Text = "Nome do Banco de Dados"
        '
        'txbUsuarioBancoDados
        '
        Me.txbUsuarioBancoDados.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txbUsuarioBancoDados.Location = New System.Drawing.Point(285, 166)
        Me.txbUsuarioBancoDados.Margin = New System.Windows.Forms.Padding(4)
        Me.txbUsuarioBancoDados.Name = "txbUsuarioBancoDados"
        Me.txbUsuarioBancoDados.Size = New System.Drawing.Size(203, 26)
        Me.txbUsuarioBancoDados.TabIndex = 52
        '
        'txbNomeBancoDados
        '
        Me.txbNomeBancoDados.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txbNomeBancoDados.Location = New System.Drawing.Point(285, 129)
        Me.txbNomeBancoDados.Margin = New System.Windows.Forms.Padding(4)
        Me.txbNomeBancoDados.Name = "txbNomeBancoDados"
        Me.txbNomeBancoDados.Size = New System.Drawing.Size(203, 26)
        Me.txbNomeBancoDados.TabIndex = 51
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(44, 96)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(140, 20)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Local do Servidor"
        '
        'txbLocalServidor
        '
        Me.txbLocalServidor.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txbLocalServidor.Location = New System.Drawing.Point(285, 92)
        Me.txbLocalServidor.Margin = New System.Windows.Forms.Padding(4)
        Me.txbLocalServidor.Name = "txbLocalServidor"
        Me.txbLocalServidor.Size = New System.Drawing.Size(203, 26)
        Me.txbLocalServidor.TabIndex = 49
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.GreenYellow
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(534, 54)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(128, 28)
        Me.Button1.TabIndex = 48
        Me.Button1.Text = "Testar"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Red
        Me.Label14.Location = New System.Drawing.Point(14, 401)
        Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(153, 18)
        Me.Label14.TabIndex = 83
        Me.Label14.Text = "TIPO DE EMISSÃO"
        '
        'cbxTipoEmissao
        '
        Me.cbxTipoEmissao.FormattingEnabled = True
        Me.cbxTipoEmissao.Items.AddRange(New Object() {"NFe", "NFCe/NFe"})
        Me.cbxTipoEmissao.Location = New System.Drawing.Point(17, 421)
        Me.cbxTipoEmissao.Name = "cbxTipoEmissao"
        Me.cbxTipoEmissao.Size = New System.Drawing.Size(295, 24)
        Me.cbxTipoEmissao.TabIndex = 82
        Me.cbxTipoEmissao.Text = "NFCe/NFe"
        '
        'FormBancoDados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Honeydew
        Me.ClientSize = New System.Drawing.Size(746, 517)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormBancoDados"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Banco de Dados"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CbxHorasReiniciarApp As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cbxSegundosIniciar As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cbxMonitorarMesAtual As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cbxSalvarXmlDiaria As System.Windows.Forms.ComboBox
    Friend WithEvents cbxEnviarEmailXml As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cbxMinutosPesquisa As System.Windows.Forms.ComboBox
    Friend WithEvents cbxDiasBuscas As System.Windows.Forms.ComboBox
    Friend WithEvents cbxHabilitarTeset As System.Windows.Forms.CheckBox
    Friend WithEvents cbxXMLPasta As System.Windows.Forms.CheckBox
    Friend WithEvents btnSairSistema As System.Windows.Forms.Button
    Friend WithEvents btnReiniciar As System.Windows.Forms.Button
    Friend WithEvents lblInforme As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents btnGravar As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txbSenhaBancoDados As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txbUsuarioBancoDados As System.Windows.Forms.TextBox
    Friend WithEvents txbNomeBancoDados As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txbLocalServidor As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents cbxWhileOuTempo As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cbxTipoEmissao As System.Windows.Forms.ComboBox
End Class
