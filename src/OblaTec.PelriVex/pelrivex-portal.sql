-- The first rows of a new portal: its item and portal info (no licence stored), the business
-- objects of the client entry files and of the plug-ins, and the administrator with no password yet.
-- Takes @portal_guid, set by the caller before this file is read.

INSERT INTO tbw2Items (Item_Guid) VALUES (@portal_guid);
INSERT INTO tbw2PortalInfo (PortalInfo_ID, PortalInfo_BOVersion, PortalInfo_CacheVersion)
  SELECT Item_ID, 0, 0 FROM tbw2Items WHERE Item_Guid = @portal_guid;

INSERT INTO tbw2Items (Item_Guid) VALUES ('a7c63bd7-ce6a-40c9-825c-220ea34903b1');
INSERT INTO tbw2Items (Item_Guid) VALUES ('fdd6c153-1360-46b2-b4cf-6d31648c4f6c');

INSERT INTO tbw2Items (Item_Guid) VALUES (UUID());
INSERT INTO tbw2Users (User_ID, User_Code, User_Active, User_PasswordHash, User_PasswordDate)
  VALUES (LAST_INSERT_ID(), 'administrator', 1, '', NOW());
