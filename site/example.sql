-- The example site's data: the domain localhost (English, with Spanish pages), its theme,
-- stylesheets, paths, pages and a forum path. Ids start at 50; the sequences go on from 100.
INSERT INTO "Enterprises" ("EnterpriseId") VALUES (50);
INSERT INTO "Users" ("UserId", "EnterpriseId", "Name", "Email", "Password") VALUES (50, 50, 'Webmaster', 'webmaster@localhost', 'example');
INSERT INTO "Domains" ("DomainId", "EnterpriseId", "UserId", "DefaultLanguageId", "DefaultCultureId", "Url", "Name", "Theme", "Title", "SubTitle")
VALUES (50, 50, 50, 'EN', 'ALL', 'localhost', 'Example', true, 'Example site', 'Pages served from the database');
INSERT INTO "Css" ("CssId", "EnterpriseId", "CssName", "CssVersion", "StyleSheet") VALUES
    (50, 50, 'Main', 1, 'body { font-family: sans-serif; margin: 2em; }'),
    (51, 50, 'United States', 1, E'h1 {\n\tcolor: navy;\n}\n');
INSERT INTO "Themes" VALUES (50, 50, 'Plain');
INSERT INTO "Themes.Languages" VALUES
    (50, 'EN', 'ALL', '<html><head><title>[Domain.Title]</title><link rel="stylesheet" href="/old.css" type="text/css" /></head><body><h1>[Domain.Title]</h1><h2>[Domain.SubTitle]</h2><!--GarmeRix:BodyStart--><!--GarmeRix:BodyEnd--><p>Example footer</p></body></html>'),
    (50, 'ES', 'ALL', '<html><head><title>[Domain.Title]</title></head><body><h1>[Domain.Title]</h1><h2>[Domain.SubTitle]</h2><!--GarmeRix:BodyStart--><!--GarmeRix:BodyEnd--><p>Pie de página</p></body></html>');
INSERT INTO "Paths" ("PathId", "DomainId", "ParentPathId", "Name", "ThemeId", "PathStr") VALUES
    (50, 50, NULL, 'Home', 50, '/'), (51, 50, 50, 'Documents', 50, '/docs/'), (52, 50, 50, 'Forum', 50, '/forum/');
INSERT INTO "Paths.Languages" VALUES
    (50, 'EN', 'ALL', 0, 'Home', '/', 50), (50, 'EN', 'en-US', 1, 'Home', '/', 51), (50, 'ES', 'ALL', 0, 'Inicio', '/', 50),
    (51, 'EN', 'ALL', 0, 'Documents', '/docs/', 50), (52, 'EN', 'ALL', 0, 'Forum', '/forum/', NULL);
INSERT INTO "Forums" ("ForumId", "DomainId", "Name") VALUES (50, 50, 'Example forum');
INSERT INTO "Forums.Paths" VALUES (50, 52);
INSERT INTO "Classifications" VALUES (50, 'General'), (51, 'Company');
INSERT INTO "Pages" ("PageId", "DomainId", "PathId", "ClassificationId", "FileName", "Theme", "OrderInt", "CreationDate") VALUES
    (50, 50, 50, 50, 'Default.html', true, 1, '2026-01-01'),
    (51, 50, 50, 50, 'news.html', true, 2, '2025-01-01'),
    (52, 50, 50, NULL, 'old.html', NULL, 3, '2025-01-01'),
    (53, 50, 50, 51, 'about.html', true, 4, '2026-02-01'),
    (54, 50, 50, NULL, 'mexico.html', true, 5, '2025-01-01'),
    (55, 50, 51, NULL, 'guide.html', true, 1, '2025-06-01'),
    (56, 50, 52, NULL, 'default.aspx', NULL, 1, '2025-06-01');
INSERT INTO "Pages.Languages" ("PageId", "LanguageId", "CultureId", "Name", "FileName", "Code", "RedirectTo", "RedirectLanguageId", "RedirectCultureId") VALUES
    (50, 'EN', 'ALL', 'Home', 'Default.html', '<h3>Welcome to the example site</h3>', NULL, NULL, NULL),
    (50, 'ES', 'ALL', 'Inicio', 'Default.html', '<h3>Bienvenido al sitio de ejemplo</h3>', NULL, NULL, NULL),
    (51, 'EN', 'ALL', 'News', 'news.html', '<h3>News</h3><!--<GarmeRix:Menu getPages="true" getPosts="false" maxitems="0" order="c" subitems="true" istyle="" istyleC="font-weight:bold" istyleD="" />--><!--GarmeRix:Ctrls:Menu:Items:Start--><!--GarmeRix:Ctrls:Menu:Items:End--><h3>Latest</h3><!--<GarmeRix:LastPages maxitems="2" order="w" subitems="false" />--><!--GarmeRix:Ctrls:LastPages:Items:Start--><!--GarmeRix:Ctrls:LastPages:Items:End-->', 'localhost/news.html', 'EN', 'ALL'),
    (52, 'EN', 'ALL', 'Old home', NULL, NULL, 'localhost/Default.html', 'EN', 'ALL'),
    (53, 'EN', 'ALL', 'About us', 'about.html', '<p>About the example</p>', 'localhost/about.html', 'EN', 'ALL'),
    (53, 'ES', 'ALL', 'Acerca de', 'acerca.html', '<p>Acerca del ejemplo</p>', 'localhost/acerca.html', 'ES', 'ALL'),
    (54, 'EN', 'ALL', 'Mexico', 'mexico.html', '<p>Mexico</p>', 'localhost/mexico.html', 'ES', 'MX'),
    (55, 'EN', 'ALL', 'Guide', 'guide.html', '<p>The guide</p>', NULL, NULL, NULL),
    (56, 'EN', 'ALL', 'Forum', 'default.aspx', '<%@ Page Inherits="GarmeRix.Libraries.Enterprises.Enterprise+Domain+Forum+Page" LinePragmas="false" %><html><head runat="server"><title>Example forum</title></head><body><form runat="server"></form></body></html>', NULL, NULL, NULL);
SELECT setval(pg_get_serial_sequence('"' || t || '"', c), 100) FROM (VALUES ('Enterprises', 'EnterpriseId'), ('Users', 'UserId'), ('Domains', 'DomainId'),
    ('Css', 'CssId'), ('Themes', 'ThemeId'), ('Paths', 'PathId'), ('Forums', 'ForumId'), ('Classifications', 'ClassificationId'), ('Pages', 'PageId')) s (t, c);
