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
