-- Sample data; README.md lists the accounts, their passwords and Google keys.
INSERT INTO SystemSettings VALUES ('2', 5, TRUE, TRUE, 'Sign In', 'Sign in with Google Authenticator', '', FALSE, FALSE);

-- CORP is the Samba domain controller that start.sh runs on this machine; LAB has no LDAP path.
INSERT INTO ADDomains VALUES ('CORP', 'DC=corp,DC=local', '127.0.0.1', TRUE, TRUE);
INSERT INTO ADDomains VALUES ('LAB', '', 'lab.local', TRUE, FALSE);

INSERT INTO UserAccounts (UserID, UserPrincipalName, PasswordSalt, PasswordHash, GoogleTFSecretKey, ResetPasswordFirstLogon) VALUES
    ('corp\\jdoe', 'jdoe@corp.local', NULL, NULL, 'CHB3K4G34EDZKAPZ', FALSE),
    ('corp\\jsmith', 'jsmith@corp.local', NULL, NULL, 'WQLZ3ZUXTFRMEUES', FALSE),
    ('lab\\mlee', 'mlee@lab.local', NULL, NULL, 'MZXW6YTBOI2DGNBV', FALSE),
    ('alice', NULL, 'XxofiuuVfg/dYa4cVAzXNA==', '4E/mmrUg4aqCvvU1rPsoB/Ws4d90BbkJ1/+NZI8Hvk4=', 'IOUVZZVHPUAB3ISO', FALSE),
    ('bob', NULL, '9Oww/138oxqGIcjICHV28w==', 'koGUJaWal+Folgn+4T7TL7SDESYsI0l92dXMYJ03hlE=', NULL, FALSE),
    ('carol', NULL, '7fMx/a4CZ06P14HmeWBzsw==', 'uhEj7BgUHi6aMlUjp6R8d55xcp8t3OodLIhPTMX0/PY=', 'UJBRPPXMBL73Q3OY', TRUE);
