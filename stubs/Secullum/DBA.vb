' Stand-in for the maker's Secullum.DBA library: builds and runs SQL on MariaDB/MySQL through MySqlConnector.
Imports MySqlConnector
Imports Secullum.Comum

Namespace DBA
    Public Enum TiposCampos
        Texto
        Int
        Bit
    End Enum

    Public Interface IDBConnection
        Function TemRegistros(sql As String, maxRegistros As Integer) As Boolean
        Sub Inicia_Insert(tabela As String)
        Sub Inicia_Update(tabela As String)
        Sub Insere_Campo(campo As String, valor As Object, tipo As TiposCampos)
        Sub Insere_Where(campo As String, valor As Object, tipo As TiposCampos, operador As String)
        Sub Atualiza()
        Sub PreparaSelectComando(sql As String, maxRegistros As Integer)
        Function RetornaSelectComando() As DataTable
    End Interface

    Public Module BancoDeDados
        Public Function Cria_Database(sessao As Sessao) As IDBConnection
            Select Case sessao.TipoBancoDeDados.ToUpperInvariant()
                Case "MYSQL", "MARIADB"
                    Return New BancoMySql(sessao.ConexaoBancoDeDados)
            End Select
            Throw New NotSupportedException("Database kind not served: " & sessao.TipoBancoDeDados)
        End Function
    End Module

    Public Class BancoMySql
        Implements IDBConnection
        Private ReadOnly conexao As String
        Private tabela, selectSql As String, insert As Boolean, selectMax As Integer
        Private colunas, marcas, condicoes As List(Of String), parametros As List(Of Object)

        Public Sub New(conexao As String)
            Me.conexao = conexao
        End Sub

        Public Function TemRegistros(sql As String, maxRegistros As Integer) As Boolean Implements IDBConnection.TemRegistros
            Return Consulta(sql, 1).Rows.Count > 0
        End Function

        Public Sub Inicia_Insert(tabela As String) Implements IDBConnection.Inicia_Insert
            Inicia(tabela, True)
        End Sub

        Public Sub Inicia_Update(tabela As String) Implements IDBConnection.Inicia_Update
            Inicia(tabela, False)
        End Sub

        Private Sub Inicia(tabela As String, insert As Boolean)
            Me.tabela = tabela : Me.insert = insert
            colunas = New List(Of String) : marcas = New List(Of String)
            condicoes = New List(Of String) : parametros = New List(Of Object)
        End Sub

        Private Function Parametro(valor As Object, tipo As TiposCampos) As String
            Select Case tipo
                Case TiposCampos.Int : parametros.Add(CInt(valor))
                Case TiposCampos.Bit : parametros.Add(CBool(valor))
                Case Else : parametros.Add(CStr(valor))
            End Select
            Return "@p" & (parametros.Count - 1)
        End Function

        Public Sub Insere_Campo(campo As String, valor As Object, tipo As TiposCampos) Implements IDBConnection.Insere_Campo
            colunas.Add(campo) : marcas.Add(Parametro(valor, tipo))
        End Sub

        Public Sub Insere_Where(campo As String, valor As Object, tipo As TiposCampos, operador As String) Implements IDBConnection.Insere_Where
            condicoes.Add(campo & " " & operador & " " & Parametro(valor, tipo))
        End Sub

        Public Sub Atualiza() Implements IDBConnection.Atualiza
            Dim sql As String
            If insert Then
                sql = "INSERT INTO " & tabela & " (" & String.Join(", ", colunas) & ") VALUES (" & String.Join(", ", marcas) & ")"
            Else
                sql = "UPDATE " & tabela & " SET " & String.Join(", ", colunas.Select(Function(c, i) c & " = " & marcas(i)))
            End If
            If condicoes.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", condicoes)
            Using con As New MySqlConnection(conexao), cmd As New MySqlCommand(sql, con)
                For i = 0 To parametros.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, parametros(i))
                Next
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub PreparaSelectComando(sql As String, maxRegistros As Integer) Implements IDBConnection.PreparaSelectComando
            selectSql = sql : selectMax = maxRegistros
        End Sub

        Public Function RetornaSelectComando() As DataTable Implements IDBConnection.RetornaSelectComando
            Return Consulta(selectSql, selectMax)
        End Function

        ' Runs a given query as it is and returns at most maxRegistros rows (0: all).
        Private Function Consulta(sql As String, maxRegistros As Integer) As DataTable
            Dim resultado As New DataTable
            Using con As New MySqlConnection(conexao), adaptador As New MySqlDataAdapter(sql, con)
                adaptador.Fill(0, maxRegistros, resultado)
            End Using
            Return resultado
        End Function
    End Class
End Namespace
