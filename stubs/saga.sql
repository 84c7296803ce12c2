-- Stand-in for an Equinsa park's own database (SQL Server, database saga), on PostgreSQL: only the
-- tables and columns that the program's statements name.
CREATE TABLE dbo.grupro (cod int PRIMARY KEY, des varchar(100), codtipsop int);
CREATE TABLE dbo.cob (codins int, cod int, fechor datetime, codforpag int, tipapa int, mos varchar(100));
CREATE TABLE dbo.detcob (codins int, codcob int, codgrupro int, codtipcon int, imptot decimal(18, 2));
CREATE TABLE dbo.cli (cod int PRIMARY KEY);
CREATE TABLE dbo.proencir (idepro int PRIMARY KEY, codgrupro int, codcli int, estpre int, indestpag int);
CREATE TABLE dbo.renpro (idepro int, initra datetime, fintra datetime, imppencob decimal(18, 2), codcobpen int, codforpag int);
CREATE TABLE dbo.entsal (codgrupro int, fechor datetime, imp decimal(18, 2));
