-- The database of the membership and role providers and of UtilizadorHistorico (SQL Server).
-- Each application that uses the providers needs its row in Aplicacao, named as the providers'
-- applicationName:  insert into Aplicacao (Nome) values ('MyApplication')

create table Aplicacao (
    PK_Aplicacao int identity(1,1) primary key,
    Nome varchar(100) not null
);

create table Utilizador (
    PK_Utilizador int identity(1,1) primary key,
    Login varchar(100) not null,
    SaltedHash varchar(200) null,
    Email varchar(200) null,
    EscolaSede int not null,
    PodeApagar bit not null default 1,
    DataAlteracaoPassword datetime null
);

create table PerfilDaAplicacao (
    PK_PerfilDaAplicacao int identity(1,1) primary key,
    Nome varchar(100) not null,
    FK_Aplicacao int not null
);

create table UtilizadorNoPerfil (
    PK_UtilizadorNoPerfil int identity(1,1) primary key,
    FK_Utilizador int not null,
    FK_PerfilDaAplicacao int not null,
    PodeApagar bit not null default 1
);

create table HistoricoUtilizador (
    PK_HistoricoUtilizador int identity(1,1) primary key,
    Data date not null,
    TipoHistorico nvarchar(50) not null,
    Propriedade nvarchar(100) null,
    NewValue nvarchar(max) null,
    Oldvalue nvarchar(max) null,
    FKUser int null,
    IPUser nvarchar(50) null,
    FK_Utilizador int null
);
