' Main window that supervises a background emission worker and its SQL Server settings. Load
' allows a single instance, checks the emission type, and calls IniciarTela, whose last step sets
' iniciarRelogio to "Sim" and so lets the ControleSat timer work. Each tick animates the dot
' counter. It starts the worker thread in TEMPO or WHILE mode. After a start delay it runs iniciar
' once, then rechecks the connection every ten minutes. iniciar validates the connection settings
' and may launch a start script and restart the application; otherwise BuscandoDadosBanco loads
' configuration and the PDV list and marks the app "Iniciado". String fields holding "Sim", "Nao",
' "s" or "" act as the shared flags between these steps.
Option Explicit On
Imports System.IO
Imports System
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Diagnostics
Public Class Form1

    ''' <summary>
    ''' Built once, when the form instance is constructed, from the settings as they are at that
    ''' moment; later changes to the settings do not reach this string. Connect Timeout=3 makes a
    ''' failed Open give up after three seconds.
    ''' </summary>
    Dim strCon_Sat As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";
uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "; Min Pool Size=5;Max Pool Size=250; Connect Timeout=3"

    ''' <summary>
    ''' Shared connection that LimparRegistrosdeConsultasDB and SalvarPdvsMonitorado each replace
    ''' with a new instance and dispose after use.
    ''' </summary>
    Dim con_Sat As New SqlClient.SqlConnection(strCon_Sat)
    Dim Cmd_Sat As SqlClient.SqlCommand
    Dim dr_Sat As SqlClient.SqlDataReader
    Dim strCmdSalvar_Sat As String
    Dim resultado_Sat As MsgBoxResult
    Dim strCmdAlterar_Sat As String

    ''' <summary>
    ''' Empty until iniciar runs; iniciar sets it to "iniciado" as its first step and to "Ok" after
    ''' a successful load, and the tick calls iniciar only while it is empty.
    ''' </summary>
    Dim ConfirmacaoBanco As String = ""
    ''' <summary>
    ''' "sim" while iniciar runs and "Configurar" when the named database was not found; while it is
    ''' non-empty, the tick skips the ten-minute connection recheck.
    ''' </summary>
    Dim InicializacaoAndamento As String = ""

    Dim datahoraatual As Date
    Dim vintequatrohoras As Date
    Dim DataHoraInicio As Date
    ''' <summary>
    ''' IniciarTela first stores a clock string here and sets "Sim" only as its last step, so if
    ''' IniciarTela fails partway, the tick stays idle.
    ''' </summary>
    Public iniciarRelogio As String

    ''' <summary>
    ''' The tick does nothing database-related until Now reaches this time; IniciarTela resets it to
    ''' now plus SegundosIniciar.
    ''' </summary>
    Dim DataHoraInicioAplicativo As Date = Now.AddMinutes(1)
    Dim DataHoraVerificarConexao As Date = Now
    ''' <summary>
    ''' Time of the last recheck by the tick. For example, after a check at 10:00, the next one runs
    ''' on the first tick after 10:10.
    ''' </summary>
    Public DataHoraUltimaConsutabancodados As Date = Now

    Dim mySC As ServiceProcess.ServiceController

    Private Sub BancoDeDadosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BancoDeDadosToolStripMenuItem.Click
        Abrirbancodados()
    End Sub
    ''' <summary>
    ''' Stops the app, hides this form and shows the database dialog modally, then checks the
    ''' emission type again. Only "NFe" or "NFCe/NFe" go on to restart the screen state and mark the
    ''' app "Iniciado"; any other value leaves it "Parado". The Finally block shows the form again
    ''' on every exit path, including Exit Sub and exceptions.
    ''' </summary>
    Private Sub Abrirbancodados()
        Try
            BuscarAutomatc_ = "Nao"
            lblAppSituacao.Text = "Parado"
            SituacaoAplicativo = "Parado"
            lblAppSituacao.ForeColor = Color.Red
            Me.Visible = False
            FormBancoDados.ShowDialog()
            ' The empty "NFe" branch falls through to the label just as the GoTo does, so both
            ' accepted values reach the same code.
            If My.Settings.TipoEmissa = "NFe" Then

            ElseIf My.Settings.TipoEmissa = "NFCe/NFe" Then
                GoTo continuar
            Else
                MsgBox("É preciso selecionar o tipo de emissão NFe ou NFCe/NFe")
                Exit Sub
            End If
continuar:

            If My.Settings.Emissao_While_ou_Tempo = "T" Then
                lblWhileTempo.Text = "TEMPO"
            Else
                lblWhileTempo.Text = "WHILE"
            End If


            lblAppSituacao.Text = "Iniciado"
            SituacaoAplicativo = "Iniciado"
            lblAppSituacao.ForeColor = Color.Blue
            BuscarAutomatc_ = "Nao"
            IniciarTela()
            iniciarApp()
            lblAplicativo.Text = "Aplicativo " & My.Settings.TipoEmissa
        Catch ex As Exception
            Exit Sub
        Finally
            Me.Visible = True
            Me.Enabled = True
        End Try
    End Sub

    Private Sub ConfiguraçãoPastasEmissorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfiguraçãoPastasEmissorToolStripMenuItem.Click
        Try
            Me.Visible = False
            FormNFe_Configuracao.ShowDialog()
        Catch ex As Exception
        Finally
            Me.Visible = True
            Me.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Cycles "" → "." → ".." → "..." → "" on each tick; any other text is left unchanged.
    ''' Status_F_NFCe appends this text, so the status label appears animated.
    ''' </summary>
    Public Sub Contadoroperacao()
        Try
            Select Case lblContador.Text
                Case ""
                    lblContador.Text = "."
                Case "."
                    lblContador.Text = ".."
                Case ".."
                    lblContador.Text = "..."
                Case "..."
                    lblContador.Text = ""
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Shows connected or disconnected from IniciarSQL.CarregarBancosEncontrados. The first success
    ''' for this form instance (contadorIniciarApp 0) also runs BuscandoDadosBanco, and the counter
    ''' increment keeps later rechecks from reloading.
    ''' </summary>
    Public Sub conexaoBanco()
        Try
            If IniciarSQL.CarregarBancosEncontrados() Then
                lblConexao.Text = My.Settings.Sat_Nome_Banco & " Conectado"
                lblConexao.ForeColor = Color.Blue
                If contadorIniciarApp = 0 Then
                    BuscandoDadosBanco()
                    contadorIniciarApp = contadorIniciarApp + 1
                End If
            Else
                lblConexao.Text = My.Settings.Sat_Nome_Banco & " Desconectado"
                lblConexao.ForeColor = Color.Red
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Every status value gets its text plus the dots. Only "Erro" and "Falha" turn red; every
    ''' other value is blue. VerificarCuponsNFCe treats blue as one of its conditions to proceed.
    ''' </summary>
    Private Sub Status_F_NFCe()
        Try
            If Status_FuncaoNFCe = "Busca" Then
                lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                lblStatus.ForeColor = Color.Blue
            Else
                If Status_FuncaoNFCe = "Gerar" Then
                    lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                    lblStatus.ForeColor = Color.Blue
                Else
                    If Status_FuncaoNFCe = "Emitir" Then
                        lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                        lblStatus.ForeColor = Color.Blue
                    Else
                        If Status_FuncaoNFCe = "Erro" Then
                            lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                            lblStatus.ForeColor = Color.Red
                        Else
                            If Status_FuncaoNFCe = "Falha" Then
                                lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                                lblStatus.ForeColor = Color.Red
                            Else
                                If Status_FuncaoNFCe = "Etapa" Then
                                    lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                                    lblStatus.ForeColor = Color.Blue
                                Else
                                    lblStatus.Text = Status_FuncaoNFCe & lblContador.Text
                                    lblStatus.ForeColor = Color.Blue
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' With settings "2" and "30", this reads "Buscar Por 2 dias anterior! E 30 minutos
            ' após!".
            lblDiasBuscaAutomatica.Text = "Buscar Por " & My.Settings.Sat_Dias_Pesquisas & " dias anterior! E " & My.Settings.Sat_MinutosPesquisa & " minutos após!"
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Aborts a worker that is still running before it starts the timed search. On the first call
    ''' trdNFCE is Nothing, and the inner Catch absorbs that exception. IsBackground lets the
    ''' process end without waiting for the thread.
    ''' </summary>
    Private Sub IniciarBuscaTempo()
        Try
            Try
                If trdNFCE.IsAlive Then trdNFCE.Abort()
            Catch

            End Try
            trdNFCE = New Thread(AddressOf BuscarNFCe_A_Emitir_PorTempo)
            trdNFCE.IsBackground = True
            trdNFCE.Start()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' One reference serves both modes, so starting a worker in either mode aborts whichever one is
    ''' still alive.
    ''' </summary>
    Dim trdNFCE As System.Threading.Thread
    ''' <summary>
    ''' The ticks do nothing until iniciarRelogio is "Sim". The clock label is updated on every
    ''' tick, whether or not that gate is open.
    ''' </summary>
    Private Sub ControleSat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControleSat.Tick
        Try
            datahoraatual = Now
            If iniciarRelogio = "Sim" Then
                Contadoroperacao()
                If My.Settings.Emissao_While_ou_Tempo = "T" Then
                    If lblAppSituacao.Text = "Iniciado" Then
                        ' In TEMPO mode the thread starts only while ExeculcaoWhileTempo is empty;
                        ' it is set to "s" before the start, so later ticks skip this step.
                        If ExeculcaoWhileTempo = "" Then
                            ExeculcaoWhileTempo = "s"
                            IniciarBuscaTempo()
                        End If
                    End If
                    ' Cleared in TEMPO mode so that switching to WHILE mode lets the branch below
                    ' start a worker.
                    BuscarAutomatc_ = "Nao"
                Else

                    ' In WHILE mode a worker starts when the flag is not "Sim" and the status is
                    ' "Iniciado". btnParar and Abrirbancodados set the flag to "Nao", so the first
                    ' tick after the app is started again aborts the old thread and starts a new
                    ' one.
                    If Not BuscarAutomatc_ = "Sim" And lblAppSituacao.Text = "Iniciado" Then
                        BuscarAutomatc_ = "Sim"
                        Try
                            If trdNFCE.IsAlive Then trdNFCE.Abort()
                        Catch
                        End Try
                        trdNFCE = New Thread(AddressOf BuscarNFCe_A_Emitir)
                        trdNFCE.IsBackground = True
                        trdNFCE.Start()
                    End If
                End If
                Status_F_NFCe()
                If DataHoraInicioAplicativo <= Now Then
                    ' iniciar makes ConfirmacaoBanco non-empty as its first step, so later ticks
                    ' do not repeat it.
                    If ConfirmacaoBanco = "" Then
                        iniciar()
                    End If
                    If InicializacaoAndamento = "" Then
                        ' Ten-minute recheck. It is skipped while iniciar runs or while the
                        ' database is marked "Configurar".
                        If DataHoraUltimaConsutabancodados < Now.AddMinutes(-10) Then
                            DataHoraUltimaConsutabancodados = Now
                            conexaoBanco()
                        End If
                    End If
                End If
            End If
            ' Clock plus ContadorEmissao, which Load resets to 0.
            lblHorario.Text = Now.ToString("HH:mm:ss") & "     " & ContadorEmissao
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs taskkill /F /IM with the given name plus ".exe" in a hidden window and blocks until
    ''' taskkill exits.
    ''' </summary>
    Public Sub KillExecultavel(ByVal Execultavel)
        Dim info As ProcessStartInfo = New ProcessStartInfo("taskkill", "/F /IM " & Execultavel & ".exe")
        info.WindowStyle = ProcessWindowStyle.Hidden
        Dim proc1 As New Process
        proc1.StartInfo = info
        proc1.Start()
        proc1.WaitForExit()
    End Sub
    ''' <summary>
    ''' For each .exe in the folder, it strips the folder text, every ".exe" and the backslashes to
    ''' get a bare name, and passes the path without extension to KillExecultavel. For example,
    ''' folder C:\App with C:\App\Prog.exe gives "Prog". It returns the last file's name, or "" when
    ''' the folder has no .exe.
    ''' </summary>
    Private Function BuscarNomeExeAplicativo(ByVal pasta) As Object
        Dim nome = ""
        For Each caminhoArquivo In Directory.GetFiles(pasta, "*.exe")
            Dim file = Replace(caminhoArquivo, "" & pasta & "", "")
            nome = Replace(file, ".exe", "")
            nome = Replace(nome, "\", "")
            Dim caminhoSemExtensao = Replace(caminhoArquivo, ".exe", "")
            KillExecultavel(caminhoSemExtensao)
        Next
        Return nome
    End Function
    ''' <summary>
    ''' Counts running processes with the name returned by BuscarNomeExeAplicativo. It returns False
    ''' only when more than one matches; it returns True otherwise, including after an exception.
    ''' </summary>
    Private Function AlpicattivoEmUso()
        Try
            Dim Qtd = 0
            Dim nomeexe As String = BuscarNomeExeAplicativo(Application.StartupPath)
            For Each processo As Process In Process.GetProcesses
                If processo.ProcessName = nomeexe Then
                    Qtd = Qtd + 1
                End If
            Next
            If Qtd > 1 Then
                Return False
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            If AlpicattivoEmUso() Then
            Else
                Application.Exit()
            End If

            ' The company row and the general configuration are loaded only when
            ' FormBancoDados.DescriptografarAcessobancoDados returns True.
            If FormBancoDados.DescriptografarAcessobancoDados() Then
                CarregarDadosEmpresaAoIniciar()
                BuscarConfiguracaoGeral.CarregarConfiguracaoGeral()
            End If
            ContadorEmissao = 0
            If My.Settings.Emissao_While_ou_Tempo = "T" Then
                lblWhileTempo.Text = "TEMPO"
            Else
                lblWhileTempo.Text = "WHILE"
            End If
            ' Any emission type other than the two accepted ones opens the database dialog through
            ' Abrirbancodados and leaves Load early. IniciarTela then runs only if that dialog
            ' ends with a valid type.
            If My.Settings.TipoEmissa = "NFe" Then

            ElseIf My.Settings.TipoEmissa = "NFCe/NFe" Then
                GoTo continuar
            Else
                MsgBox("É preciso selecionar o tipo de emissão NFe ou NFCe/NFe")
                Abrirbancodados()
                Exit Sub
            End If
continuar:
            IniciarTela()
            ' Empty rather than "Sim", so the WHILE branch of the tick can start a worker once the
            ' status is "Iniciado".
            BuscarAutomatc_ = ""
            lblAplicativo.Text = "Aplicativo " & My.Settings.TipoEmissa
        Catch ex As Exception

        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads the first tblDadosEmpresa row for code 1, shows the name and CNPJ, and copies them
    ''' into settings without saving. It returns False for an empty server setting, no rows, or an
    ''' exception, and True otherwise. Count on the server string is its character count.
    ''' </summary>
    Private Function CarregarDadosEmpresaAoIniciar()
        If My.Settings.Usar_BancoDados_Diferentes.ToUpper = "S" Then
            lblusarBancoDados.Text = "Usar Banco de Dados Dierentes : Sim"
        Else
            lblusarBancoDados.Text = "Usar Banco de Dados Dierentes : Não"
        End If
        Dim idEmpresa = 1
        Dim strCon = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
        Dim strCon_Sat = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";
        uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
        Dim strCmd_Sat = "SELECT top 1 RasaoSocial, CnpjEmpresa FROM tblDadosEmpresa  (NOLOCK) where CodigoEmpresa ='" & idEmpresa & "'"
        Dim con_Sat As New SqlClient.SqlConnection(strCon)
        Dim Cmd_Sat As New SqlClient.SqlCommand(strCmd_Sat, con_Sat)
        Dim dr_Sat As SqlClient.SqlDataReader
        If My.Settings.Sat_Local_Servidor.Count > 0 Then

        Else
            Return False
            Exit Function
        End If
        Try
            con_Sat.Open()
            dr_Sat = Cmd_Sat.ExecuteReader
            If dr_Sat.Read Then
                Dim RasaoSocial As String = dr_Sat.Item("RasaoSocial").ToString
                Dim cnpjEmpresa As String = dr_Sat.Item("CnpjEmpresa").ToString
                lblRasaoEmpresa.Text = RasaoSocial & " - " & cnpjEmpresa.ToUpper
                My.Settings.RasaoSocial = RasaoSocial
                My.Settings.cnpjEmpresa = cnpjEmpresa
                Return True
            ElseIf Not dr_Sat.HasRows Then
                Return False
            End If
        Catch ex As Exception
            Return False
            Exit Function
        Finally
            ' Runs on every path inside the Try, including the Return True from a read row;
            ' closing the connection also ends the reader.
            con_Sat.Dispose()
            Cmd_Sat.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Clear removes the columns as well, so the single PDV column is added again, sized to the
    ''' third column of TableLayoutPanel4. If the Fill fails, the inner Catch leaves the DataSet
    ''' without the table. The loop then throws, and the outer Catch leaves the list empty without
    ''' calling Atualiza_pdvs.
    ''' </summary>
    Public Sub CarregarListaCaixas()
        Try
            lstPDVs.Clear()
            Dim pdvwidth = TableLayoutPanel4.GetColumnWidths(2)
            lstPDVs.Items.Clear()
            lstPDVs.View = View.Details
            lstPDVs.Columns.Add("         PDV   ", pdvwidth, HorizontalAlignment.Left)
            lstPDVs.CheckBoxes = True
            lstPDVs.FullRowSelect = True
            Dim strCmd As String = ""
            ' isnull turns missing Monitorado and NomeSat values into empty strings, so those two
            ' always convert to String below.
            strCmd = "select NumeroPcTerminal,numcadcaixa,
        isnull(Monitorado,'') as Monitorado,isnull(NomeSat,'') as NomeSat
        from tblCadastroCaixa (NOLOCK) "
            Dim con As New SqlClient.SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";
                uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "")
            Dim cmd As New SqlClient.SqlCommand(strCmd)
            cmd.Connection = con
            Dim ds As New DataSet
            Dim adp As New SqlClient.SqlDataAdapter
            Try
                con.Open()
                adp.SelectCommand = cmd
                adp.Fill(ds, "tblCadastroCaixa")
                con.Close()
            Catch ex As Exception
            Finally
                con.Dispose()
            End Try
            Dim cont = 0
            For i = 0 To ds.Tables("tblCadastroCaixa").Rows.Count - 1
                Dim pdvhostname As String = ds.Tables("tblCadastroCaixa").Rows(i)("NumeroPcTerminal")
                Dim numcadcaixa As String = ds.Tables("tblCadastroCaixa").Rows(i)("numcadcaixa")
                Dim monitorado As String = ds.Tables("tblCadastroCaixa").Rows(i)("Monitorado")
                Dim nome_sat As String = ds.Tables("tblCadastroCaixa").Rows(i)("NomeSat")
                Dim caixa As New ListViewItem
                caixa.Text = numcadcaixa & ""
                ' Only the exact value "Sim" checks the box.
                If monitorado = "Sim" Then
                    caixa.Checked = True
                Else
                    caixa.Checked = False
                End If
                lstPDVs.Items.Add(caixa)
                cont = cont + 1
            Next
            ' Writes the checked numbers back into Sat_PDVs_Monitorados, so the setting follows
            ' the database flags after each reload.
            Atualiza_pdvs()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a list such as "1','3" from the checked items 1 and 3, so a caller can wrap it in
    ''' quotes for an IN list. cont counts every item, checked or not. If there are items but none
    ''' is checked, the saved list becomes empty.
    ''' </summary>
    Public Sub Atualiza_pdvs()
        Try
            Dim sb As New StringBuilder()
            Dim cont As Integer = 0

            For Each item As ListViewItem In lstPDVs.Items
                If item.Checked Then

                    sb.Append(item.Text)
                    sb.Append("','")
                End If

                cont += 1
            Next

            If cont > 0 Then
                If sb.Length > 0 Then sb.Remove(sb.Length - 3, 3)
                Dim list = sb.ToString
                My.Settings.Sat_PDVs_Monitorados = list
                Try

                    My.Settings.Save()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Takes the extension with or without a leading "*": both ".lock" and "*.lock" become the
    ''' pattern "*.lock".
    ''' </summary>
    Private Function LocalizarArquivos(ByVal diretorio As String, ByVal recursive As System.IO.SearchOption, _
ByVal ext As String) As List(Of System.IO.FileInfo)
        Return System.IO.Directory.GetFiles( _
            diretorio, "*" & _
            If(ext.StartsWith("*"), ext.Substring(1), ext), recursive) _
        .Select(Function(p) New System.IO.FileInfo(p)) _
        .ToList()
    End Function
    ''' <summary>
    ''' With a folder set, it deletes the .lock files in the CNPJ subfolder, kills every process
    ''' with the executable name from BuscarNomeExe, and starts that executable again. A missing
    ''' subfolder makes GetFiles throw, so nothing is killed or started. An empty name makes
    ''' Process.Start throw, and the Catch ends the method.
    ''' </summary>
    Public Sub IniciarUniNFCe()
        Try
            If My.Settings.PastaUniNFe = "" Then
                Exit Sub
            End If

            Dim PastaEmpresa = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa
            Dim Extensao = ".lock"

            Dim LocateArquivos = LocalizarArquivos(PastaEmpresa, IO.SearchOption.TopDirectoryOnly, Extensao)
            For Each f In LocateArquivos
                My.Computer.FileSystem.DeleteFile(PastaEmpresa & "\" & f.Name)
            Next

            Dim nomeexe As String = BuscarNomeExe(My.Settings.PastaUniNFe)
            Dim nomeexelst() As Diagnostics.Process = Process.GetProcessesByName(nomeexe)
            Dim contador As Integer = 0
            For Each p As Diagnostics.Process In Process.GetProcesses
                If p.ProcessName = nomeexe Then
                    p.Kill()
                End If
            Next
            Diagnostics.Process.Start(My.Settings.PastaUniNFe & "\" & nomeexe & ".exe")
            If nomeexelst.Length > 0 Then

            Else

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Compares each .exe name in the folder without regard to case and returns one specific name
    ''' in the file's own casing. It returns "" when no file matches, and the three names checked
    ''' first are passed over.
    ''' </summary>
    Private Function BuscarNomeExe(ByVal pasta) As Object
        Dim nome As String = ""
        Try
            For Each caminhoArquivo In Directory.GetFiles(pasta, "*.exe")
                Dim rst = Replace(caminhoArquivo, "" & pasta & "", "")
                Dim nomeArquivo = Replace(rst, ".exe", "")
                nomeArquivo = Replace(nomeArquivo, "\", "")
                If nomeArquivo.ToUpper = "UNINFESERVICO" Then
                    Continue For
                End If
                If nomeArquivo.ToUpper = "UNINS000" Then

                    Continue For
                End If
                If nomeArquivo.ToUpper = "UNINFE.SERVICE" Then
                    Continue For
                End If
                If nomeArquivo.ToUpper = "UNINFE" Then
                    nome = nomeArquivo
                    Dim nomeexelst() As Diagnostics.Process = Process.GetProcessesByName(nome)
                    If nomeexelst.Length > 0 Then

                    Else

                    End If

                End If

            Next
        Catch ex As Exception
        End Try
        Return nome
    End Function
    ''' <summary>
    ''' Resets the timing fields and minimizes the window. It fills defaults for empty settings,
    ''' mirrors them into FormBancoDados controls, clears Sat_LocalXmlSat and saves. Only then does
    ''' it set iniciarRelogio to "Sim", which lets the tick work. It returns True even after an
    ''' exception.
    ''' </summary>
    Private Function IniciarTela()
        Try

            If My.Settings.TipoEmissa = "NFe" Then

            ElseIf My.Settings.TipoEmissa = "NFCe/NFe" Then
                GoTo continuar
            End If
continuar:


            datahoraatual = Now
            vintequatrohoras = Now.AddHours(24)
            QtdPermitida = 1
            DataHoraInicio = Now
            ' An empty value becomes 5 seconds. A value that cannot convert to a number throws at
            ' AddSeconds, and the outer Catch skips the rest, so the timer gate stays closed.
            Dim segundosIniciar = My.Settings.SegundosIniciar
            If segundosIniciar = "" Then
                segundosIniciar = 5
            End If
            DataHoraInicioAplicativo = Now.AddSeconds(segundosIniciar)
            Me.WindowState = FormWindowState.Minimized
            iniciarRelogio = Now.ToString("HH:mm:ss")
            Try
                My.Settings.Save()
            Catch ex As Exception

            End Try

            ' Setting Checked raises CheckedChanged, which runs Buca_Atomatica_Padrao and saves
            ' the value back. Values other than "Sim", "Nao" or "" leave the checkbox as it is.
            If My.Settings.Sat_Busca_Automatica = "Nao" Or My.Settings.Sat_Busca_Automatica = "" Then
                cbxBuscarAutomatico.Checked = False
                cbxBuscarAutomatico.ForeColor = Color.Black
            End If
            If My.Settings.Sat_Busca_Automatica = "Sim" Then
                cbxBuscarAutomatico.Checked = True
                cbxBuscarAutomatico.ForeColor = Color.Red
            End If
            If My.Settings.Sat_HabilitarTeste = "Sim" Then
                FormBancoDados.cbxHabilitarTeset.Checked = True
            Else
                FormBancoDados.cbxHabilitarTeset.Checked = False
            End If
            If My.Settings.Sat_Dias_Pesquisas = "" Then
                My.Settings.Sat_Dias_Pesquisas = "2"
            End If
            If My.Settings.Sat_MinutosPesquisa = "" Then
                My.Settings.Sat_MinutosPesquisa = "30"
            End If
            If My.Settings.EnviarEmailXmlMensal = "" Then
                My.Settings.EnviarEmailXmlMensal = "Sim"
            End If
            If My.Settings.salvarXmlDiariamente = "" Then
                My.Settings.salvarXmlDiariamente = "Não"
            End If
            FormBancoDados.cbxDiasBuscas.Text = My.Settings.Sat_Dias_Pesquisas
            FormBancoDados.cbxMinutosPesquisa.Text = My.Settings.Sat_MinutosPesquisa
            My.Settings.Sat_LocalXmlSat = ""
            Try
                My.Settings.Save()
            Catch ex As Exception
            End Try
            iniciarRelogio = "Sim"
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' With all four connection settings filled and the databases found, it marks ConfirmacaoBanco
    ''' "Ok" and loads through BuscandoDadosBanco. If the databases are not found, it launches the
    ''' start script and requests a restart. With incomplete settings, it tries the stored access or
    ''' opens the dialog and leaves without "Ok". The Finally block clears InicializacaoAndamento
    ''' unless it is "Configurar".
    ''' </summary>
    Public Sub iniciar()
        Try

            InicializacaoAndamento = "sim"
            ConfirmacaoBanco = "iniciado"
            If VerificarBanco() Then
                If IniciarSQL.CarregarBancosEncontrados() Then
                Else
                    If My.Settings.Sat_Usuario_Banco = "" And My.Settings.Sat_Senha_Banco = "" Then
                        Falha_iniciar_sql()
                        Exit Sub
                    End If
                    ' After the script is launched, Exit Sub leaves ConfirmacaoBanco at
                    ' "iniciado", so this instance does not retry before the restart.
                    If iniciar_Banco_Dados() Then
                        reiniciaraplicativo()
                        If IniciarSQL.CarregarBancosEncontrados() = True Then

                        Else
                            Falha_iniciar_sql()
                            Exit Sub
                        End If
                        Exit Sub
                    Else
                        Falha_iniciar_sql()
                        Exit Sub
                    End If
                End If
            Else

                If FormBancoDados.DescriptografarAcessobancoDados() Then
                    CarregarDadosEmpresaAoIniciar()
                    BuscarConfiguracaoGeral.CarregarConfiguracaoGeral()
                Else
                    FormBancoDados.ShowDialog()
                End If
                Exit Sub
            End If

            ConfirmacaoBanco = "Ok"
            lblConexao.Text = My.Settings.Sat_Nome_Banco & " Conectado"
            lblConexao.ForeColor = Color.Blue
            BuscandoDadosBanco()
        Catch ex As Exception

        Finally
            If Not InicializacaoAndamento = "Configurar" Then
                InicializacaoAndamento = ""
            End If
        End Try
    End Sub
    ''' <summary>
    ''' When IniciarSQL.CarregarBancosDadosIndicado succeeds, it reloads the configuration and the
    ''' PDV list, updates statistics only when company data loads, and marks the app running.
    ''' Otherwise it sets "Configurar", which keeps the ten-minute recheck off.
    ''' </summary>
    Private Sub BuscandoDadosBanco()
        Try
            If IniciarSQL.CarregarBancosDadosIndicado Then
                BuscarConfiguracaoGeral.CarregarConfiguracoesTextBoxPDV
                BuscarConfiguracaoGeral.CarregarConfiguracaoGeral
                CarregarListaCaixas()

                If Dados_Empresa.Puxar_Dados_Empresa() Then
                    LimparRegistrosdeConsultasDB()
                End If
                iniciarApp()
            Else
                InicializacaoAndamento = "Configurar"
                lblConexao.Text = "Conectado mas o" & vbNewLine & "banco de dados Não encontrado!"
                lblConexao.ForeColor = Color.Red
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets only the labels and SituacaoAplicativo. The worker thread is started by the next tick
    ''' that sees "Iniciado".
    ''' </summary>
    Public Sub iniciarApp()
        Try
            If My.Settings.Emissao_While_ou_Tempo = "T" Then
                lblWhileTempo.Text = "TEMPO"
            Else
                lblWhileTempo.Text = "WHILE"
            End If
            lblAppSituacao.Text = "Iniciado"
            SituacaoAplicativo = "Iniciado"
            lblAppSituacao.ForeColor = Color.Blue
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs SQL Server's sp_updatestats through the shared connection; the returned reader is never
    ''' read and closes when the connection is disposed. It returns False only for an empty server
    ''' setting, and True otherwise, including after a failure.
    ''' </summary>
    Private Function LimparRegistrosdeConsultasDB()
        Try
            Dim idEmpresa = 1

            Dim strCmd_Sat = "EXEC sp_updatestats "
            con_Sat = New SqlClient.SqlConnection(strCon_Sat)
            Cmd_Sat = New SqlClient.SqlCommand(strCmd_Sat, con_Sat)
            If My.Settings.Sat_Local_Servidor.Count > 0 Then

            Else
                Return False
                Exit Function
            End If
            Try
                con_Sat.Open()
                dr_Sat = Cmd_Sat.ExecuteReader
            Catch ex As Exception
            Finally
                con_Sat.Dispose()
                Cmd_Sat.Dispose()
            End Try

        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Repeats the checks in iniciar without touching ConfirmacaoBanco, InicializacaoAndamento or
    ''' the status labels, and loads nothing on success.
    ''' </summary>
    Private Sub ConsultarBancoDados()
        Try
            If VerificarBanco() Then
                If IniciarSQL.CarregarBancosEncontrados() Then
                Else
                    If My.Settings.Sat_Usuario_Banco = "" And My.Settings.Sat_Senha_Banco = "" Then
                        Falha_iniciar_sql()
                        Exit Sub
                    End If
                    If iniciar_Banco_Dados() Then
                        reiniciaraplicativo()
                        If IniciarSQL.CarregarBancosEncontrados() = True Then

                        Else
                            Falha_iniciar_sql()
                            Exit Sub
                        End If
                    Else
                        Falha_iniciar_sql()
                        Exit Sub
                    End If
                End If
            Else
                If FormBancoDados.DescriptografarAcessobancoDados() Then
                    CarregarDadosEmpresaAoIniciar()
                    BuscarConfiguracaoGeral.CarregarConfiguracaoGeral()
                Else
                    FormBancoDados.ShowDialog()
                End If
                Exit Sub
            End If

        Catch ex As Exception
        End Try
    End Sub
    Public Sub reiniciaraplicativo()
        Form1.Restart()
    End Sub
    ''' <summary>
    ''' Application.Restart closes the application and starts a new instance; any exception it
    ''' throws is swallowed.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, UnmanagedCode:=True)>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, UnmanagedCode:=True)>
    Shared Sub Restart()

        Try
            Application.Restart()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Launches the start script hidden and does not wait for it. True means only that the process
    ''' started; False covers exceptions such as a missing file.
    ''' </summary>
    Private Function iniciar_Banco_Dados()
        Try

            Dim sat_start As ProcessStartInfo = New ProcessStartInfo("C:\Hermes_\Start SQL\start.bat")
            sat_start.WindowStyle = ProcessWindowStyle.Hidden
            Process.Start(sat_start)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns False on every path. The message section after the label is reached only through the
    ''' GoTo in the Catch.
    ''' </summary>
    Private Function Falha_iniciar_sql()
        Try
            Me.WindowState = FormWindowState.Minimized
            Return False
        Catch ex As Exception
            GoTo continuar
        End Try

continuar:
        Try
            Dim Resultado1 As String = ""
            ' Shows the server and user from settings but masks the password.
            Resultado1 = "O Microsoft SQL Server não iniciou ao iniciar o Windows. " & vbNewLine & "Ou as configurações de acesso ao banco de dados estão desatualizadas." & vbNewLine & "Configurações atuais: Servidor: " & My.Settings.Sat_Local_Servidor & " Usuario: " & My.Settings.Sat_Usuario_Banco & " Senha: *******." & vbNewLine & "Reinicie o computador ou configure o acesso para solucionar o problema." & vbNewLine & "Em caso da falha ocorrer novamente, entrar em contato com: " & vbNewLine & "Suporte Sistemas Exemplo!   Fone:(00) 0000-0000 / (00) 00000-0000" & vbNewLine & "Deseja Verificar Caminho Banco de dados"

            ResultadoMensagem.txtTela.Text = Resultado1
            ResultadoMensagem.ShowDialog()
            ConfirmacaoBanco = ""
        Catch ex As Exception
        End Try
endcolece:
        Return False
    End Function

    ''' <summary>
    ''' True only when the server, database, user and password settings are all non-empty.
    ''' </summary>
    Private Function VerificarBanco()
        If My.Settings.Sat_Local_Servidor = "" Then
            Return False
        ElseIf My.Settings.Sat_Nome_Banco = "" Then
            Return False
        ElseIf My.Settings.Sat_Usuario_Banco = "" Then
            Return False
        ElseIf My.Settings.Sat_Senha_Banco = "" Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Do While True has no exit, so the method returns only when an exception leaves the loop.
    ''' Each pass calls BuscarVendasNFCe when the labels read connected and "Iniciado" and the
    ''' status color is blue.
    ''' </summary>
    Public Sub VerificarCuponsNFCe()
        Try
            Dim Parar = 1
            Do While True
                If lblConexao.Text.ToUpper = My.Settings.Sat_Nome_Banco.ToUpper & " CONECTADO" And lblAppSituacao.Text = "Iniciado" And lblStatus.ForeColor = Color.Blue Then
                    BuscarVendasNFCe()
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub


    Public Sub BuscarVendasNFCe()
        Try


        Catch ex As Exception
        End Try
    End Sub
    Dim QtdPermitida As Integer = 1

    ''' <summary>
    ''' Zero until conexaoBanco first succeeds; it keeps BuscandoDadosBanco from running again on
    ''' the ten-minute rechecks.
    ''' </summary>
    Dim contadorIniciarApp As Integer = 0
    Dim NomePc As String = System.Environment.MachineName
    Private Sub FecharToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FecharToolStripMenuItem.Click
        Try
            Sair()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Sair()
        Try
            MyBase.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub btnMinimizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimizar.Click
        Try
            Me.WindowState = FormWindowState.Minimized
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same WHILE-mode start as the tick, without the "Iniciado" check.
    ''' </summary>
    Private Sub IniciarBuscaNFCe_naousar()

        Try

            If My.Settings.Emissao_While_ou_Tempo = "T" Then

            Else

                If Not BuscarAutomatc_ = "Sim" Then
                    BuscarAutomatc_ = "Sim"
                    Try
                        If trdNFCE.IsAlive Then trdNFCE.Abort()
                    Catch
                    End Try
                    trdNFCE = New Thread(AddressOf BuscarNFCe_A_Emitir)
                    trdNFCE.IsBackground = True
                    trdNFCE.Start()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks the app "Iniciado" after checking the emission type; it does not call iniciar or
    ''' IniciarTela, so work starts only if the timer gate is already open.
    ''' </summary>
    Private Sub btnIniciar_Click(sender As Object, e As EventArgs) Handles btnIniciar.Click
        Try
            If My.Settings.TipoEmissa = "NFe" Then

            ElseIf My.Settings.TipoEmissa = "NFCe/NFe" Then
                GoTo continuar
            Else
                MsgBox("É preciso selecionar o tipo de emissão NFe ou NFCe/NFe")
                Exit Sub
            End If
continuar:
            If My.Settings.Emissao_While_ou_Tempo = "T" Then
                lblWhileTempo.Text = "TEMPO"
            Else
                lblWhileTempo.Text = "WHILE"
            End If
            lblAppSituacao.Text = "Iniciado"
            SituacaoAplicativo = "Iniciado"
            lblAppSituacao.ForeColor = Color.Blue

            lblAplicativo.Text = "Aplicativo " & My.Settings.TipoEmissa
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Does not abort the running thread. While the status is "Parado", the tick starts no new one,
    ''' and the reset flag lets the next start replace the thread.
    ''' </summary>
    Private Sub btnParar_Click(sender As Object, e As EventArgs) Handles btnParar.Click
        Try
            BuscarAutomatc_ = "Nao"
            lblAppSituacao.Text = "Parado"
            SituacaoAplicativo = "Parado"
            lblAppSituacao.ForeColor = Color.Red
        Catch ex As Exception

        End Try
    End Sub



    ''' <summary>
    ''' Shows the full label text in a message box.
    ''' </summary>
    Private Sub lblConexao_Click(sender As Object, e As EventArgs) Handles lblConexao.Click
        Try
            MsgBox(lblConexao.Text)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lblAppSituacao_Click(sender As Object, e As EventArgs) Handles lblAppSituacao.Click
        Try
            MsgBox(lblAppSituacao.Text)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click
        Try
            MsgBox(lblStatus.Text)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub cbxBuscarAutomatico_CheckedChanged(sender As Object, e As EventArgs) Handles cbxBuscarAutomatico.CheckedChanged
        Try

            Buca_Atomatica_Padrao()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Saves the checkbox state as "Sim" or "Nao". It also runs when IniciarTela sets Checked from
    ''' the stored value.
    ''' </summary>
    Public Sub Buca_Atomatica_Padrao()
        Try
            If cbxBuscarAutomatico.Checked Then
                cbxBuscarAutomatico.ForeColor = Color.Red

                My.Settings.Sat_Busca_Automatica = "Sim"
                My.Settings.Save()

            ElseIf Not cbxBuscarAutomatico.Checked Then
                cbxBuscarAutomatico.ForeColor = Color.Black

                My.Settings.Sat_Busca_Automatica = "Nao"
                My.Settings.Save()

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lblDiasBuscaAutomatica_Click(sender As Object, e As EventArgs) Handles lblDiasBuscaAutomatica.Click


    End Sub

    ''' <summary>
    ''' Clears the status text and saves the monitored PDVs only for an accepted emission type.
    ''' </summary>
    Private Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click
        Try
            If My.Settings.TipoEmissa = "NFe" Then

            ElseIf My.Settings.TipoEmissa = "NFCe/NFe" Then
                GoTo continuar
            Else
                MsgBox("É preciso selecionar o tipo de emissão NFe ou NFCe/NFe")
                Exit Sub
            End If
continuar:

            lblStatus.Text = ""
            SalvarPdvsMonitorado()
            lblAplicativo.Text = "Aplicativo " & My.Settings.TipoEmissa
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Saves the checked list to settings, then marks those PDVs in the database and reruns
    ''' iniciar. It returns True only when the update ran. With no items it returns False without
    ''' touching the database. After a connection or SQL error it shows the message and returns
    ''' False.
    ''' </summary>
    Private Function SalvarPdvsMonitorado()
        Try
            Dim sb As New StringBuilder()
            Dim cont As Integer = 0

            For Each item As ListViewItem In lstPDVs.Items

                If item.Checked Then

                    sb.Append(item.Text)
                    sb.Append("','")
                End If

                cont += 1
            Next

            If cont > 0 Then
                If sb.Length > 0 Then sb.Remove(sb.Length - 3, 3)
                Dim list = sb.ToString
                My.Settings.Sat_PDVs_Monitorados = list
                Try

                    My.Settings.Save()
                Catch ex As Exception
                End Try
                ' Turns the saved text back into values. For example, "1','3" becomes "1" and "3",
                ' giving the parameters @pdv0 and @pdv1. With nothing checked, the list is "", so
                ' a single empty @pdv0 matches no row.
                Dim pdvsMonitorados = list.Split(New String() {"','"}, StringSplitOptions.None)
                Dim parametrosPdv As New List(Of String)
                For indice = 0 To pdvsMonitorados.Length - 1
                    parametrosPdv.Add("@pdv" & indice)
                Next
                ' One batch clears every row's flags first, so PDVs left unchecked end up
                ' unmonitored.
                strCmdSalvar_Sat = "update tblCadastroCaixa set Monitorado='',NomeSat=''
            

            update tblCadastroCaixa set Monitorado = 'Sim',NomeSat='NCFe'
            where numcadcaixa in (" & String.Join(",", parametrosPdv) & ")"
                ' Uses strCon_Sat, which was built when the form was created, not the current
                ' settings.
                con_Sat = New SqlClient.SqlConnection(strCon_Sat)
                Cmd_Sat = New SqlClient.SqlCommand(strCmdSalvar_Sat, con_Sat)
                For indice = 0 To pdvsMonitorados.Length - 1
                    Cmd_Sat.Parameters.AddWithValue(parametrosPdv(indice), pdvsMonitorados(indice))
                Next
                Try
                    con_Sat.Open()
                    Cmd_Sat.ExecuteNonQuery()
                    ' Reruns the full startup check whatever ConfirmacaoBanco holds. On success,
                    ' BuscandoDadosBanco reloads the list from the flags just written.
                    iniciar()
                    Return True
                Catch ex As Exception
                    MsgBox("Não foi possivel conectar ao banco de dados para editar o pdv " & list & " monitorado, erro:" & vbNewLine & ex.ToString, MsgBoxStyle.Information, "Erro ao Conectar")
                    Return False
                Finally
                    con_Sat.Dispose()
                    Cmd_Sat.Dispose()
                End Try
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function



    Private Sub lblWhileTempo_Click(sender As Object, e As EventArgs) Handles lblWhileTempo.Click

    End Sub

    Private Sub lstPDVs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPDVs.SelectedIndexChanged

    End Sub

End Class
