-- Tables and columns that EnvioGT reads and writes (ClsEnvio). Dates, times and postal codes are
-- text ("2026-12-16", "09:30", "1000-001 Lisboa"); amounts and quantities are FLOAT.
CREATE TABLE Config (Id INT PRIMARY KEY, Empresa NVARCHAR(100), MoradaEmpresa NVARCHAR(100), CodPostalEmpresa NVARCHAR(60));
CREATE TABLE TipoDocumento (IdTipoDoc INT PRIMARY KEY, SAFTTipoDoc INT);
CREATE TABLE Documento (IdDocumento INT PRIMARY KEY, IdTipoDoc INT, SAFT_TxtNo NVARCHAR(60), ATCUD NVARCHAR(100),
    NomeCliente NVARCHAR(100), MoradaCliente NVARCHAR(100), CpostalCliente NVARCHAR(60), NContribuinteCliente NVARCHAR(20),
    LocalCarga NVARCHAR(100), LocalDescarga NVARCHAR(100), DataCarga NVARCHAR(10), HoraCarga NVARCHAR(5),
    DataDescarga NVARCHAR(10), HoraDescarga NVARCHAR(5), DataEmiDocumento NVARCHAR(10), MeioExpDocumento NVARCHAR(50),
    Facturado INT, IdArmazemRef INT, TipoDestDocumento INT);
CREATE TABLE LinhaDocumento (IdLinhaDoc INT PRIMARY KEY, IdDocumento INT, NumLinhaDoc INT, IdProduto INT, DesProduto NVARCHAR(200),
    QuantLinhaDoc FLOAT, UnidLinhaDoc NVARCHAR(20), LiquidoLinhaDoc FLOAT, IdDocOrigem INT);
CREATE TABLE DocumentoCarga (IdDocumento INT, Tipo INT, Morada NVARCHAR(100), CPostal NVARCHAR(60), Localidade NVARCHAR(60));
CREATE TABLE Armazem (IdArmazem INT PRIMARY KEY, MoraArmazem NVARCHAR(100), CPostalArmazem NVARCHAR(60));
CREATE TABLE DocumentoEnvio (IdDocumento INT PRIMARY KEY, Envio INT, Reenvio INT, Resposta INT, MsgResposta NVARCHAR(250),
    AtDocCodeID NVARCHAR(50), ControloUser NVARCHAR(20), Registo NVARCHAR(10), ControloData NVARCHAR(10), DtHrEnvio NVARCHAR(5));
CREATE TABLE DocumentoEnvioE (IdDocumento INT, Resposta INT, MsgResposta NVARCHAR(250), AtDocCodeID NVARCHAR(50),
    ControloUser NVARCHAR(20), ControloDtHr NVARCHAR(19));
