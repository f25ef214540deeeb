-- Database avvisi: the releases that AutoUpdate publishes and installs, and the two procedures it calls.

CREATE TABLE Release (
    id           int IDENTITY(1,1) PRIMARY KEY,
    app          nvarchar(50)  NOT NULL,
    release      nvarchar(50)  NOT NULL,
    DataRilascio datetime      NULL,
    destinatario nvarchar(50)  NOT NULL,
    NomeFile     nvarchar(260) NOT NULL,
    RelSetup     nvarchar(50)  NULL
);
GO

-- The newest release of @app for @impresa or for everybody ('ALL'); a row of NULLs when there is none.
CREATE PROCEDURE ver @app nvarchar(50), @impresa nvarchar(50)
AS
    SELECT r.release, r.relSetup, r.Nomefile
    FROM (SELECT 1 AS uno) AS u
    LEFT JOIN (SELECT TOP 1 release, RelSetup AS relSetup, NomeFile AS Nomefile
               FROM Release
               WHERE app = @app AND destinatario IN (@impresa, 'ALL')
               ORDER BY id DESC) AS r ON 1 = 1;
GO

-- Records a release and gives its new id.
CREATE PROCEDURE SPApp0InsReleaseAvvisi @app nvarchar(50), @release nvarchar(50), @DataRilascio datetime,
    @destinatario nvarchar(50), @NomeFile nvarchar(260), @RelSetup nvarchar(50)
AS
    INSERT INTO Release (app, release, DataRilascio, destinatario, NomeFile, RelSetup)
    VALUES (@app, @release, @DataRilascio, @destinatario, @NomeFile, @RelSetup);
    SELECT CAST(SCOPE_IDENTITY() AS int) AS id;
GO
