Imports System.IO
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports Secullum.Comum
Imports Xunit

' Each test starts the built program with mono, in a folder of its own, on tables reset from src/schema.sql.
Public Class ProgramaTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random folder under
    ''' the temp path, and no two tests share a copy of the program, its ini or its log.
    ''' </summary>
    Private ReadOnly pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Points at the copy of the ini inside the test folder. Falhas_SaoAcrescentadasAoLog edits and
    ''' deletes it without touching the build output.
    ''' </summary>
    Private ReadOnly ini As String = Path.Combine(pasta, "conexao_db.ini")
    Private ReadOnly conexao As String

    Public Sub New()
        Directory.CreateDirectory(pasta)
        ' Copies every file of the test's output folder, which must include
        ' AtualizaTecnibraNet.exe, conexao_db.ini and schema.sql, because Roda and the schema
        ' reset both read them from pasta.
        For Each arquivo In Directory.GetFiles(AppContext.BaseDirectory)
            File.Copy(arquivo, Path.Combine(pasta, Path.GetFileName(arquivo)))
        Next
        Dim config As New ConexaoBancoDeDados(Nothing)
        ' The test reads the same ini the program will read, so both talk to the same database.
        conexao = config.RetornaStringConexao(config.CarregaArquivo(ini), False)
        ' Drops both tables and recreates them from schema.sql in one command, so each test starts
        ' on empty tables whatever earlier tests left behind.
        Executa("DROP TABLE IF EXISTS configs, equipamentos_modelos;" & File.ReadAllText(Path.Combine(pasta, "schema.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(pasta, True)
    End Sub

    Private Sub Roda()
        ' The exe path is quoted because the temp folder may contain spaces. UseShellExecute must
        ' be False for EnvironmentVariables to reach the child process.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(pasta, "AtualizaTecnibraNet.exe") & """") With {.UseShellExecute = False}
        ' Lets mono resolve file paths that differ in case or use backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The exit code is not checked, so each test judges the run only by the database rows and
        ' by Log-Erros.txt.
        Process.Start(info).WaitForExit()
    End Sub

    Private Sub Executa(sql As String, ParamArray valores() As Object)
        Using con As New MySqlConnection(conexao), cmd As New MySqlCommand(sql, con)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Linhas(sql As String) As DataRow()
        Dim tabela As New DataTable
        Using adaptador As New MySqlDataAdapter(sql, conexao)
            adaptador.Fill(tabela)
        End Using
        ' Select() with no filter returns every row in table order, so the ORDER BY in the query
        ' decides the indexes the tests use.
        Return tabela.Select()
    End Function

    ''' <summary>
    ''' Reading throws if the run wrote no log. PrimeiraExecucao_LigaConfigECadastraFlexCom2Com101
    ''' checks File.Exists instead.
    ''' </summary>
    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(pasta, "Log-Erros.txt"))
    End Function

    Private Sub AssertConfigLigada()
        Dim configs = Linhas("SELECT nome, valor FROM configs")
        ' Requires exactly one configs row, named EQUIP_TECNIBRA, with the text "True" as its
        ' value.
        Assert.Equal({"EQUIP_TECNIBRA", "True"}, Assert.Single(configs).ItemArray)
    End Sub

    <Fact>
    Public Sub PrimeiraExecucao_LigaConfigECadastraFlexCom2Com101()
        ' With ids 3 and 100 the new id is expected to be 101, so an id of exactly 100 does not
        ' count as above 100.
        Executa("INSERT INTO equipamentos_modelos (id) VALUES (@p0), (@p1)", 3, 100)
        Roda()
        Assert.False(File.Exists(Path.Combine(pasta, "Log-Erros.txt")))
        AssertConfigLigada()
        Dim modelos = Linhas("SELECT * FROM equipamentos_modelos ORDER BY id")
        Assert.Equal(3, modelos.Length)
        ' modelos(2) is the third row by id, the one the program added.
        Assert.Equal({101, "Tecnibra", "FlexCom2", "\FlexCom2Net\TecnibraFlexCom2.exe config /N",
            "\FlexCom2Net\TecnibraFlexCom2.exe bio /N", "\FlexCom2Net\TecnibraFlexCom2.exe envio /N",
            "\FlexCom2Net\TecnibraFlexCom2.exe coleta /N", "Receber Dados", True, "\FlexCom2Net\Coleta.flx",
            3, 10, 14, 8, 23, 5, 0, 0, 34, 1, "S", 0, 0, "yyyyMMdd", True}, modelos(2).ItemArray)
    End Sub

    <Fact>
    Public Sub NovoId_EhOMaiorAcimaDe100MaisUm()
        ' The ids are inserted out of order. The largest above 100 is 105, so the new row is
        ' expected to be 106, the fourth by id.
        Executa("INSERT INTO equipamentos_modelos (id) VALUES (@p0), (@p1), (@p2)", 105, 3, 103)
        Roda()
        Dim modelos = Linhas("SELECT id, modelo FROM equipamentos_modelos ORDER BY id")
        Assert.Equal(4, modelos.Length)
        Assert.Equal({106, "FlexCom2"}, modelos(3).ItemArray)
    End Sub

    <Fact>
    Public Sub Reexecucao_AtualizaAsLinhasExistentes()
        ' The existing "False" row must become "True" and stay the only row.
        Executa("INSERT INTO configs VALUES (@p0, @p1)", "EQUIP_TECNIBRA", "False")
        ' An existing FlexCom2 row must be updated in place: it keeps id 120, gets Tecnibra and
        ' True, and no second row is added.
        Executa("INSERT INTO equipamentos_modelos (id, modelo, marca, usa_digitais) VALUES (@p0, @p1, @p2, @p3)", 120, "FlexCom2", "x", False)
        Roda()
        AssertConfigLigada()
        Assert.Equal({120, "Tecnibra", True}, Assert.Single(Linhas("SELECT id, marca, usa_digitais FROM equipamentos_modelos")).ItemArray)
    End Sub

    <Fact>
    Public Sub Falhas_SaoAcrescentadasAoLog()
        ' Oracle is a kind Cria_Database does not serve, so this run fails with that name in the
        ' message.
        File.WriteAllText(ini, Regex.Replace(File.ReadAllText(ini), "Tipo=.*", "Tipo=Oracle"))
        Roda()
        ' The second run fails while reading the missing ini, and CarregaArquivo's exception names
        ' the file.
        File.Delete(ini)
        Roda()
        ' Two separator lines, one per failure, show that the second run appended to the log
        ' instead of overwriting it.
        Assert.Equal(2, Regex.Matches(Log(), "^-{30}$", RegexOptions.Multiline).Count)
        Assert.Contains("Oracle", Log())
        Assert.Contains("conexao_db.ini", Log())
    End Sub

    <Fact>
    Public Sub FalhaNoFlexCom2_DeixaConfigLigada()
        ' With the table gone the model step fails, yet the config is still expected to be set.
        Executa("DROP TABLE equipamentos_modelos")
        Roda()
        Assert.Contains("equipamentos_modelos", Log())
        AssertConfigLigada()
    End Sub
End Class
