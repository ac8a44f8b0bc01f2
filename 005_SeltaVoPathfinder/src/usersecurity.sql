-- Seed of usersecurity.db3: the access rights of each SAP user.
CREATE TABLE Users (shortId INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT UNIQUE, isAdmin TEXT, securityPaths TEXT, lastupdate TEXT);
