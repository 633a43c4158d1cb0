''' <summary>
''' Lets the user choose the UniNFe installation folder and a PDF folder, and stores them in
''' My.Settings. Every other folder path is built as the install folder, then the company CNPJ from
''' My.Settings.cnpjEmpresa, then a fixed subfolder name. The two picture boxes open folder dialogs.
''' The UniNFe picker also creates or checks the subfolders. Gravar and both pickers end in
''' SalvarConfiguracaoNFe, which rebuilds the derived paths and persists them. Most handlers swallow
''' exceptions silently, so a failure leaves the form as it was without any message.
''' </summary>
Public Class FormNFe_Configuracao

    ''' <summary>
    ''' Fills the text boxes with the paths saved earlier. Nothing is computed here, so the boxes
    ''' show whatever SalvarConfiguracaoNFe last stored.
    ''' </summary>
    Private Sub FormNFe_Configuracao_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            txtPastaEmissorUniNFe.Text = My.Settings.PastaUniNFe
            txtPastaEnvio.Text = My.Settings.PastaUniNFeEnvio
            txtBackupRetorno.Text = My.Settings.PastaUniNFeRetorno
            txtBackup.Text = My.Settings.PastaUniNFeBackup
            txtBackupAutorizacao.Text = My.Settings.PastaUniNFeBackupAutorizacao
            txtBackupReserva.Text = My.Settings.PastaUniNFeBackupReserva
            txtBackupErro.Text = My.Settings.PastaUniNFeBackupErro
            txtBackupRetorno.Text = My.Settings.PastaUniNFeBackupRetorno
            txtpastaPdf.Text = My.Settings.PastaUniNFePDF
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSair_Click(sender As Object, e As EventArgs) Handles btnSair.Click
        Try
            Sair()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Sair()
        Try

            ' Disposing closes the form. Settings not saved before this are not written by this
            ' form.
            Me.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnGravar_Click(sender As Object, e As EventArgs) Handles btnGravar.Click
        Try

            ' Only the install folder is taken from its text box. The derived folders are rebuilt
            ' from it in SalvarConfiguracaoNFe, so edits typed into those boxes are discarded.
            My.Settings.PastaUniNFe = txtPastaEmissorUniNFe.Text
            Try
                My.Settings.Save()
            Catch ex As Exception

            End Try

            SalvarConfiguracaoNFe()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False on every path, including success, so callers cannot use the result to detect
    ''' failure. This is the only handler here that reports an exception, through MsgBox.
    ''' </summary>
    Public Function SalvarConfiguracaoNFe()
        Try
            ' Example: with PastaUniNFe "C:\Uni" and cnpjEmpresa "123", this gives
            ' "C:\Uni\123\Envio". The other paths differ only in the last segment.
            My.Settings.PastaUniNFeEnvio = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "Envio"
            My.Settings.PastaUniNFeRetorno = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "Retorno"

            My.Settings.PastaUniNFeCNPJ = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa

            My.Settings.PastaUniNFeBackup = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "Backup"
            My.Settings.PastaUniNFeBackupAutorizacao = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupAutorizado"
            My.Settings.PastaUniNFeBackupReserva = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupReserva"
            My.Settings.PastaUniNFeBackupErro = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupErro"
            My.Settings.PastaUniNFeBackupRetorno = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupRetorno"
            ' The PDF folder is the one path not derived from the install folder. It comes
            ' straight from its text box.
            My.Settings.PastaUniNFePDF = txtpastaPdf.Text

            SalvarConfiguracoes.SalvarConfiguracaoMensagem("PastaUniNFe", "Caminho da pasta onde o programa UniNFe esta instalado!", My.Settings.PastaUniNFe)

            ' Saving last ensures that every path assigned above is persisted together.
            My.Settings.Save()

        Catch ex As Exception
            MsgBox("Erro: " & ex.ToString)
        End Try
        Return False
    End Function
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        Try
            Dim caixa = New FolderBrowserDialog
            If (caixa.ShowDialog() = DialogResult.OK) Then
                ' Runs only when the dialog returns OK. A cancelled dialog changes no setting or
                ' text box.
                My.Settings.PastaUniNFe = caixa.SelectedPath
                txtPastaEmissorUniNFe.Text = My.Settings.PastaUniNFe
                My.Settings.PastaUniNFeCNPJ = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa
                ' The result is ignored here. Only the Envio folder check below shows a message
                ' when it returns False.
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(My.Settings.PastaUniNFeCNPJ)) Then
                End If
                ' PastaUniNFeErro is assigned only in this handler. SalvarConfiguracaoNFe does not
                ' rebuild it.
                My.Settings.PastaUniNFeErro = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "Erro"
                txtPastaEnvio.Text = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "Envio"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtPastaEnvio.Text)) Then

                Else
                    MsgBox("Não foi encontrada a pasta UniNFe")
                End If



                ' Uses the text box instead of the setting. The two are equal because the text box
                ' was just filled from the setting.
                txtBackup.Text = txtPastaEmissorUniNFe.Text & "\" & My.Settings.cnpjEmpresa & "\" & "Backup"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtBackup.Text)) Then

                End If

                txtBackupAutorizacao.Text = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupAutorizado"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtBackupAutorizacao.Text)) Then

                End If
                txtBackupReserva.Text = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupReserva"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtBackupReserva.Text)) Then

                End If

                txtBackupErro.Text = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupErro"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtBackupErro.Text)) Then

                End If
                txtBackupRetorno.Text = My.Settings.PastaUniNFe & "\" & My.Settings.cnpjEmpresa & "\" & "BackupRetorno"
                If (Criar_Pasta_Uso_Sistema.ConferirMultiplasPastas_Criar_OU_Abrir_Pasta(txtBackupRetorno.Text)) Then

                End If

                ' Writes back the same value assigned above, then saves it before
                ' SalvarConfiguracaoNFe overwrites the derived settings from it.
                My.Settings.PastaUniNFe = txtPastaEmissorUniNFe.Text
                Try
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                SalvarConfiguracaoNFe()
                ' Moves focus to Gravar, although the settings are already saved at this point.
                btnGravar.Focus()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        Try
            Dim caixa = New FolderBrowserDialog
            If (caixa.ShowDialog() = DialogResult.OK) Then
                txtpastaPdf.Text = caixa.SelectedPath
                My.Settings.PastaUniNFePDF = txtpastaPdf.Text
                ' Also copies the current install folder text into settings. Any unsaved edit to
                ' that box is therefore persisted along with the PDF folder.
                My.Settings.PastaUniNFe = txtPastaEmissorUniNFe.Text
                Try
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                SalvarConfiguracaoNFe()
                btnGravar.Focus()
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
