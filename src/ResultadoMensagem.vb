''' <summary>
''' Dialog form that disposes itself after five timer ticks unless the user acts. btnSim stops the
''' count by setting contar, hides this form while FormBancoDados is shown modally, then disposes
''' it; btnNao and btnCancelar dispose it at once. Because keyAscii is empty, the KeyPress handler
''' marks every key handled, so typing into txtTela has no effect.
''' </summary>
Public Class ResultadoMensagem
    Dim contagem As Integer = 0
    Dim contar As String = ""

    Private Sub ResultadoMensagem_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
    Private Sub btnSim_Click(sender As Object, e As EventArgs) Handles btnSim.Click
        contar = "Nao"
        Me.Visible = False
        FormBancoDados.ShowDialog()
        Me.Visible = True
        Me.Dispose()
    End Sub

    Private Sub btnNao_Click(sender As Object, e As EventArgs) Handles btnNao.Click
        sair()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        sair()
    End Sub

    Private Sub txtTela_TextChanged(sender As Object, e As EventArgs) Handles txtTela.TextChanged

    End Sub

    Private Sub txtTela_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTela.KeyPress
        Dim keyAscii As String = ""
        If keyAscii.IndexOf(e.KeyChar) = -1 Then e.Handled = True
    End Sub
    Private Sub sair()
        Me.Dispose()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If contar = "" Then
            contagem = contagem + 1
        End If

        If contagem = 5 Then
            sair()
        End If
    End Sub

End Class
