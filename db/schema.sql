-- Schema of the database the program uses (NFeNFCeBelsaRia), in its plainest working form:
-- the tables and columns that the statements in src/ read, write or filter. Columns that the
-- code reads without a DBNull check are NOT NULL, with a default where a writer may omit them.
-- Plain T-SQL: runs unchanged on Microsoft SQL Server, and on the SQLite stand-in with
--   mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe --data <folder> --create BelsaRia --script db/schema.sql
-- The program itself INSERTs only into tblXML_NFCe, tblConfiguracaoGeral and tblConfiguracaoSat;
-- the other tables are filled by the point-of-sale system (or by test fixtures).

CREATE TABLE dbo.tblXML_NFCe (
  CodigoVenda            nvarchar(50)  NOT NULL,
  NumeroExtrato          nvarchar(20)  NOT NULL,
  serie                  nvarchar(max) NOT NULL,
  Situacao               nvarchar(30)  NOT NULL,
  chaveAcesso            nvarchar(50)  NOT NULL,
  XmlGerado              nvarchar(max) NOT NULL,
  XmlRetorno             nvarchar(max) NOT NULL DEFAULT (N''),
  XmlAssinada            nvarchar(max) NULL,
  Historico              nvarchar(max) NOT NULL DEFAULT (N''),
  Mensagem_Retorno       nvarchar(max) NOT NULL DEFAULT (N''),
  ValorCupom             decimal(18,2) NULL,
  DataConfirmacao        datetime      NULL,
  CodigoCliente          nvarchar(50)  NULL,
  ChaveConsulta          nvarchar(100) NULL,
  CpfCnpj                nvarchar(20)  NULL,
  QrCode                 nvarchar(max) NULL,
  IdUnica                nvarchar(50)  NULL,
  NomePc                 nvarchar(100) NULL,
  DataHoraAtualizacao    datetime      NOT NULL DEFAULT (GETDATE()),
  Codigo_Empresa_Titular nvarchar(50)  NULL
);
CREATE INDEX IX_tblXML_NFCe_CodigoVenda ON dbo.tblXML_NFCe (CodigoVenda, NumeroExtrato);

CREATE TABLE dbo.tblGeradoXmlVenda (
  CodigoVenda            nvarchar(50)  NOT NULL,
  Situacao               nvarchar(30)  NULL,
  DataHoraAtualizacao    datetime      NOT NULL DEFAULT (GETDATE()),
  ValorTotal             decimal(18,2) NULL,
  xmlGerado              nvarchar(max) NULL,
  Cpf_Cnpj               nvarchar(20)  NULL,
  Sat                    nvarchar(10)  NULL,
  IdUnica                nvarchar(50)  NULL,   -- dead code only
  ContadorEnvio          nvarchar(10)  NULL,   -- dead code only
  Codigo_Empresa_Titular nvarchar(50)  NULL
);

CREATE TABLE dbo.tblCupomVenda (
  CodigoVenda            nvarchar(50)  NOT NULL,
  NumeroAberturaCaixa    int           NULL,
  ValorTotalProduto      decimal(18,2) NOT NULL DEFAULT (0),
  ValorDesconto          decimal(18,2) NULL,
  CodCliente             nvarchar(50)  NULL,
  ficCodigo              nvarchar(50)  NULL,
  NomeVendedor           nvarchar(100) NOT NULL DEFAULT (N''),
  StatusVenda            nvarchar(30)  NOT NULL DEFAULT (N'')
);

CREATE TABLE dbo.tblAberturaCaixa (
  NumeroCaixa            int           NOT NULL,
  NumeroPcTerminal       nvarchar(100) NULL
);

CREATE TABLE dbo.tblCadastroCaixa (
  NumeroPcTerminal       nvarchar(100) NOT NULL,
  numcadcaixa            nvarchar(10)  NOT NULL,
  Monitorado             nvarchar(10)  NULL,
  NomeSat                nvarchar(50)  NULL
);

CREATE TABLE dbo.tblRegitroTipoRecebimento (
  CodigoVenda            nvarchar(50)  NOT NULL,
  NomeTipoRecebimento    nvarchar(50)  NOT NULL,
  ValorRecebido          decimal(18,2) NOT NULL DEFAULT (0),
  OrdemTipoMonetario     nvarchar(2)   NOT NULL,
  Situacao               nvarchar(30)  NULL
);

CREATE TABLE dbo.tblNFe (
  chave_nfe              nvarchar(50)  NOT NULL,
  Xml_NFe_Envio          nvarchar(max) NOT NULL,
  Sistuacao_nfe          nvarchar(30)  NOT NULL,
  serie_nfe              nvarchar(3)   NOT NULL,
  numero_nfe             int           NOT NULL,
  DataHoraAtualizacao    datetime      NOT NULL DEFAULT (GETDATE()),
  num_nfe_fat            nvarchar(50)  NULL,
  Xml_Nfe_Retorno        nvarchar(max) NULL,
  Historico              nvarchar(max) NOT NULL DEFAULT (N'')
);

-- tblNFe_Cancelamento and tblNFe_CartaCorrecao share this shape; CartaCorrecao adds nProt, dhRegEvento
CREATE TABLE dbo.tblNFe_Cancelamento (
  serie_nfe                   nvarchar(3)   NOT NULL,
  numero_nfe                  int           NOT NULL,
  chave_nfe                   nvarchar(50)  NOT NULL,
  data_digitacao              datetime      NOT NULL DEFAULT (GETDATE()),
  status_nfe                  nvarchar(30)  NOT NULL,
  motivo_nfe                  nvarchar(max) NOT NULL DEFAULT (N''),
  Sistuacao_nfe               nvarchar(30)  NOT NULL DEFAULT (N''),
  Texto_NFe_Envio             nvarchar(max) NOT NULL DEFAULT (N''),
  Xml_Nfe_Retorno             nvarchar(max) NULL,
  NomePc                      nvarchar(100) NULL,
  DataHoraAtualizacao         datetime      NULL,
  Codigo_Empresa_Titular      nvarchar(50)  NULL,
  IdUnica                     nvarchar(50)  NULL,
  Historico                   nvarchar(max) NULL,
  NomeArquivo                 nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoRetorno          nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoBackupAutorizado nvarchar(260) NOT NULL DEFAULT (N''),
  xMotivo_Retorno             nvarchar(max) NULL
);
CREATE TABLE dbo.tblNFe_CartaCorrecao (
  serie_nfe                   nvarchar(3)   NOT NULL,
  numero_nfe                  int           NOT NULL,
  chave_nfe                   nvarchar(50)  NOT NULL,
  data_digitacao              datetime      NOT NULL DEFAULT (GETDATE()),
  status_nfe                  nvarchar(30)  NOT NULL,
  motivo_nfe                  nvarchar(max) NOT NULL DEFAULT (N''),
  Sistuacao_nfe               nvarchar(30)  NOT NULL DEFAULT (N''),
  Texto_NFe_Envio             nvarchar(max) NOT NULL DEFAULT (N''),
  Xml_Nfe_Retorno             nvarchar(max) NULL,
  NomePc                      nvarchar(100) NULL,
  DataHoraAtualizacao         datetime      NULL,
  Codigo_Empresa_Titular      nvarchar(50)  NULL,
  IdUnica                     nvarchar(50)  NULL,
  Historico                   nvarchar(max) NULL,
  NomeArquivo                 nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoRetorno          nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoBackupAutorizado nvarchar(260) NOT NULL DEFAULT (N''),
  xMotivo_Retorno             nvarchar(max) NULL,
  nProt                       nvarchar(50)  NULL,
  dhRegEvento                 datetime      NULL
);

CREATE TABLE dbo.tblnfe_inutilizado (
  serie_nfe                   nvarchar(3)   NOT NULL,
  numero_nfe                  int           NOT NULL,
  chave_nfe                   nvarchar(50)  NOT NULL DEFAULT (N''),
  dhEvento                    datetime      NOT NULL DEFAULT (GETDATE()),
  Situacao                    nvarchar(30)  NOT NULL,
  descEvento                  nvarchar(max) NOT NULL DEFAULT (N''),
  TextoEvento                 nvarchar(max) NOT NULL DEFAULT (N''),
  XmlRetorno                  nvarchar(max) NULL,
  NomePc                      nvarchar(100) NULL,
  DataHoraAtualizacao         datetime      NULL,
  Codigo_Empresa_Titular      nvarchar(50)  NULL,
  IdUnica                     nvarchar(50)  NULL,
  Historico                   nvarchar(max) NULL,
  NomeArquivo                 nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoRetorno          nvarchar(260) NOT NULL DEFAULT (N''),
  NomeArquivoBackupAutorizado nvarchar(260) NOT NULL DEFAULT (N'')
);

CREATE TABLE dbo.tblCliente (
  cod                          nvarchar(50)  NOT NULL,
  NomeCliente                  nvarchar(150) NULL,
  NomeFantasiaCliente          nvarchar(150) NULL,
  CnpjCliente                  nvarchar(150) NULL,
  IECliente                    nvarchar(150) NULL,
  CpfCliente                   nvarchar(150) NULL,
  RgCliente                    nvarchar(150) NULL,
  TelefoneCliente              nvarchar(150) NULL,
  CelularCliente               nvarchar(150) NULL,
  SiteCliente                  nvarchar(150) NULL,
  EmailCliente                 nvarchar(150) NULL,
  CepCliente                   nvarchar(150) NULL,
  EnderecoCliente              nvarchar(150) NULL,
  NumeroCliente                nvarchar(150) NULL,
  BairroCliente                nvarchar(150) NULL,
  CidadeCliente                nvarchar(150) NULL,
  EstadoCliente                nvarchar(150) NULL,
  ObsCliente                   nvarchar(max) NULL,
  SituacaoCliente              nvarchar(150) NULL,
  TipoPessoa                   nvarchar(150) NULL,
  latitude                     nvarchar(150) NULL,
  longitude                    nvarchar(150) NULL,
  NomeConvenio                 nvarchar(150) NULL,
  UsarConvenio                 nvarchar(150) NULL,
  ListaPrecoDiferenciado       nvarchar(150) NULL,
  ListaDePreco                 nvarchar(150) NULL,
  ContatoComercial             nvarchar(150) NULL,
  EnderecoEntrega              nvarchar(150) NULL,
  NumeroEntrega                nvarchar(150) NULL,
  BairroEntrega                nvarchar(150) NULL,
  CidadeEntrega                nvarchar(150) NULL,
  EstadoEntrega                nvarchar(150) NULL,
  ContatoEntrega               nvarchar(150) NULL,
  TelefoneEntrega              nvarchar(150) NULL,
  CelularEntrega               nvarchar(150) NULL,
  EmailEntrega                 nvarchar(150) NULL,
  CepEntrega                   nvarchar(150) NULL,
  ObsEntrega                   nvarchar(max) NULL,
  latitudeEntrega              nvarchar(150) NULL,
  longitudeEntrega             nvarchar(150) NULL,
  EnderecoFinanceiro           nvarchar(150) NULL,
  NumeroFinanceiro             nvarchar(150) NULL,
  BairroFinanceiro             nvarchar(150) NULL,
  CidadeFinanceiro             nvarchar(150) NULL,
  EstadoFinanceiro             nvarchar(150) NULL,
  ContatoFinanceiro            nvarchar(150) NULL,
  TelefoneFinanceiro           nvarchar(150) NULL,
  CelularFinanceiro            nvarchar(150) NULL,
  EmailFinanceiro              nvarchar(150) NULL,
  CepFinanceiro                nvarchar(150) NULL,
  ObsFinanceiro                nvarchar(max) NULL,
  latitudeFinanceiro           nvarchar(150) NULL,
  longitudeFinanceiro          nvarchar(150) NULL,
  CodigoVendedor               nvarchar(150) NULL,
  NomeVendedor                 nvarchar(150) NULL,
  ObsPagamento                 nvarchar(max) NULL,
  CodigoAgencia                nvarchar(150) NULL,
  NomeAgencia                  nvarchar(150) NULL,
  CodigoTransp                 nvarchar(150) NULL,
  NomeTransp                   nvarchar(150) NULL
);

CREATE TABLE dbo.tblProdVendido (
  cod                    int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodigoVenda            nvarchar(50)  NOT NULL,
  Situacao               nvarchar(30)  NULL,
  CodigoProduto          nvarchar(50)  NOT NULL,
  DescProduto            nvarchar(200) NOT NULL DEFAULT (N''),
  ValorUnitario          decimal(18,4) NOT NULL DEFAULT (0),
  ValorTotal             decimal(18,2) NOT NULL DEFAULT (0),
  QuantProduto           decimal(18,4) NOT NULL DEFAULT (0)
);

-- must NOT contain CodigoProduto, ValorUnitario, ValorTotal, QuantProduto or CodigoBarras (see 1.13)
CREATE TABLE dbo.tblProduto (
  Cod                                      nvarchar(50)  NOT NULL,   -- digits only (convert(bigint,Cod))
  TipoProduto                              nvarchar(50)  NULL,
  NCM_NFE                                  nvarchar(100) NOT NULL DEFAULT (N''),
  Cfop                                     nvarchar(100) NOT NULL DEFAULT (N''),
  UnidadeMedida                            nvarchar(100) NOT NULL DEFAULT (N''),
  RegraCalculo                             nvarchar(100) NOT NULL DEFAULT (N''),
  Origem                                   nvarchar(100) NOT NULL DEFAULT (N''),
  CST_NFE                                  nvarchar(100) NOT NULL DEFAULT (N''),
  CSOSN                                    nvarchar(100) NOT NULL DEFAULT (N''),
  Cst_Icms                                 nvarchar(100) NOT NULL DEFAULT (N''),
  Aliq_icms_iss                            nvarchar(100) NOT NULL DEFAULT (N''),
  Cst_pis                                  nvarchar(100) NOT NULL DEFAULT (N''),
  Aliq_pis                                 nvarchar(100) NOT NULL DEFAULT (N''),
  Cst_Confins                              nvarchar(100) NOT NULL DEFAULT (N''),
  Aliq_Confins                             nvarchar(100) NOT NULL DEFAULT (N''),
  Reducao_bc_icms                          decimal(18,4) NOT NULL DEFAULT (0),
  Aliq_ecf                                 nvarchar(100) NOT NULL DEFAULT (N''),
  Cest                                     nvarchar(100) NOT NULL DEFAULT (N''),
  Aliquota_ICMS                            decimal(18,4) NOT NULL DEFAULT (0),
  Aliquota_ICMS_Efetiva                    decimal(18,4) NOT NULL DEFAULT (0),
  Aliquota_ICMS_ST                         decimal(18,4) NOT NULL DEFAULT (0),
  AliquotaAplicavelCalculoCredito          decimal(18,4) NOT NULL DEFAULT (0),
  AliquotaSuportadaConsumidorFinal         decimal(18,4) NOT NULL DEFAULT (0),
  AliquotaSuportConsumidorFinal_ST         decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS                                  decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_Efetiva                          decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_FCP                              decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_FCP_RetidaAnteriormente          decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_FCP_ST                           decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_FCP_ST_retido_Anteriomente       decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST                               decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST_FCP_RetidaAnteriormente       decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST_Retido_UF_Remeten_ST          decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST_RetidoAnteriormente           decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST_UF_Destino                    decimal(18,4) NOT NULL DEFAULT (0),
  BC_ICMS_ST_UF_Destino_ST                 decimal(18,4) NOT NULL DEFAULT (0),
  Credito_ICMS_Aproveitado                 decimal(18,4) NOT NULL DEFAULT (0),
  Estado10b                                nvarchar(100) NOT NULL DEFAULT (N''),
  MargemValorAdic_ICMS                     decimal(18,4) NOT NULL DEFAULT (0),
  MargemValorAdic_ICMS_ST                  decimal(18,4) NOT NULL DEFAULT (0),
  ModalidDeterm_BC                         nvarchar(100) NOT NULL DEFAULT (N''),
  ModalidDeterm_BC_ICMS                    nvarchar(100) NOT NULL DEFAULT (N''),
  ModalidDeterm_BC_ICMS_ST                 nvarchar(100) NOT NULL DEFAULT (N''),
  ModalidDeterm_BC_ST                      nvarchar(100) NOT NULL DEFAULT (N''),
  MotivoDesoneracao_ICMS                   nvarchar(100) NOT NULL DEFAULT (N''),
  MotivoDesoneracao_ICMS_ST                nvarchar(100) NOT NULL DEFAULT (N''),
  Porcentagem_BC_OperacaoPropria           decimal(18,4) NOT NULL DEFAULT (0),
  PorcentagemDiferimento                   decimal(18,4) NOT NULL DEFAULT (0),
  PorcentagemDiferimento_FCP               decimal(18,4) NOT NULL DEFAULT (0),
  PorcentagemRelativo_FCP                  decimal(18,4) NOT NULL DEFAULT (0),
  Reducao_BC_Efetiva                       decimal(18,4) NOT NULL DEFAULT (0),
  Reducao_BC_ICMS_ST                       decimal(18,4) NOT NULL DEFAULT (0),
  Relativo_FCP                             decimal(18,4) NOT NULL DEFAULT (0),
  Relativo_FCP_ST                          decimal(18,4) NOT NULL DEFAULT (0),
  Relativo_FCP_ST_RetidaAnteriormente      decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS                               decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_Desonerado                    decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_Diferenciado                  decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_Efetiva                       decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_FCP                           decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_FCP_Diferimento               decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_FCP_ST                        decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_FCP_ST_RetidoAnteriormente    decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_Operacao                      decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_Proprio_Substituto_ST         decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ProprioSubstituto             decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST                            decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_Desoneracodo               decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_Retida_UF_Remetente        decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_Retido_UF_Remetente_ST     decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_RetidoAnteriormente        decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_UF_Destino                 decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_ST_UF_Destino_ST              decimal(18,4) NOT NULL DEFAULT (0),
  ValorEfetivo_ICMS_FCP                    decimal(18,4) NOT NULL DEFAULT (0),
  Valor_ICMS_FCP_ST_Desonerado             decimal(18,4) NOT NULL DEFAULT (0),
  Seguro                                   decimal(18,4) NOT NULL DEFAULT (0),
  SituacaoTributariaCompleta               nvarchar(400) NOT NULL DEFAULT (N''),
  ValorIPI                                 decimal(18,4) NOT NULL DEFAULT (0),
  ValorPIS                                 decimal(18,4) NOT NULL DEFAULT (0),
  ValorCOFINS                              decimal(18,4) NOT NULL DEFAULT (0)
);

CREATE TABLE dbo.tblCodigo_barra (
  Codigo_Produto         nvarchar(50)  NOT NULL,
  CodigoBarras           nvarchar(14)  NULL
);

CREATE TABLE dbo.tblIBPT (
  codigo                 nvarchar(10)  NOT NULL,
  Estado                 nvarchar(2)   NOT NULL,
  nacionalfederal        nvarchar(20)  NOT NULL,   -- text, '.' decimal
  importadosfederal      nvarchar(20)  NOT NULL,
  estadual               nvarchar(20)  NOT NULL,
  municipal              nvarchar(20)  NOT NULL,
  Fonte                  nvarchar(50)  NOT NULL,
  versao                 nvarchar(20)  NOT NULL
);

CREATE TABLE dbo.tblIBGE (
  Codigo_Municipio_Completo nvarchar(7)  NOT NULL,
  Nome_Municipio            nvarchar(100) NOT NULL,
  UF                        nvarchar(2)   NOT NULL   -- numeric IBGE state code, e.g. '35'
);

CREATE TABLE dbo.tblDadosEmpresa (
  CodigoEmpresa          int           NOT NULL PRIMARY KEY,
  RasaoSocial            nvarchar(150) NULL,
  CnpjEmpresa            nvarchar(20)  NULL,
  IEEmpresa              nvarchar(20)  NULL,
  NomeFantasia           nvarchar(150) NULL,
  indRatISSQN            nvarchar(10)  NULL,
  RegimeTributario       nvarchar(100) NULL,
  IM                     nvarchar(20)  NULL,
  EstEmpresa             nvarchar(2)   NULL,
  CidEmpresa             nvarchar(100) NULL,
  BairroEmpresa          nvarchar(100) NULL,
  Endereco               nvarchar(150) NULL,
  NumEmpresa             nvarchar(20)  NULL,
  CepEmpresa             nvarchar(10)  NULL,
  TelEmpresa             nvarchar(20)  NULL,
  Email                  nvarchar(150) NULL
);

CREATE TABLE dbo.tblSoftwereHouse (          -- only used by the never-called S43
  Cod                    int           NOT NULL PRIMARY KEY,
  CnpjEmpresa            nvarchar(20)  NULL,
  signAC                 nvarchar(max) NULL
);

CREATE TABLE dbo.tblConfiguracaoGeral (
  Descricao              nvarchar(200) NOT NULL,
  Obs                    nvarchar(max) NULL,
  Definicao              nvarchar(max) NULL,
  IdUnica                nvarchar(50)  NULL,
  NomePc                 nvarchar(100) NULL,
  DataHoraatualizacao    datetime      NULL
);

CREATE TABLE dbo.tblConfiguracaoSat (
  Descricao              nvarchar(200) NOT NULL,
  Definicao              nvarchar(max) NULL,
  Obs                    nvarchar(max) NULL,
  idUnica                nvarchar(50)  NULL,
  NomePc                 nvarchar(100) NULL,
  DataHoraAtualizacao    datetime      NULL
);
