-- The site's database; the start creates App_Data/site.db from this file when it is missing.
CREATE TABLE SystemSettings (
    BuildNo TEXT, PageTitle TEXT, DialogTitle TEXT, DialogLogoFileName TEXT,
    AuthenticateUsingOption TEXT, BruteForceAttempts INTEGER, DuoUsernameReadOnly TEXT, MaintenanceMode TEXT,
    DuoIntegrationKey TEXT, DuoSecretKey TEXT, DuoAPIHostName TEXT);

CREATE TABLE UserAccounts (UserID TEXT PRIMARY KEY, DuoUserName TEXT, EmailAddress TEXT, LastLoginDate TEXT);

CREATE TABLE Auditing (
    AuditID INTEGER PRIMARY KEY, AuditDate TEXT, UserID TEXT, IPAddress TEXT,
    Activity TEXT, Description TEXT, RecordID INTEGER, ListID INTEGER);

INSERT INTO SystemSettings VALUES ('8000', 'Secure Login', 'Second Factor Login', 'dialog_logo.png', '14', 3, 'True', 'False',
    'DIWJ8X6AEYOR5OMC6TQ1', 'Zh5eGmUq9zpfQnyUIu5OL9iWoMMv5ecBW7Rlyk3F', 'api.localhost');

INSERT INTO UserAccounts (UserID, DuoUserName, EmailAddress) VALUES
    ('alice', 'alice', 'alice@localhost'),
    ('bob', 'bob', ''),
    ('carol', 'carol', 'carol@localhost');
