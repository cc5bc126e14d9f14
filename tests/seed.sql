-- Rows the tests read: an enterprise with its owner, a domain with a subdomain and an unrelated
-- domain, a stylesheet, languages, a custom data type and the custom fields of a domain.
INSERT INTO "Enterprises" ("EnterpriseId") VALUES (1);
INSERT INTO "Users" ("UserId", "EnterpriseId", "Name", "Email", "Password", "Newsletters") VALUES (1, 1, 'Owner', 'owner@example.com', 'pass', false);
INSERT INTO "Domains" ("DomainId", "EnterpriseId", "UserId", "ParentDomainId", "DefaultLanguageId", "DefaultCultureId", "Url", "Name", "AllowSubDomains", "Theme", "Title")
VALUES (1, 1, 1, NULL, 'EN', 'US', 'example.com', 'Example', true, true, 'Example site'),
       (2, 1, 1, 1, 'ES', 'ES', 'blog.example.com', 'Blog', NULL, true, NULL),
       (3, 1, 1, NULL, 'EN', 'GB', 'example.org', 'Other', NULL, false, NULL);
INSERT INTO "Domains.Users" VALUES (1, 1, 1), (1, 2, NULL);
INSERT INTO "Css" ("CssId", "EnterpriseId", "CssName", "CssVersion", "StyleSheet") VALUES (1, 1, 'Main', 3, 'body { color: black; }');
INSERT INTO "Languages.Languages" VALUES ('EN', 'EN', 'English'), ('ES', 'EN', 'Spanish'), ('ES', 'ES', 'Español'), ('FR', NULL, NULL);
INSERT INTO "Enterprises.CustomDataTypes" VALUES (1, 1, 'Countries');
INSERT INTO "Enterprises.CustomDataTypes.Values" VALUES (1, 1, 'EN', 'ALL', 'Spain'), (1, 1, 'ES', 'ALL', 'España'), (2, 1, 'EN', 'ALL', 'France'),
    (2, 1, 'ES', 'ALL', 'Francia'), (2, 1, 'ES', 'MX', 'Francia de México');
INSERT INTO "Users.CustomFields" VALUES (1, 1, 'Country', true, 5, 1, 0, false), (2, 1, 'Nickname', false, 1, NULL, 32, false);
INSERT INTO "Users.CustomFields.Names.Languages" VALUES (1, 'EN', 'ALL', 'Country', 'Where you live'), (1, 'ES', 'ALL', 'País', NULL),
    (2, 'EN', 'ALL', 'Nickname', NULL), (2, 'ES', 'ALL', 'Apodo', 'Cómo te llaman');
INSERT INTO "Users.CustomFields.Values" VALUES (1, 1, NULL, 1), (2, 1, 'Sam', NULL);
SELECT setval(pg_get_serial_sequence('"' || t || '"', c), 100) FROM (VALUES ('Enterprises', 'EnterpriseId'), ('Users', 'UserId'), ('Domains', 'DomainId'),
    ('Css', 'CssId'), ('Enterprises.CustomDataTypes', 'CustomDataTypeId'), ('Users.CustomFields', 'CustomFieldId')) s (t, c);

-- The forum of example.com at /forum/: a moderator and a member, three categories (News below
-- General), threads in English and Spanish, posts with replies, and ratings.
INSERT INTO "Users" ("UserId", "EnterpriseId", "Name", "Email", "Password", "IP") VALUES (2, 1, 'Mod', 'mod@example.com', 'pass', '127.0.0.12'),
    (3, 1, 'Member', 'member@example.com', 'secret', '127.0.0.13');
INSERT INTO "Users.Profiles" ("UserId", "Location", "Signature") VALUES (1, 'Madrid', ''), (2, '', 'Your moderator'), (3, 'Lisbon', 'Cheers');
INSERT INTO "Users.CustomFields.Values" VALUES (1, 3, NULL, 2), (2, 3, 'Mem', NULL);
INSERT INTO "Paths" ("PathId", "DomainId", "Name", "PathStr") VALUES (1, 1, 'Forum', '/forum/');
INSERT INTO "Forums" VALUES (1, 1, 'Example forum', NULL, NULL, '/logo.png', 'All about examples', 'Example forum', 'The example''s forum', 'example, forum');
INSERT INTO "Forums.Languages" VALUES (1, 'EN', 'ALL', '/logo-en.png', 'The English forum', 'English forum', 'It''s the forum', 'forum, english'),
    (1, 'ES', 'ALL', '/logo-es.png', 'El foro en español', 'Foro', 'El foro de ejemplo', 'foro');
INSERT INTO "Forums.Paths" VALUES (1, 1);
INSERT INTO "Forums.Users" VALUES (1, 2, 3), (1, 3, 4);
INSERT INTO "Forums.Categories" ("CategoryId", "ForumId", "ParentCategoryId", "Name", "Description", "OrderInt", "MetaTitle", "MetaDescription", "MetaKeywords",
    "AllowAnonymousPosts", "AllowAnonymousThreads", "UseVirtualUrls")
VALUES (1, 1, NULL, 'General', 'General talk', 1, 'General', 'Talk about anything', 'general', true, false, true),
       (2, 1, 1, 'News', 'News of the site', 1, 'News', 'News', 'news', false, false, false),
       (3, 1, NULL, 'Help', NULL, 2, 'Help', 'Help', 'help', true, true, false);
INSERT INTO "Forums.Categories.Languages" ("CategoryId", "LanguageId", "CultureId", "NameTranslated", "DescriptionTranslated", "OrderInt", "MetaTitle", "MetaDescription", "MetaKeywords")
VALUES (1, 'EN', 'ALL', 'General', 'General talk', 1, 'General EN', 'Talk about anything, it''s free', 'general, talk'),
       (1, 'ES', 'ALL', 'General', 'Charla general', 2, NULL, NULL, NULL),
       (2, 'EN', 'ALL', 'News', 'Latest news', 1, NULL, NULL, NULL),
       (3, 'EN', 'ALL', 'Help', 'Ask for help', 1, NULL, NULL, NULL),
       (3, 'ES', 'MX', 'Ayuda', 'Pide ayuda', 2, NULL, NULL, NULL);
INSERT INTO "Forums.Categories.Moderators" VALUES (1, 2, NULL), (1, 1, NULL), (1, 3, 'ES');
INSERT INTO "Forums.Categories.WriteUserTypes" VALUES (1, 1, NULL), (1, 4, NULL), (1, 3, 'ES');
INSERT INTO "Forums.Threads" ("ThreadId", "CategoryId", "CreatorId", "Views", "DateCreated") VALUES
    (1, 1, 3, 10, '2026-01-01'), (2, 1, NULL, 5, '2026-02-01'), (3, 3, 2, 1, '2026-03-01');
INSERT INTO "Forums.Threads.Languages" VALUES (1, 'EN', 'ALL', 'Welcome thread', 'welcome, it''s hello', 7, '2026-01-01'),
    (1, 'ES', 'ALL', 'Hilo de bienvenida', 'bienvenida', 3, '2026-01-02'), (2, 'EN', 'ALL', 'Second thread', '', 5, '2026-02-01'),
    (3, 'ES', 'MX', '¿Cómo empiezo?', 'ayuda', 1, '2026-03-01');
INSERT INTO "Forums.Posts" ("PostId", "ThreadId", "LanguageId", "CultureId", "CreatorId", "Post", "DateCreated", "DateLastUpdate", "IP", "PostIdToReply") VALUES
    (1, 1, 'EN', 'ALL', 3, 'Hello everyone', '2026-01-01 10:00', '2026-01-01 10:00', '127.0.0.11', NULL),
    (2, 1, 'EN', 'ALL', 2, 'Welcome!', '2026-01-01 11:00', '2026-01-01 11:00', NULL, 1),
    (3, 1, 'EN', 'ALL', NULL, 'Hi from a guest', '2026-01-01 12:00', '2026-01-01 12:00', '127.0.0.14', 1),
    (4, 1, 'ES', 'ALL', 3, 'Hola a todos', '2026-01-02 10:00', '2026-01-02 10:00', NULL, NULL),
    (5, 2, 'EN', 'ALL', NULL, 'Second', '2026-02-01 10:00', '2026-02-01 10:00', NULL, NULL),
    (6, 3, 'ES', 'MX', 2, 'Empieza aquí', '2026-03-01 10:00', '2026-03-01 10:00', NULL, NULL);
INSERT INTO "Forums.Threads.Ratings" VALUES (1, 4, '127.0.0.21', NULL, '2026-01-05'), (1, 3, '127.0.0.22', 3, '2026-01-06');
SELECT setval(pg_get_serial_sequence('"' || t || '"', c), 100) FROM (VALUES ('Paths', 'PathId'), ('Forums', 'ForumId'), ('Forums.Categories', 'CategoryId'),
    ('Forums.Threads', 'ThreadId'), ('Forums.Posts', 'PostId')) s (t, c);
