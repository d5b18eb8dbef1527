-- First rows of a fresh TALVITRAData
INSERT INTO SiteSettings (SiteName, SMTPServer, SMTPPort, Modem_PhoneNum, MaxNodes)
VALUES ('TALVITRA', '127.0.0.1', 2525, ';TALVITRA/WTR', 1000);
INSERT INTO AlarmProfiles (AlarmProfileID, Name, AlarmEnabled, ExcursionLimit, InletMinGoodTemp, InletMaxOSTemp, OutletMaxLeakingTemp, OutletMaxGoodTemp, OutletMaxOSTemp)
VALUES (1, 'Default Profile', false, 1, 0, 0, 0, 0, 0);
INSERT INTO Categories VALUES (1, 'Application'), (2, 'Type'), (3, 'Manufacturer'), (4, 'Size'), (5, 'PressureUnit'), (6, 'SizeUnit');
INSERT INTO CategoryData (TypeID, Data) VALUES (1, 'Unknown'), (2, 'Unknown'), (3, 'Unknown');
