Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the program's message boxes and modal dialogs while an action runs, and tells what
''' they said. Under Mono a message box is a form whose text is in the field msgbox_text.
''' Each is closed, or handed to fechar, which closes it through its own button.
''' </summary>
Friend Module Dialogos

    Public Function Capturar(ByVal acao As Action, Optional ByVal fechar As Action(Of Form) = Nothing) As List(Of String)
        Dim mensagens As New List(Of String)
        Using relogio As New Timer With {.Interval = 100}
            AddHandler relogio.Tick, Sub()
                                         For Each janela In Application.OpenForms.Cast(Of Form).ToList()
                                             If Not janela.Modal Then Continue For
                                             Dim texto = janela.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                             mensagens.Add(If(texto Is Nothing, janela.Name, CStr(texto.GetValue(janela))))
                                             If fechar Is Nothing Then janela.Close() Else fechar(janela)
                                         Next
                                     End Sub
            relogio.Start()
            acao()
        End Using
        Return mensagens
    End Function

    ''' <summary>
    ''' Lets the program's timers and events run until the condition holds or the time is up.
    ''' </summary>
    Public Function Esperar(ByVal condicao As Func(Of Boolean), ByVal segundos As Integer) As Boolean
        Dim limite As Date = Now.AddSeconds(segundos)
        While Not condicao()
            If Now > limite Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

End Module
