-- The tables the sign-in pages read, for MariaDB started with --sql-mode=MSSQL.
CREATE TABLE SystemSettings (
    AuthenticateUsingOption VARCHAR(2) NOT NULL,
    BruteForceAttempts INT NOT NULL,
    ShowDomainsLoginScreens BOOLEAN NOT NULL,
    AutoPopManualUserID BOOLEAN NOT NULL,
    PageTitle VARCHAR(100) NOT NULL,
    DialogTitle VARCHAR(100) NOT NULL,
    DialogLogoFileName VARCHAR(100) NOT NULL,
    DisableFormsPasswordResets BOOLEAN NOT NULL,
    MaintenanceMode BOOLEAN NOT NULL
);

CREATE TABLE ADDomains (
    ADDomainNetBIOS VARCHAR(15) NOT NULL,
    ADDomainLDAP VARCHAR(255) NOT NULL,
    FQDN VARCHAR(255) NOT NULL,
    LDAP BOOLEAN NOT NULL,
    DefaultDomain BOOLEAN NOT NULL
);

-- Local accounts have a PBKDF2 (SHA-1, 10000 rounds, 32 bytes) hash of their password, in Base64
-- like its salt; Active Directory accounts ("domain\name") have none.
CREATE TABLE UserAccounts (
    UserID VARCHAR(100) NOT NULL PRIMARY KEY,
    UserPrincipalName VARCHAR(255),
    PasswordSalt VARCHAR(44),
    PasswordHash VARCHAR(44),
    GoogleTFSecretKey VARCHAR(64),
    SeparatePassword VARCHAR(255),
    ScramblePadPin VARCHAR(50),
    MobileAccessPin VARCHAR(50),
    APIKey VARCHAR(100),
    RemoteSessionAPIKey VARCHAR(100),
    OTPSecretKey VARCHAR(64),
    FormsPassReset DATE,
    ResetPasswordFirstLogon BOOLEAN NOT NULL DEFAULT FALSE,
    LastLoginDate DATETIME
);

CREATE TABLE Auditing (
    AuditID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ActivityType VARCHAR(100) NOT NULL,
    Description VARCHAR(1000) NOT NULL,
    PasswordListID INT NOT NULL,
    PasswordID INT NOT NULL,
    AuditDate DATETIME NOT NULL
);
