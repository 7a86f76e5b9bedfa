-- The tables of HMailLlib, for PostgreSQL.

CREATE TABLE EML_SERVIDOR_EMAIL (
    CodServidor varchar PRIMARY KEY,
    Descricao varchar,
    Abrangencia smallint,
    CodEmpresa varchar,
    NroFilial smallint,
    Habilitado smallint,
    SMTP varchar,
    Porta varchar,
    SSL smallint
);

CREATE TABLE EML_EMAIL_CORPORATIVO (
    CodEmailCorp varchar(10) PRIMARY KEY,
    Descricao varchar(70),
    EmailCorporativo varchar(250),
    SenhaEmail varchar(70)
);

CREATE TABLE EML_CADASTRO_EMAIL (
    CodTipoEmail varchar PRIMARY KEY,
    Descricao varchar,
    CodEmailCorp varchar,
    CodAssinatura integer,
    TipoEmail smallint,
    Habilitado smallint,
    Automatico smallint,
    AnexoEmail varchar,
    TextoEmail1 varchar,
    TextoEmail2 varchar,
    TextoEmail3 varchar,
    TextoEmail4 varchar,
    TextoEmail5 varchar,
    TextoEmail6 varchar,
    TextoEmail7 varchar,
    TextoEmail8 varchar,
    TextoEmail9 varchar,
    TextoEmail10 varchar
);
