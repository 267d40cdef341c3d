-- Stand-in for the Wall's database script (output\db.sql in the vendor's OutputMessengerWall.zip): the one table
-- the plug-in's own SQL (DownloadModule.ExecuteSQL) updates.
CREATE TABLE IF NOT EXISTS ot_entity_accounts (entity_id INT PRIMARY KEY, domain_url VARCHAR(255));
INSERT IGNORE INTO ot_entity_accounts (entity_id, domain_url) VALUES (1, '');
