-- Start data of a site's Customer database: the single-row page settings (English, language id 6) and one
-- visible start page with its English text.
INSERT INTO tbl_Page_Settings (Layout, MenuType, MenuTypeWebshop, Language, Title, MailMasterPort) VALUES (1, 1, 1, '6', 'QuasaDex', 25);
INSERT INTO tbl_Page_Settings_Mobile (Layout, MenuType, MenuTypeWebshop) VALUES (1, 1, 1);
INSERT INTO tbl_Sites (ParentId, NodeLevel, NodePosition, TypeID, Hidden, PageProtect, IsMobile, Active, Blocked) VALUES (0, 1, 1, 1, false, 0, false, true, false);
INSERT INTO tbl_Sites_Text (Site, Language, Name, Description, Title) VALUES (1, 6, 'Home', '<p>Welcome to QuasaDex.</p>', 'Home');
