Imports System.Data.SqlClient

''' <summary>
''' Reads and writes the test database directly, for the rows the point-of-sale system would
''' write and for checking what the program wrote.
''' </summary>
Friend Module Banco

    ''' <summary>
    ''' Limpar deletes from these tables in array order, with one statement and one connection each;
    ''' a table missing from this list keeps its rows between tests.
    ''' </summary>
    Private ReadOnly Tabelas As String() = {"tblXML_NFCe", "tblGeradoXmlVenda", "tblCupomVenda", "tblAberturaCaixa", "tblCadastroCaixa",
        "tblRegitroTipoRecebimento", "tblNFe", "tblNFe_Cancelamento", "tblNFe_CartaCorrecao", "tblnfe_inutilizado", "tblCliente",
        "tblProdVendido", "tblProduto", "tblCodigo_barra", "tblIBPT", "tblIBGE", "tblDadosEmpresa", "tblConfiguracaoGeral", "tblConfiguracaoSat"}

    Public Sub Limpar()
        Dim unused = Configuracoes
        For Each tabela In Tabelas
            ' This resolves to this module's Executar with an empty value list, so no parameters
            ' are added.
            Executar("delete from " & tabela)
        Next
    End Sub

    Private Function Comando(ByVal con As SqlConnection, ByVal sql As String, ByVal valores As Object()) As SqlCommand
        Dim cmd As New SqlCommand(sql, con)
        ' Values are named by position: valores(0) becomes @p0 and valores(1) becomes @p1; an
        ' empty array adds none, and AddWithValue infers each SQL type from the .NET value.
        For i = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Runs sql with its values as @p0, @p1, ...
    ''' </summary>
    Public Sub Executar(ByVal sql As String, ParamArray valores As Object())
        Using con As New SqlConnection(TextoConexao())
            con.Open()
            Comando(con, sql, valores).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Linhas(ByVal sql As String, ParamArray valores As Object()) As DataTable
        Using con As New SqlConnection(TextoConexao())
            con.Open()
            Dim tabela As New DataTable()
            ' DataTable.Load reads the whole reader before Using closes the connection, so the
            ' returned table stays usable.
            tabela.Load(Comando(con, sql, valores).ExecuteReader())
            Return tabela
        End Using
    End Function

    Public Function Valor(ByVal sql As String, ParamArray valores As Object()) As Object
        Dim tabela = Linhas(sql, valores)
        ' Nothing means no row; a SQL NULL in the first cell comes back as DBNull.Value instead.
        Return If(tabela.Rows.Count = 0, Nothing, tabela.Rows(0)(0))
    End Function

End Module
