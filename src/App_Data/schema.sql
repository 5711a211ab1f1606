-- The register's database: every table and column that the site reads (T-SQL).
-- Text is nvarchar and never NULL, numbers numeric(18,0), flags bit, file contents varbinary(max).

CREATE TABLE login9 (
    text nvarchar(255) NOT NULL DEFAULT N'',
    psw nvarchar(255) NOT NULL DEFAULT N'',
    webo bit NOT NULL DEFAULT 0,
    parent nvarchar(255) NOT NULL DEFAULT N'',
    viv bit NOT NULL DEFAULT 0,
    usv numeric(18,0) NOT NULL DEFAULT 0,
    [key] nvarchar(255) NOT NULL DEFAULT N''
);
CREATE TABLE login10 (
    usv numeric(18,0) NOT NULL DEFAULT 0,
    text nvarchar(255) NOT NULL DEFAULT N'',
    kl bit NOT NULL DEFAULT 0
);
CREATE TABLE rekv (
    nn numeric(18,0) NOT NULL DEFAULT 0,
    naim nvarchar(255) NOT NULL DEFAULT N'',
    pre1 nvarchar(255) NOT NULL DEFAULT N'',
    pre2 nvarchar(255) NOT NULL DEFAULT N'',
    pre3 nvarchar(255) NOT NULL DEFAULT N'',
    pos1 nvarchar(255) NOT NULL DEFAULT N'',
    pos2 nvarchar(255) NOT NULL DEFAULT N'',
    pos3 nvarchar(255) NOT NULL DEFAULT N''
);
CREATE TABLE nast (
    fstream bit NOT NULL DEFAULT 0
);
CREATE TABLE vx (
    nom numeric(18,0) NOT NULL DEFAULT 0,
    org numeric(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT N'',
    datt0 nvarchar(255) NOT NULL DEFAULT N'',
    nosit nvarchar(255) NOT NULL DEFAULT N'',
    tip nvarchar(255) NOT NULL DEFAULT N'',
    otpr nvarchar(255) NOT NULL DEFAULT N'',
    nish nvarchar(255) NOT NULL DEFAULT N'',
    datish0 nvarchar(255) NOT NULL DEFAULT N'',
    pol nvarchar(255) NOT NULL DEFAULT N'',
    tema nvarchar(1000) NOT NULL DEFAULT N'',
    dapo0 nvarchar(255) NOT NULL DEFAULT N'',
    dresol0 nvarchar(255) NOT NULL DEFAULT N'',
    nashin nvarchar(255) NOT NULL DEFAULT N'',
    nashdat0 nvarchar(255) NOT NULL DEFAULT N'',
    dkk0 nvarchar(255) NOT NULL DEFAULT N'',
    ktr bit NOT NULL DEFAULT 0,
    period numeric(18,0) NOT NULL DEFAULT 0,
    dsnk0 nvarchar(255) NOT NULL DEFAULT N'',
    otmet nvarchar(1000) NOT NULL DEFAULT N'',
    mestonah nvarchar(255) NOT NULL DEFAULT N'',
    dop1 nvarchar(255) NOT NULL DEFAULT N'',
    dop2 nvarchar(255) NOT NULL DEFAULT N'',
    dop3 nvarchar(255) NOT NULL DEFAULT N'',
    dop4 nvarchar(255) NOT NULL DEFAULT N'',
    dop5 nvarchar(255) NOT NULL DEFAULT N'',
    dop6 nvarchar(255) NOT NULL DEFAULT N'',
    foto2 nvarchar(255) NOT NULL DEFAULT N'',
    pop1 nvarchar(255) NOT NULL DEFAULT N'',
    pop2 nvarchar(255) NOT NULL DEFAULT N'',
    pop3 nvarchar(255) NOT NULL DEFAULT N'',
    pop4 nvarchar(255) NOT NULL DEFAULT N'',
    pop5 nvarchar(255) NOT NULL DEFAULT N''
);
CREATE TABLE [is] (
    nomis numeric(18,0) NOT NULL DEFAULT 0,
    org numeric(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT N'',
    datt0 nvarchar(255) NOT NULL DEFAULT N'',
    vxnom nvarchar(255) NOT NULL DEFAULT N'',
    dvxo0 nvarchar(255) NOT NULL DEFAULT N'',
    nosit nvarchar(255) NOT NULL DEFAULT N'',
    tip nvarchar(255) NOT NULL DEFAULT N'',
    pol nvarchar(255) NOT NULL DEFAULT N'',
    nvxpol nvarchar(255) NOT NULL DEFAULT N'',
    dpol0 nvarchar(255) NOT NULL DEFAULT N'',
    otprav nvarchar(255) NOT NULL DEFAULT N'',
    ispol nvarchar(255) NOT NULL DEFAULT N'',
    namdok nvarchar(255) NOT NULL DEFAULT N'',
    tema nvarchar(1000) NOT NULL DEFAULT N'',
    mestonah nvarchar(255) NOT NULL DEFAULT N'',
    dsk0 nvarchar(255) NOT NULL DEFAULT N'',
    kon bit NOT NULL DEFAULT 0,
    period numeric(18,0) NOT NULL DEFAULT 0,
    datisp0 nvarchar(255) NOT NULL DEFAULT N'',
    dop1 nvarchar(255) NOT NULL DEFAULT N'',
    dop2 nvarchar(255) NOT NULL DEFAULT N'',
    dop3 nvarchar(255) NOT NULL DEFAULT N'',
    dop4 nvarchar(255) NOT NULL DEFAULT N'',
    dop5 nvarchar(255) NOT NULL DEFAULT N'',
    dop6 nvarchar(255) NOT NULL DEFAULT N'',
    foto2 nvarchar(255) NOT NULL DEFAULT N'',
    doppol1 nvarchar(255) NOT NULL DEFAULT N'',
    doppol2 nvarchar(255) NOT NULL DEFAULT N'',
    doppol3 nvarchar(255) NOT NULL DEFAULT N'',
    doppol4 nvarchar(255) NOT NULL DEFAULT N'',
    pop1 nvarchar(255) NOT NULL DEFAULT N'',
    pop2 nvarchar(255) NOT NULL DEFAULT N'',
    pop3 nvarchar(255) NOT NULL DEFAULT N'',
    pop4 nvarchar(255) NOT NULL DEFAULT N'',
    pop5 nvarchar(255) NOT NULL DEFAULT N''
);
CREATE TABLE vnu (
    nomis numeric(18,0) NOT NULL DEFAULT 0,
    org numeric(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT N'',
    datt0 nvarchar(255) NOT NULL DEFAULT N'',
    vxnom nvarchar(255) NOT NULL DEFAULT N'',
    tip nvarchar(255) NOT NULL DEFAULT N'',
    pol nvarchar(255) NOT NULL DEFAULT N'',
    otprav nvarchar(255) NOT NULL DEFAULT N'',
    ispol nvarchar(255) NOT NULL DEFAULT N'',
    dapo0 nvarchar(255) NOT NULL DEFAULT N'',
    nosit nvarchar(255) NOT NULL DEFAULT N'',
    tema nvarchar(1000) NOT NULL DEFAULT N'',
    mestonah nvarchar(255) NOT NULL DEFAULT N'',
    dsk0 nvarchar(255) NOT NULL DEFAULT N'',
    kon bit NOT NULL DEFAULT 0,
    period numeric(18,0) NOT NULL DEFAULT 0,
    datisp0 nvarchar(255) NOT NULL DEFAULT N'',
    dop1 nvarchar(255) NOT NULL DEFAULT N'',
    dop2 nvarchar(255) NOT NULL DEFAULT N'',
    dop3 nvarchar(255) NOT NULL DEFAULT N'',
    dop4 nvarchar(255) NOT NULL DEFAULT N'',
    dop5 nvarchar(255) NOT NULL DEFAULT N'',
    dop6 nvarchar(255) NOT NULL DEFAULT N'',
    foto2 nvarchar(255) NOT NULL DEFAULT N'',
    poluch nvarchar(255) NOT NULL DEFAULT N'',
    pop1 nvarchar(255) NOT NULL DEFAULT N'',
    pop2 nvarchar(255) NOT NULL DEFAULT N'',
    pop3 nvarchar(255) NOT NULL DEFAULT N'',
    pop4 nvarchar(255) NOT NULL DEFAULT N'',
    pop5 nvarchar(255) NOT NULL DEFAULT N''
);
CREATE TABLE fotvx (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    put nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE fotis (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    put nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE fotvnu (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    put nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE vxpril (
    nono numeric(18,0) NOT NULL DEFAULT 0,
    nomm numeric(18,0) NOT NULL DEFAULT 0,
    pdf nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE vnpril (
    nono numeric(18,0) NOT NULL DEFAULT 0,
    nomm numeric(18,0) NOT NULL DEFAULT 0,
    pdf nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE avxof (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE aisof (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE avnof (
    dopn numeric(18,0) NOT NULL DEFAULT 0,
    nnreg numeric(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT N'',
    foto0 varbinary(max) NULL
);
CREATE TABLE filevx (
    nom numeric(18,0) NOT NULL DEFAULT 0,
    foto0 varbinary(max) NULL
);
CREATE TABLE fileis (
    nomis numeric(18,0) NOT NULL DEFAULT 0,
    foto0 varbinary(max) NULL
);
CREATE TABLE filevnu (
    nomis numeric(18,0) NOT NULL DEFAULT 0,
    foto0 varbinary(max) NULL
);

-- The FileTables, which hold the files by name when nast.fstream is set.
CREATE TABLE phvx (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE phis (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE phvn (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE prilvx (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE prilvn (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE doks (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE prfile (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE prfile1 (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
CREATE TABLE prfile2 (name nvarchar(255) NOT NULL DEFAULT N'', file_stream varbinary(max) NULL);
