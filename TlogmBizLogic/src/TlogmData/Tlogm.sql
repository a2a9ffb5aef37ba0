-- Schema of the Tlogm database (MariaDB), with the types the comments of the record classes name.
CREATE TABLE IF NOT EXISTS Users (
  UserId CHAR(36) NOT NULL PRIMARY KEY,
  UserName NVARCHAR(256) NOT NULL UNIQUE,
  LoweredUserName NVARCHAR(256),
  MobileAlias NVARCHAR(16),
  Surname NVARCHAR(128),
  Name NVARCHAR(128),
  IsAnonymous BOOLEAN,
  LastActivityDate DATETIME
);

CREATE TABLE IF NOT EXISTS Memberships (
  ApplicationId CHAR(36),
  UserId CHAR(36) NOT NULL PRIMARY KEY,
  Password NVARCHAR(128),
  PasswordFormat INT,
  PasswordSalt NVARCHAR(128),
  Administrator BOOLEAN,
  MobilePIN NVARCHAR(16),
  Email NVARCHAR(256),
  LoweredEmail NVARCHAR(256),
  PasswordQuestion NVARCHAR(256),
  PasswordAnswer NVARCHAR(128),
  IsApproved BOOLEAN,
  IsLockedOut BOOLEAN,
  CreateDate DATETIME,
  LastLoginDate DATETIME,
  LastPasswordChangedDate DATETIME,
  LastLockoutDate DATETIME,
  FailedPasswordAttemptCount INT,
  FailedPasswordAttemptWindowStart DATETIME,
  FailedPasswordAnswerAttemptCount INT,
  FailedPasswordAnswerAttemptWindowStart DATETIME,
  Comment TEXT
);

CREATE TABLE IF NOT EXISTS CryptKeys (
  Id INT AUTO_INCREMENT PRIMARY KEY,
  CryptKey NVARCHAR(128) NOT NULL
);

-- The key and a first administrator: user "admin", password "admin" (encrypted with that key).
INSERT IGNORE INTO CryptKeys (Id, CryptKey) VALUES (1, 'Tl0gM#26');
INSERT IGNORE INTO Users (UserId, UserName, LoweredUserName, IsAnonymous) VALUES ('00000000-0000-0000-0000-000000000001', 'admin', 'admin', FALSE);
INSERT IGNORE INTO Memberships (UserId, Password, PasswordFormat, Administrator, IsApproved, IsLockedOut, FailedPasswordAttemptCount, FailedPasswordAnswerAttemptCount)
  VALUES ('00000000-0000-0000-0000-000000000001', 'g5RBMW3DaUI=', 1, TRUE, TRUE, FALSE, 0, 0);
