' Records two installation settings in the application's database and logs any failure to a text
' file. Main reads the connection settings from conexao_db.ini in the program folder and stores
' them on the shared session. It then upserts the CFG_EQUIP_TECNIBRA row in configs with the value
' True, and calls InsereFlexCom2 to upsert the FlexCom2 equipment model. Each step opens its own
' connection from that session, so the session must be filled first.
Imports Secullum.Comum
Imports Secullum.DBA

Module Module1
    Private Const CFG_EQUIP_TECNIBRA As String = "EQUIP_TECNIBRA"
    Private DLLSessao As New Sessao

    Sub Main()
        Try
            ' The trailing backslash is needed because file names are appended straight onto this
            ' path, as with conexao_db.ini below.
            DLLSessao.CaminhoApp = My.Application.Info.DirectoryPath & "\"

            Dim ConexaoBD As New ConexaoBancoDeDados(DLLSessao)
            ' The database type and connection string must be on the session before Cria_Database
            ' is called, since it builds the connection from the session.
            Dim ConfigBD As ConexaoBancoDeDados.stuCONFIG_BANCO = ConexaoBD.CarregaArquivo(DLLSessao.CaminhoApp + "conexao_db.ini")
            DLLSessao.TipoBancoDeDados = ConfigBD.TipoBancoDados
            DLLSessao.ConexaoBancoDeDados = _
                ConexaoBD.RetornaStringConexao(ConfigBD, False)
            Dim BD As IDBConnection = Cria_Database(DLLSessao)
            ' This query repeats the constant's text literally, so both must change together. If
            ' the row exists it is updated by name; otherwise a new row is inserted with the name.
            Dim temCfgTecnibra As Boolean = BD.TemRegistros("select nome from configs where nome = 'EQUIP_TECNIBRA'", 0)
            If temCfgTecnibra = True Then
                BD.Inicia_Update("configs")
                BD.Insere_Where("nome", CFG_EQUIP_TECNIBRA, TiposCampos.Texto, "=")
            Else
                BD.Inicia_Insert("configs")
                BD.Insere_Campo("nome", CFG_EQUIP_TECNIBRA, TiposCampos.Texto)
            End If
            ' The value is set after either branch, so update and insert both end with the value
            ' True.
            BD.Insere_Campo("valor", "True", TiposCampos.Texto)
            BD.Atualiza()

            ' Runs only after the config row is saved. Its exceptions reach the same catch block
            ' and log.
            InsereFlexCom2()
        Catch ex As Exception
            Dim sLogErros As New System.Text.StringBuilder  'Cria as variaveis para gravar os erros em arquivo
            ' Each log entry opens with a 30-dash separator line, then the time, message, inner
            ' exception, source and stack trace.
            sLogErros.Append("-"c, 30)
            sLogErros.AppendLine()
            sLogErros.AppendLine(Now.ToString)
            sLogErros.AppendLine(ex.Message)
            If IsNothing(ex.InnerException) = True Then
                ' Writes a blank line when there is no inner exception, so every entry has the
                ' same number of lines.
                sLogErros.AppendLine("")
            Else
                sLogErros.AppendLine(ex.InnerException.ToString)
            End If
            sLogErros.AppendLine(ex.Source)
            sLogErros.AppendLine(ex.StackTrace)

            ' Grava Log
            Dim _streamWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Log-Erros.txt", True)
            ' The writer was opened in append mode, so earlier entries in Log-Erros.txt are kept.
            _streamWriter.WriteLine(sLogErros)
            _streamWriter.Close()
            _streamWriter.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Upserts the equipment model row keyed on the model name. Only a new row gets an id. An
    ''' update keeps the existing id and overwrites the remaining fields.
    ''' </summary>
    Private Sub InsereFlexCom2()
        Dim BD As IDBConnection = Cria_Database(DLLSessao)
        Dim existe As Boolean = BD.TemRegistros("SELECT id FROM equipamentos_modelos WHERE modelo = 'FlexCom2'", 0)

        If existe = True Then
            BD.Inicia_Update("equipamentos_modelos")
            BD.Insere_Where("modelo", "FlexCom2", TiposCampos.Texto, "=")

        Else
            BD.Inicia_Insert("equipamentos_modelos")

            ' Verifica se o comunicador possui um id maior do que 100
            BD.PreparaSelectComando("SELECT id FROM equipamentos_modelos WHERE id > 100 order by id desc", 1)
            Dim dtProximo As DataTable = BD.RetornaSelectComando()

            If dtProximo.Rows.Count > 0 Then
                ' For example, if the highest id above 100 is 105, the new model gets 106. If
                ' there is none, it starts at 101.
                BD.Insere_Campo("id", CInt(dtProximo.Rows(0).Item("id").ToString) + 1, TiposCampos.Int)
            Else
                BD.Insere_Campo("id", 101, TiposCampos.Int)
            End If
        End If

        ' These fields are written in both branches, so running the program again restores every
        ' value below on an existing row.
        BD.Insere_Campo("marca", "Tecnibra", TiposCampos.Texto)
        BD.Insere_Campo("modelo", "FlexCom2", TiposCampos.Texto)
        BD.Insere_Campo("prg_configuracao", "\FlexCom2Net\TecnibraFlexCom2.exe config /N", TiposCampos.Texto)
        BD.Insere_Campo("prg_man_digitais", "\FlexCom2Net\TecnibraFlexCom2.exe bio /N", TiposCampos.Texto)
        BD.Insere_Campo("prg_env_dados", "\FlexCom2Net\TecnibraFlexCom2.exe envio /N", TiposCampos.Texto)
        BD.Insere_Campo("prg_rec_dados", "\FlexCom2Net\TecnibraFlexCom2.exe coleta /N", TiposCampos.Texto)
        BD.Insere_Campo("prg_nome_janela_rec_dados", "Receber Dados", TiposCampos.Texto)
        BD.Insere_Campo("buscar_diretorio_sistema", "1", TiposCampos.Bit)
        BD.Insere_Campo("rec_nome_arquivo", "\FlexCom2Net\Coleta.flx", TiposCampos.Texto)
        BD.Insere_Campo("rec_cracha_ini", "3", TiposCampos.Int)
        BD.Insere_Campo("rec_cracha_tam", "10", TiposCampos.Int)
        BD.Insere_Campo("rec_data_ini", "14", TiposCampos.Int)
        BD.Insere_Campo("rec_data_tam", "8", TiposCampos.Int)
        BD.Insere_Campo("rec_hora_ini", "23", TiposCampos.Int)
        BD.Insere_Campo("rec_hora_tam", "5", TiposCampos.Int)
        BD.Insere_Campo("rec_equip_ini", "0", TiposCampos.Int)
        BD.Insere_Campo("rec_equip_tam", "0", TiposCampos.Int)
        BD.Insere_Campo("rec_sentido_ini", "34", TiposCampos.Int)
        BD.Insere_Campo("rec_sentido_tam", "1", TiposCampos.Int)
        BD.Insere_Campo("rec_sentido_palavra_sai", "S", TiposCampos.Texto)
        BD.Insere_Campo("rec_funcao_ini", "0", TiposCampos.Int)
        BD.Insere_Campo("rec_funcao_tam", "0", TiposCampos.Int)
        BD.Insere_Campo("formato_data", "yyyyMMdd", TiposCampos.Texto)
        BD.Insere_Campo("usa_digitais", "1", TiposCampos.Bit)
        BD.Atualiza()
    End Sub
End Module
