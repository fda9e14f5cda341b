CREATE TABLE [GE_LogSnlStl] (
    [IdLogSnl] NVARCHAR(50),
    [BdCtl] NVARCHAR(128),
    [BdPbc] NVARCHAR(128),
    [BdScp] NVARCHAR(128),
    [CnsCre] INT,
    [CnsMdf] INT,
    [Mns] NVARCHAR(200),
    [StFinTbjSnl] INT,
    [StmFin] DATETIME,
    [StmIni] DATETIME,
    [StmMdf] DATETIME,
    [TipPbc] INT,
    [TipTbjSnl] INT
);
