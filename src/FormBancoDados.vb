' Lets the user enter SQL Server connection details and several app options, test the connection,
' and store everything in three places: My.Settings, an encrypted eleven-line text file, and rows
' of tblConfiguracaoSat in the chosen database. On load the controls are filled from My.Settings.
' btnGravar_Click copies the controls into settings, then writes the file through
' RegistrarAcessoAoBanco and the table through ListaConfiguracaoSat, in that order.
' DescriptografarAcessobancoDados reads the same file back into My.Settings, so its line order
' must match the writer's. Several combo and check boxes also save their own setting as soon as
' they change, and two of them are held back during loading by the permitirEditar flag.
Imports System.Data.SqlClient
Imports System.IO
Public Class FormBancoDados

    ''' <summary>
    ''' Shared by Button1_Click and SalvarConfiguracaoSat. Each call replaces the connection and
    ''' command with new ones and disposes the connection in its Finally block, so no connection
    ''' stays open between calls.
    ''' </summary>
    Dim con As SqlConnection
    Dim strCon As String = "server = " & LocalServidor & ";" &
      "database = " & NomeBanco & "; " &
      "uid = " & UsuarioBanco & "; " &
      "pwd = " & SenhaBanco & ""
    Dim adpt As SqlDataAdapter
    Dim tabela As DataTable

    Dim Cmd As SqlCommand
    Dim dr As SqlDataReader

    Private incluindo As Boolean
    Private strCmdSalvar As String

    Dim teste As String
    Dim teste2 As String

    ''' <summary>
    ''' Filled only by Button1_Click from the text boxes, and used there to build the test
    ''' connection string.
    ''' </summary>
    Dim LocalServidor As String
    Dim NomeBanco As String
    Dim UsuarioBanco As String
    Dim SenhaBanco As String

    Dim codigo As String
    Dim resultado As MsgBoxResult
    ''' <summary>
    ''' Stays empty until formBancoDados_Load has filled the controls, so the two mutually exclusive
    ''' XML combo handlers ignore the changes that loading makes.
    ''' </summary>
    Dim permitirEditar As String = ""


    ''' <summary>
    ''' Disposing the form closes it without saving anything typed since the last save.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Tests the typed-in connection details without saving them. It opens a connection and asks
    ''' sys.databases whether a database with the typed name exists.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        LocalServidor = txbLocalServidor.Text
        NomeBanco = txbNomeBancoDados.Text
        UsuarioBanco = txbUsuarioBancoDados.Text
        SenhaBanco = txbSenhaBancoDados.Text

        teste = "server = " & txbLocalServidor.Text & ";" &
        "database = " & txbNomeBancoDados.Text & "; " &
        "uid = " & txbUsuarioBancoDados.Text & "; " &
        "pwd = " & txbSenhaBancoDados.Text & ""

        teste2 = "server = " & LocalServidor & ";" &
                        "database = " & NomeBanco & "; " &
                        "uid = " & UsuarioBanco & "; " &
                        "pwd = " & SenhaBanco & ""

        codigo = 0

        Dim sSql As String = "SELECT name FROM sys.databases WHERE name = @name"

        con = New SqlConnection(teste2)
        Cmd = New SqlCommand(sSql, con)
        ' The name is passed as a parameter, so quotes in it reach the query as data.
        Cmd.Parameters.AddWithValue("@name", NomeBanco)

        Try

            con.Open()

            dr = Cmd.ExecuteReader()
            ' When no row matches, no message is shown at all. Success is reported only when a
            ' non-empty name comes back.
            If dr.Read Then

                If Not dr.Item("name") Is DBNull.Value Then

                    Dim strNome As String = dr.Item("name").ToString

                    If strNome = "" Then

                    Else

                        MsgBox("Conexão Com Banco " & strNome & " realizada com sucesso!")
                    End If


                End If

            End If

        Catch ex As Exception
            ' Any failure to open the connection or run the query ends up here, with the full
            ' exception text.
            MsgBox("Não foi possivel conectar ao banco de dados, erro: " & vbNewLine & ex.ToString, MsgBoxStyle.Information, "Erro ao Conectar")
        Finally
            ' Runs whether or not the open succeeded, so the connection is released on both paths.
            con.Dispose()


        End Try

    End Sub

    ''' <summary>
    ''' Writes eleven lines, each passed through CriptografiaDoSistema.CriptografarArquivo. The
    ''' first four are the connection fields taken straight from the text boxes, and the last seven
    ''' are option settings.
    ''' </summary>
    Private Sub RegistrarAcessoAoBanco()
        Dim CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSat.txt"


        ' The file depends on Usar_BancoDados_Diferentes. The value is upper-cased first, so "s"
        ' and "S" both pick the second file. DescriptografarAcessobancoDados makes the identical
        ' choice, so both methods address the same file.
        If My.Settings.Usar_BancoDados_Diferentes.ToUpper = "S" Then
            CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSistema.txt"
        Else
            CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSat.txt"

        End If

        ' The StreamWriter constructor overwrites an existing file and throws if the folder is
        ' missing. That exception reaches the outer handler in btnGravar_Click.
        Dim objWriter As New StreamWriter(CaminhoDados)
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(txbLocalServidor.Text))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(txbNomeBancoDados.Text))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(txbUsuarioBancoDados.Text))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(txbSenhaBancoDados.Text))

        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.MonitorarXmlMesAtual))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.salvarXmlDiariamente))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.EnviarEmailXmlMensal))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.Sat_MinutosPesquisa))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.Sat_Dias_Pesquisas))

        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.Sat_HabilitarTeste))
        objWriter.WriteLine(CriptografiaDoSistema.CriptografarArquivo(My.Settings.Sat_LocalXmlSat))

        objWriter.Close()

    End Sub

    ''' <summary>
    ''' Restores My.Settings from the encrypted file. It returns True when at least one line was
    ''' read, and False when the file is missing or its first line is empty. Line N goes to the Nth
    ''' setting, in the order RegistrarAcessoAoBanco writes them. Lines after the eleventh are
    ''' counted but not used.
    ''' </summary>
    Public Function DescriptografarAcessobancoDados()

        Dim objReader As StreamReader
        Dim strLine As String

        Dim iContaLinha As Integer = 0

        Dim NFeLocalServidor As String = ""
        Dim NFeNomeBanco As String = ""

        Dim CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSat.txt"


        If My.Settings.Usar_BancoDados_Diferentes.ToUpper = "S" Then
            CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSistema.txt"
        Else
            CaminhoDados = "C:\Taltedex_\Banco\AcessoBancoDadosSat.txt"

        End If

        If IO.File.Exists(CaminhoDados) Then

            objReader = New StreamReader(CaminhoDados)

            strLine = objReader.ReadLine()

            Dim Conttable As Integer = 0
            Try


                ' In VB an empty string compares equal to Nothing, so an empty line ends the loop
                ' just as end of file does. Settings that come after that line keep their previous
                ' values.
                While strLine <> Nothing

                    Conttable = Conttable + 1

                    Dim result As String = ""

                    If strLine = "" Then

                    Else

                        result = CriptografiaDoSistema.Descriptografar(strLine)

                    End If


                    If Conttable = 1 Then
                        My.Settings.Sat_Local_Servidor = result

                    End If

                    If Conttable = 2 Then
                        My.Settings.Sat_Nome_Banco = result

                    End If

                    If Conttable = 3 Then
                        My.Settings.Sat_Usuario_Banco = result

                    End If

                    If Conttable = 4 Then
                        My.Settings.Sat_Senha_Banco = result

                    End If


                    If Conttable = 5 Then
                        My.Settings.MonitorarXmlMesAtual = result

                    End If

                    If Conttable = 6 Then
                        My.Settings.salvarXmlDiariamente = result

                    End If

                    If Conttable = 7 Then
                        My.Settings.EnviarEmailXmlMensal = result

                    End If

                    If Conttable = 8 Then
                        My.Settings.Sat_MinutosPesquisa = result

                    End If

                    If Conttable = 9 Then
                        My.Settings.Sat_Dias_Pesquisas = result

                    End If


                    If Conttable = 10 Then
                        My.Settings.Sat_HabilitarTeste = result

                    End If

                    If Conttable = 11 Then
                        My.Settings.Sat_LocalXmlSat = result

                    End If


                    strLine = objReader.ReadLine()

                End While

                ' Save runs only after the whole loop. If decryption throws, the Finally still
                ' closes the file, but nothing is saved to disk, even though settings already
                ' assigned stay changed in memory.
                My.Settings.Save()
            Finally
                objReader.Close()
            End Try

            ' Example: a file with three lines sets the server, database and user, leaves the
            ' other settings untouched, and returns True.
            If Conttable > 0 Then
                Return (True)

            End If
        End If


        Return (False)

    End Function

    Private Sub formBancoDados_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' Only the exact lowercase "p" checks the box. Setting Checked can raise
            ' CheckedChanged, which writes the same value back through XML_Pasta.
            If My.Settings.Sat_LocalXmlSat = "p" Then
                cbxXMLPasta.Checked = True
            Else
                cbxXMLPasta.Checked = False
            End If

            cbxDiasBuscas.Text = My.Settings.Sat_Dias_Pesquisas
            cbxMinutosPesquisa.Text = My.Settings.Sat_MinutosPesquisa

            txbLocalServidor.Text = My.Settings.Sat_Local_Servidor
            txbNomeBancoDados.Text = My.Settings.Sat_Nome_Banco
            txbUsuarioBancoDados.Text = My.Settings.Sat_Usuario_Banco
            txbSenhaBancoDados.Text = My.Settings.Sat_Senha_Banco

            cbxEnviarEmailXml.Text = My.Settings.EnviarEmailXmlMensal
            cbxSalvarXmlDiaria.Text = My.Settings.salvarXmlDiariamente

            cbxSegundosIniciar.Text = My.Settings.SegundosIniciar
            CbxHorasReiniciarApp.Text = My.Settings.HorasParaReiniciar

            ' Set after cbxEnviarEmailXml and cbxSalvarXmlDiaria are filled, so their
            ' SelectedIndexChanged handlers do not rewrite settings while the form loads.
            permitirEditar = "Sim"

            ' Any stored value other than "T", including an empty one, shows WHILE.
            If My.Settings.Emissao_While_ou_Tempo = "T" Then
                cbxWhileOuTempo.Text = "TEMPO"
            Else
                cbxWhileOuTempo.Text = "WHILE"
            End If

            ' An empty TipoEmissa leaves whatever the combo already shows.
            If My.Settings.TipoEmissa <> "" Then
                cbxTipoEmissao.Text = My.Settings.TipoEmissa
            End If


        Catch ex As Exception
            MsgBox("Erro: " & vbNewLine & ex.ToString)
        Finally

        End Try

    End Sub

    Private Sub btnGravar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGravar.Click

        ' Any failure in this block is shown in a message. The success message at the end shows
        ' only when every step finished without an exception.
        Try

            ' These settings are updated before the database write because SalvarConfiguracaoSat
            ' builds its connection string from them, so the rows land in the newly entered
            ' database.
            My.Settings.Sat_Local_Servidor = txbLocalServidor.Text
            My.Settings.Sat_Nome_Banco = txbNomeBancoDados.Text
            My.Settings.Sat_Usuario_Banco = txbUsuarioBancoDados.Text
            My.Settings.Sat_Senha_Banco = txbSenhaBancoDados.Text
            My.Settings.SegundosIniciar = cbxSegundosIniciar.Text
            My.Settings.TipoEmissa = cbxTipoEmissao.Text
            ' Save failures are swallowed here so that the remaining steps still run.
            Try
                My.Settings.Save()
            Catch ex As Exception

            End Try

            ' Anything other than exactly "TEMPO" is stored as "W".
            If cbxWhileOuTempo.Text = "TEMPO" Then
                My.Settings.Emissao_While_ou_Tempo = "T"
            Else
                My.Settings.Emissao_While_ou_Tempo = "W"
            End If


            Try
                My.Settings.Save()
            Catch ex As Exception

            End Try

            ' Runs before the file and the table are written, so both receive the current days and
            ' minutes. If the days box is empty, salvar_Dias only shows a message, and the steps
            ' below still run with the older values.
            salvar_Dias()

            RegistrarAcessoAoBanco()

            ' SalvarConfiguracaoSat shows its own open and execute errors and does not raise them.
            ' The success label can therefore appear even when some rows were not written.
            ListaConfiguracaoSat()

            lblInforme.Visible = True
            lblInforme.Text = "Novo banco Gravado com sucesso! Click Reiniciar."
        Catch ex As Exception
            MsgBox("Erro: " & vbNewLine & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes ten option settings to tblConfiguracaoSat, opening one connection per setting, with
    ''' an empty observation. The results of the individual calls are ignored, and the function
    ''' always returns True.
    ''' </summary>
    Private Function ListaConfiguracaoSat()

        SalvarConfiguracaoSat("Sat_Dias_Pesquisas", My.Settings.Sat_Dias_Pesquisas, "")
        SalvarConfiguracaoSat("Sat_MinutosPesquisa", My.Settings.Sat_MinutosPesquisa, "")
        SalvarConfiguracaoSat("EnviarEmailXmlMensal", My.Settings.EnviarEmailXmlMensal, "")
        SalvarConfiguracaoSat("salvarXmlDiariamente", My.Settings.salvarXmlDiariamente, "")

        SalvarConfiguracaoSat("Sat_HabilitarTeste", My.Settings.Sat_HabilitarTeste, "")
        SalvarConfiguracaoSat("Sat_LocalXmlSat", My.Settings.Sat_LocalXmlSat, "")
        SalvarConfiguracaoSat("MonitorarXmlMesAtual", My.Settings.MonitorarXmlMesAtual, "")

        SalvarConfiguracaoSat("SegundosIniciar", My.Settings.SegundosIniciar, "")
        SalvarConfiguracaoSat("Sat_Busca_Automatica", My.Settings.Sat_Busca_Automatica, "")
        SalvarConfiguracaoSat("HorasParaReiniciar", My.Settings.HorasParaReiniciar, "")

        Return (True)

    End Function

    ''' <summary>
    ''' Inserts or updates one row of tblConfiguracaoSat keyed by Descricao. The connection string
    ''' is built from the My.Settings values current at call time. Returns True on success, and
    ''' False after showing the error.
    ''' </summary>
    Private Function SalvarConfiguracaoSat(Nomeconfiguracao, Definicao, Obs)

        Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";" &
                           "database = " & My.Settings.Sat_Nome_Banco & ";
        uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""


        Dim sSql As String
        sSql = vbNewLine & "declare @Contem as int;" & vbNewLine
        sSql = sSql & "declare @Nomeconfiguracao as nvarchar(max);" & vbNewLine
        sSql = sSql & "declare @Definicao as nvarchar(max);" & vbNewLine
        sSql = sSql & "declare @Obs as nvarchar(max);" & vbNewLine
        sSql = sSql & "" & vbNewLine
        sSql = sSql & "set @Nomeconfiguracao = @pNomeconfiguracao" & vbNewLine
        sSql = sSql & "set @Definicao = @pDefinicao" & vbNewLine
        sSql = sSql & "set @Obs = @pObs" & vbNewLine
        sSql = sSql & "" & vbNewLine
        ' Counts the existing rows for the name. For example, a first call for Sat_Dias_Pesquisas
        ' finds 0 and inserts a row; a later call finds 1 and updates that row's Definicao.
        sSql = sSql & "set @Contem = (select COUNT(*) from tblConfiguracaoSat where Descricao in (@Nomeconfiguracao) )" & vbNewLine
        sSql = sSql & "" & vbNewLine
        ' This select returns a result set that ExecuteNonQuery discards. It does not affect which
        ' branch runs.
        sSql = sSql & "select @Contem " & vbNewLine
        sSql = sSql & "" & vbNewLine
        sSql = sSql & "if @Contem = 0" & vbNewLine
        ' New rows get fixed values for idUnica and NomePc, plus the server's current time.
        sSql = sSql & "insert into tblConfiguracaoSat (a.Descricao, a.Definicao, a.Obs, a.idUnica, a.NomePc, a.DataHoraAtualizacao)" & vbNewLine
        sSql = sSql & "values " & vbNewLine
        sSql = sSql & "(@Nomeconfiguracao, @Definicao, @Obs, '0', 'AppSat', GETDATE())" & vbNewLine
        sSql = sSql & "" & vbNewLine
        sSql = sSql & "else" & vbNewLine
        sSql = sSql & "" & vbNewLine
        ' The update changes only Definicao, so Obs and DataHoraAtualizacao keep their inserted
        ' values. It applies to every row with that Descricao.
        sSql = sSql & "update tblConfiguracaoSat set  Definicao = @Definicao where Descricao = @Nomeconfiguracao"
        'Criando a conexao com o DB
        con = New SqlConnection(strCon)
        Cmd = New SqlCommand(sSql, con)
        ' The arguments are untyped. If turns a Nothing argument into an empty string before it is
        ' sent as a parameter.
        Cmd.Parameters.AddWithValue("@pNomeconfiguracao", If(Nomeconfiguracao, ""))
        Cmd.Parameters.AddWithValue("@pDefinicao", If(Definicao, ""))
        Cmd.Parameters.AddWithValue("@pObs", If(Obs, ""))

        Try
            'abrindo a conexao com o banco de dados
            con.Open()
            Cmd.ExecuteNonQuery()

        Catch ex As Exception

            MsgBox("Não foi possivel conectar ao banco de dados para salvar Configuracao do Sat, erro 01:" & vbNewLine & ex.ToString, MsgBoxStyle.Information, "Erro ao Conectar")
            Return (False)
        Finally
            'Fechar a conexao
            con.Dispose()

        End Try
        Return (True)


    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Closes the form in the same way as Button3, saving nothing.
        Me.Dispose()

    End Sub

    Private Sub btnReiniciar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReiniciar.Click
        Form1.Restart()
    End Sub

    Private Sub btnSairSistema_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSairSistema.Click
        ' Ends the whole application, not just this form.
        Application.Exit()

    End Sub

    Private Sub formBancoDados_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub

    ''' <summary>
    ''' Stores "p" when the box is checked and an empty string otherwise, and saves at once. The
    ''' load handler reads "p" back to decide the box state.
    ''' </summary>
    Public Sub XML_Pasta()

        If cbxXMLPasta.Checked = True Then
            My.Settings.Sat_LocalXmlSat = "p"
            My.Settings.Save()

        End If

        If cbxXMLPasta.Checked = False Then
            My.Settings.Sat_LocalXmlSat = ""
            My.Settings.Save()

        End If


    End Sub

    Private Sub cbxXMLPasta_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxXMLPasta.CheckedChanged

        XML_Pasta()

    End Sub

    Private Sub cbxHabilitarTeset_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxHabilitarTeset.CheckedChanged

        ' Saves immediately, without going through btnGravar_Click, storing "Sim" or "Nao" written
        ' without an accent.
        If cbxHabilitarTeset.Checked = True Then
            My.Settings.Sat_HabilitarTeste = "Sim"
            My.Settings.Save()

        ElseIf cbxHabilitarTeset.Checked = False Then
            My.Settings.Sat_HabilitarTeste = "Nao"
            My.Settings.Save()

        Else

        End If

    End Sub

    ''' <summary>
    ''' When the days box is empty, it shows a message and returns without saving either the days or
    ''' the minutes.
    ''' </summary>
    Public Sub salvar_Dias()

        If cbxDiasBuscas.Text = "" Then
            MsgBox("Selecione quantos dias o app deve buscar venda pentes")
            Return
        End If
        My.Settings.Sat_Dias_Pesquisas = cbxDiasBuscas.Text
        My.Settings.Sat_MinutosPesquisa = cbxMinutosPesquisa.Text
        My.Settings.Save()

        btnSairSistema.Focus()

    End Sub


    Private Sub cbxDiasBuscas_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxDiasBuscas.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Choosing "Sim" here forces the monthly email option to "Não" and saves both, so at most one
    ''' of the two is "Sim" after this handler runs. Other choices are not saved by this handler.
    ''' </summary>
    Private Sub cbxSalvarXmlDiaria_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxSalvarXmlDiaria.SelectedIndexChanged

        If permitirEditar = "Sim" Then


            If cbxSalvarXmlDiaria.Text = "Sim" Then
                My.Settings.salvarXmlDiariamente = cbxSalvarXmlDiaria.Text
                My.Settings.Save()
                ' Setting the other combo's text can raise its handler, which does nothing because
                ' the new value is not "Sim".
                cbxEnviarEmailXml.Text = "Não"
                My.Settings.EnviarEmailXmlMensal = cbxEnviarEmailXml.Text
                My.Settings.Save()
                Button3.Focus()

            End If



        End If


    End Sub

    ''' <summary>
    ''' Mirrors cbxSalvarXmlDiaria's handler with the two options swapped.
    ''' </summary>
    Private Sub cbxEnviarEmailXml_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxEnviarEmailXml.SelectedIndexChanged

        If permitirEditar = "Sim" Then


            If cbxEnviarEmailXml.Text = "Sim" Then
                My.Settings.EnviarEmailXmlMensal = cbxEnviarEmailXml.Text
                My.Settings.Save()
                cbxSalvarXmlDiaria.Text = "Não"
                My.Settings.salvarXmlDiariamente = cbxSalvarXmlDiaria.Text
                My.Settings.Save()
                Button3.Focus()

            End If



        End If

    End Sub

    Private Sub cbxMinutosPesquisa_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxMinutosPesquisa.SelectedIndexChanged

    End Sub

    Private Sub cbxMonitorarMesAtual_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxMonitorarMesAtual.SelectedIndexChanged

        ' Saves on every change, with no permitirEditar check, so loading can trigger it as well.
        My.Settings.MonitorarXmlMesAtual = cbxMonitorarMesAtual.Text
        My.Settings.Save()

    End Sub

    Private Sub CbxHorasReiniciarApp_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CbxHorasReiniciarApp.SelectedIndexChanged

        ' Only assigns the setting. It reaches disk on the next My.Settings.Save, such as the ones
        ' in btnGravar_Click.
        My.Settings.HorasParaReiniciar = CbxHorasReiniciarApp.Text


    End Sub

    ''' <summary>
    ''' SegundosIniciar is read from this combo only by btnGravar_Click.
    ''' </summary>
    Private Sub cbxSegundosIniciar_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxSegundosIniciar.SelectedIndexChanged

    End Sub


    ''' <summary>
    ''' Changing the mode has no immediate effect. It is stored only when btnGravar_Click runs, and
    ''' restored into this combo on load.
    ''' </summary>
    Private Sub cbxWhileOuTempo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxWhileOuTempo.SelectedIndexChanged


        Try


        Catch ex As Exception

        End Try


    End Sub
End Class
