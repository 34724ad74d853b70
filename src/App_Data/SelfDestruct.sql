CREATE TABLE SystemSettings (
    BackgroundImage TEXT,
    CSSFile TEXT,
    FIPSMode TEXT,
    FailedLoginAttempts INTEGER
);

CREATE TABLE SelfDestruct (
    SelfDestructID INTEGER PRIMARY KEY AUTOINCREMENT,
    UriID TEXT,
    EncryptedMessage BLOB,
    Passphrase BLOB,
    ExpiresAt TEXT,
    FromUserID TEXT,
    FromFirstName TEXT,
    FromSurname TEXT,
    ToEmailAddress TEXT,
    PasswordID TEXT,
    PasswordListID TEXT,
    Reason TEXT,
    FromEmailAddress TEXT,
    NoViews INTEGER,
    SentAt TEXT,
    BuildNo TEXT
);

CREATE TABLE Auditing (
    AuditDate DATETIME,
    UserID TEXT,
    FirstName TEXT,
    Surname TEXT,
    Activity TEXT,
    Description TEXT,
    IPAddress TEXT,
    PasswordListID INTEGER,
    PasswordID INTEGER,
    Platform INTEGER
);

CREATE TABLE QueuedEmail (
    Category TEXT,
    ToEmailAddress TEXT,
    ToFirstName TEXT,
    PasswordList TEXT,
    PasswordTitle TEXT,
    PermissionType TEXT,
    AccessExpiresAt DATETIME,
    AccessExpiresOnPasswordChange TEXT,
    AdditionalBodyText TEXT,
    FromFirstName TEXT,
    FromSurname TEXT,
    EmailDate DATETIME,
    PasswordListID TEXT,
    PasswordID TEXT,
    ToUserID TEXT
);

INSERT INTO SystemSettings (BackgroundImage, CSSFile, FIPSMode, FailedLoginAttempts) VALUES ('Blank.png', 'Site.css', 'False', 3);
