CREATE TABLE IF NOT EXISTS configs (nome VARCHAR(255), valor VARCHAR(255));
CREATE TABLE IF NOT EXISTS equipamentos_modelos (
  id INT NOT NULL PRIMARY KEY,
  marca VARCHAR(255), modelo VARCHAR(255),
  prg_configuracao VARCHAR(255), prg_man_digitais VARCHAR(255), prg_env_dados VARCHAR(255),
  prg_rec_dados VARCHAR(255), prg_nome_janela_rec_dados VARCHAR(255), buscar_diretorio_sistema TINYINT(1),
  rec_nome_arquivo VARCHAR(255), rec_cracha_ini INT, rec_cracha_tam INT, rec_data_ini INT, rec_data_tam INT,
  rec_hora_ini INT, rec_hora_tam INT, rec_equip_ini INT, rec_equip_tam INT, rec_sentido_ini INT,
  rec_sentido_tam INT, rec_sentido_palavra_sai VARCHAR(255), rec_funcao_ini INT, rec_funcao_tam INT,
  formato_data VARCHAR(255), usa_digitais TINYINT(1)
);
