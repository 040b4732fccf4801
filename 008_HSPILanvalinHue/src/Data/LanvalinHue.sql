-- Tables LanvalinHue reads but does not create itself; the other tables are made by InitDatabase.
CREATE TABLE IF NOT EXISTS LanvalinHueSettings (Name VARCHAR(30), Value VARCHAR(50), PRIMARY KEY(Name ASC));
INSERT OR IGNORE INTO LanvalinHueSettings VALUES ('Version', '4');
CREATE TABLE IF NOT EXISTS Scenes (Name VARCHAR(30), ActionObject BLOB, PRIMARY KEY(Name ASC));
CREATE TABLE IF NOT EXISTS Animation (Name VARCHAR(30), AnimationObject BLOB, PRIMARY KEY(Name ASC));
