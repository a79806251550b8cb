' Stand-in for the maker's Secullum.Comum library: the session and the ini file of the connection.
Namespace Comum
    Public Class Sessao
        Public CaminhoApp, TipoBancoDeDados, ConexaoBancoDeDados As String
    End Class

    Public Class ConexaoBancoDeDados
        Public Structure stuCONFIG_BANCO
            Public TipoBancoDados, Servidor, Porta, Banco, Usuario, Senha As String
        End Structure

        Public Sub New(sessao As Sessao)
        End Sub

        ' Reads key=value lines; a missing file throws FileNotFoundException naming it.
        Public Function CarregaArquivo(caminho As String) As stuCONFIG_BANCO
            Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each linha In IO.File.ReadAllLines(caminho)
                Dim i = linha.IndexOf("="c)
                If i > 0 Then valores(linha.Substring(0, i).Trim()) = linha.Substring(i + 1).Trim()
            Next
            Return New stuCONFIG_BANCO With {.TipoBancoDados = valores("Tipo"), .Servidor = valores("Servidor"),
                .Porta = valores("Porta"), .Banco = valores("Banco"), .Usuario = valores("Usuario"), .Senha = valores("Senha")}
        End Function

        Public Function RetornaStringConexao(config As stuCONFIG_BANCO, pooling As Boolean) As String
            Return String.Format("Server={0};Port={1};Database={2};User ID={3};Password={4};Pooling={5}",
                config.Servidor, config.Porta, config.Banco, config.Usuario, config.Senha, pooling)
        End Function
    End Class
End Namespace
