' Controls the local MSSQLSERVER Windows service and tests whether the configured server and
' database accept a login. Each service routine uses its own ServiceController and disposes it.
' Each probe builds its own connection string from My.Settings with a three-second timeout and
' returns only whether Open succeeded.
Imports System.Data.SqlClient
Imports System.ServiceProcess

Module IniciarSQL
    Dim logado As Boolean
    Dim Cmd As SqlCommand
    Dim dr As SqlDataReader
    Dim resultado As MsgBoxResult
    Dim incluindo As Boolean
    Dim strCmdSalvar As String
    Dim mySC As ServiceController
    ''' <summary>
    ''' Built from My.Settings when the module's fields are first initialized, so later setting
    ''' changes do not reach strCon or con.
    ''' </summary>
    Dim strCon As String = "server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & ""
    Dim con As New SqlConnection(strCon) 'armazenando a conexão do banco na variavel con.

    Dim versaoAtualBanco As String = "01.01.0002"

    Public Function teste()
        mySC = New ServiceController("MSSQLSERVER")
        ' Only a stopped or stopping service is started. Errors from Start or the wait are
        ' swallowed, and the ReadLine still blocks until a line is entered.
        If mySC.Status.Equals(ServiceControllerStatus.Stopped) Or mySC.Status.Equals(ServiceControllerStatus.StopPending) Then

            ' Start the service if the current status is stopped.

            Try
                Console.WriteLine("Starting the service...")
                mySC.Start()

                mySC.WaitForStatus(ServiceControllerStatus.Running)
                Console.WriteLine("The service is now " & mySC.Status.ToString())
            Catch ex As Exception
            End Try

        End If
        Console.WriteLine("Press a key to end the application...")
        Console.ReadLine()
        mySC.Dispose()
        Return False
    End Function
    Private Function abrirSQL()

        Dim sc = New ServiceController("MSSQLSERVER")

        ' Toggles the service: a stopped or stopping service is started, any other state is
        ' stopped, and each action is followed by a message box.
        If (sc.Status.Equals(ServiceControllerStatus.Stopped) Or _
            sc.Status.Equals(ServiceControllerStatus.StopPending)) Then

            sc.Start()
            MsgBox("Stop")
        Else
            sc.Stop()
            MsgBox("Start")
        End If
        sc.Dispose()
        Return True

    End Function

    Function CarregarBancosEncontrados()
        ' No database is named, so this only shows that the server and credentials accept a login;
        ' Finally disposes the connection whether or not Open worked.
        Dim con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & "; uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & vbCrLf & "; Min Pool Size=5;Max Pool Size=250; Connect Timeout=3")
        Try
            con.Open()
            Return True
        Catch ex As Exception
            Return False
        Finally
            con.Dispose()
        End Try
    End Function
    Function CarregarBancosDadosIndicado()
        ' Same probe, but against the database in Sat_Nome_Banco.
        Dim con As New SqlConnection("server = " & My.Settings.Sat_Local_Servidor & ";database = " & My.Settings.Sat_Nome_Banco & ";" & vbCrLf & "uid = " & My.Settings.Sat_Usuario_Banco & "; pwd = " & My.Settings.Sat_Senha_Banco & "; Min Pool Size=5;Max Pool Size=250; Connect Timeout=3")
        Try
            con.Open()
            Return True
        Catch ex As Exception
            Return False
        Finally
            con.Dispose()
        End Try
    End Function
End Module
