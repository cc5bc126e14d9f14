-- One function per stored procedure that the code calls, named as the procedure and returning
-- the columns its callers read. Parameters are named as the callers' @names.

-- Users (003 User.vb, User.Types.vb)
CREATE FUNCTION "Users.SelectByEmailAndPassword"("Email" text, "Password" text) RETURNS SETOF "Users"
LANGUAGE sql AS $$ SELECT * FROM "Users" WHERE "Email" = $1 AND "Password" = $2 $$;

CREATE FUNCTION "Users.Select"("UserId" integer) RETURNS SETOF "Users"
LANGUAGE sql AS $$ SELECT * FROM "Users" WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.Insert"("Name" text, "Email" text, "Password" text, "Newsletters" boolean, "IP" text, "AffiliedOfEnterpriseId" integer DEFAULT NULL)
RETURNS TABLE ("UserId" integer, "EnterpriseId" integer)
LANGUAGE sql AS $$
    WITH "New" AS (INSERT INTO "Enterprises" ("AffiliedOfEnterpriseId") VALUES ($6) RETURNING "EnterpriseId")
    INSERT INTO "Users" ("EnterpriseId", "Name", "Email", "Password", "Newsletters", "IP")
    SELECT "EnterpriseId", $1, $2, $3, $4, $5 FROM "New"
    RETURNING "UserId", "EnterpriseId"
$$;

CREATE FUNCTION "Users.Update"("UserId" integer, "Name" text, "Email" text, "Password" text, "Newsletters" boolean) RETURNS void
LANGUAGE sql AS $$ UPDATE "Users" SET "Name" = $2, "Email" = $3, "Password" = $4, "Newsletters" = $5 WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.UpdateLogin"("UserId" integer, "LastLogonIp" text) RETURNS void
LANGUAGE sql AS $$ UPDATE "Users" SET "LastLogonIp" = $2, "LastLogonDate" = localtimestamp WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.Types.Select"() RETURNS SETOF "Users.Types"
LANGUAGE sql AS $$ SELECT * FROM "Users.Types" ORDER BY "UserTypeId" $$;

CREATE FUNCTION "Domains.Users.Select"("UserId" integer) RETURNS SETOF "Domains.Users"
LANGUAGE sql AS $$ SELECT * FROM "Domains.Users" WHERE "UserId" = $1 ORDER BY "DomainId" $$;

-- Domains (002 Enterprise.vb)
CREATE FUNCTION "Domains.GetByDomainStr"("DomainStr" text) RETURNS SETOF "Domains"
LANGUAGE sql AS $$ SELECT * FROM "Domains" WHERE "Url" = $1 $$;

CREATE FUNCTION "Domains.Insert"("UserId" integer, "EnterpriseId" integer, "DefaultLanguageId" text, "DefaultCultureId" text, "Url" text,
    "DomainsGroupId" integer DEFAULT NULL, "ParentDomainId" integer DEFAULT NULL, "ParentDomainsGroupId" integer DEFAULT NULL,
    "SubDomainId" integer DEFAULT NULL, "AffiliedOfDomainId" integer DEFAULT NULL,
    "AllowSubDomains" boolean DEFAULT false, "AllowAffiliedSubDomains" boolean DEFAULT false, "ClassificationId" integer DEFAULT 0,
    "LanguageRedirectEnabled" boolean DEFAULT false, "PathLanguageRedirectEnabled" boolean DEFAULT false,
    "PublicAccess" integer DEFAULT 1, "PublicComments" integer DEFAULT 0, "Theme" boolean DEFAULT true,
    "Title" text DEFAULT NULL, "SubTitle" text DEFAULT NULL, "AddDefaultPage" boolean DEFAULT true)
RETURNS TABLE ("EnterpriseId" integer, "DomainId" integer, "DomainsGroupId" integer, "ParentDomainId" integer, "ParentDomainsGroupId" integer)
LANGUAGE sql AS $$
    INSERT INTO "Domains" ("UserId", "EnterpriseId", "DefaultLanguageId", "DefaultCultureId", "Url", "DomainsGroupId", "ParentDomainId",
        "ParentDomainsGroupId", "SubDomainId", "AffiliedOfDomainId", "AllowSubDomains", "AllowAffiliedSubDomains", "ClassificationId",
        "LanguageRedirectEnabled", "PathLanguageRedirectEnabled", "PublicAccess", "PublicComments", "Theme", "Title", "SubTitle")
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20)
    RETURNING "EnterpriseId", "DomainId", "DomainsGroupId", "ParentDomainId", "ParentDomainsGroupId"
$$;

CREATE FUNCTION "Domains.GetDomainIdByUrl"("Url" text) RETURNS TABLE ("DomainId" integer)
LANGUAGE sql AS $$ SELECT d."DomainId" FROM "Domains" d WHERE d."Url" = $1 $$;

-- The domain, every domain above it through ParentDomainId and every domain below it. An id
-- that is NULL comes back as 0, as the domain's own loader leaves it.
CREATE FUNCTION "Domains.SelectHierarchyUpAndDown"("DomainId" integer)
RETURNS TABLE ("EnterpriseId" integer, "DomainId" integer, "DomainsGroupId" integer, "ParentDomainId" integer, "ParentDomainsGroupId" integer,
    "SubDomainId" integer, "AffiliedOfDomainId" integer, "AllowSubDomains" boolean, "AllowAffiliedSubDomains" boolean, "DefaultLanguageId" text,
    "DefaultCultureId" text, "Url" text, "Name" text, "LanguageRedirectEnabled" boolean, "PathLanguageRedirectEnabled" boolean, "Theme" boolean,
    "Title" text, "SubTitle" text)
LANGUAGE sql AS $$
    WITH RECURSIVE "Up" AS (
        SELECT d.* FROM "Domains" d WHERE d."DomainId" = $1
        UNION SELECT p.* FROM "Domains" p JOIN "Up" u ON p."DomainId" = u."ParentDomainId"
    ), "Down" AS (
        SELECT d.* FROM "Domains" d WHERE d."ParentDomainId" = $1
        UNION SELECT c.* FROM "Domains" c JOIN "Down" w ON c."ParentDomainId" = w."DomainId"
    )
    SELECT h."EnterpriseId", h."DomainId", coalesce(h."DomainsGroupId", 0), coalesce(h."ParentDomainId", 0), coalesce(h."ParentDomainsGroupId", 0),
        coalesce(h."SubDomainId", 0), coalesce(h."AffiliedOfDomainId", 0), h."AllowSubDomains", h."AllowAffiliedSubDomains", h."DefaultLanguageId",
        h."DefaultCultureId", h."Url", h."Name", h."LanguageRedirectEnabled", h."PathLanguageRedirectEnabled", h."Theme", h."Title", h."SubTitle"
    FROM (SELECT * FROM "Up" UNION SELECT * FROM "Down") h ORDER BY h."DomainId"
$$;

CREATE FUNCTION "Domains.Delete"("DomainId" integer, "EnterpriseId" integer, "UserId" integer) RETURNS TABLE ("HasDomainsGroup" boolean)
LANGUAGE sql AS $$
    DELETE FROM "Domains.Users" du USING "Domains" d
    WHERE du."DomainId" = d."DomainId" AND d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3;
    DELETE FROM "Domains" d WHERE d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3
    RETURNING d."DomainsGroupId" IS NOT NULL
$$;

-- Custom data (002 Enterprise.vb, Enterprise.2.vb, Enterprise.8.vb). A language or culture left
-- out selects every one.
CREATE FUNCTION "Users.CustomFields.Names.Languages.Select"("DomainId" integer, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS TABLE ("Name" text, "IsMandatory" boolean, "NameTranslated" text, "CustomFieldId" integer, "DataTypeId" integer, "DataType" text,
    "CustomDataTypeId" integer, "CustomDataType" text, "Lenght" integer, "Description" text, "DefaultBitValue" boolean)
LANGUAGE sql AS $$
    SELECT f."Name", f."IsMandatory", n."NameTranslated", f."CustomFieldId", f."DataTypeId", t."DataType",
        coalesce(f."CustomDataTypeId", 0), coalesce(c."CustomDataTypeName", ''), f."Lenght", coalesce(n."Description", ''), f."DefaultBitValue"
    FROM "Users.CustomFields" f
    JOIN "Users.CustomFields.Names.Languages" n ON n."CustomFieldId" = f."CustomFieldId"
    JOIN "DataTypes" t ON t."DataTypeId" = f."DataTypeId"
    LEFT JOIN "Enterprises.CustomDataTypes" c ON c."CustomDataTypeId" = f."CustomDataTypeId"
    WHERE f."DomainId" = $1 AND ($2 IS NULL OR n."LanguageId" = $2) AND ($3 IS NULL OR n."CultureId" = $3)
    ORDER BY f."CustomFieldId", n."LanguageId", n."CultureId"
$$;

CREATE FUNCTION "Users.CustomFields.Names.Values.Select"("DomainId" integer, "UserId" integer, "LanguageId" text, "CultureId" text)
RETURNS TABLE ("Name" text, "IsMandatory" boolean, "NameTranslated" text, "CustomFieldId" integer, "DataTypeId" integer, "DataType" text,
    "CustomDataTypeId" integer, "CustomDataType" text, "Lenght" integer, "Description" text, "DefaultBitValue" boolean,
    "Value" text, "CustomValueId" integer, "CustomValue" text, "CustomValueTranslated" text)
LANGUAGE sql AS $$
    SELECT l."Name", l."IsMandatory", l."NameTranslated", l."CustomFieldId", l."DataTypeId", l."DataType", l."CustomDataTypeId", l."CustomDataType",
        l."Lenght", l."Description", l."DefaultBitValue", coalesce(v."Value", ''), coalesce(v."CustomValueId", 0),
        coalesce((SELECT cv."Value" FROM "Enterprises.CustomDataTypes.Values" cv WHERE cv."CustomDataTypeId" = l."CustomDataTypeId"
            AND cv."ValueId" = v."CustomValueId" ORDER BY cv."CultureId" = 'ALL' DESC, cv."LanguageId" LIMIT 1), ''),
        coalesce((SELECT cv."Value" FROM "Enterprises.CustomDataTypes.Values" cv WHERE cv."CustomDataTypeId" = l."CustomDataTypeId"
            AND cv."ValueId" = v."CustomValueId" AND cv."LanguageId" = $3 ORDER BY cv."CultureId" = $4 DESC LIMIT 1), '')
    FROM "Users.CustomFields.Names.Languages.Select"($1, $3, $4) l
    LEFT JOIN "Users.CustomFields.Values" v ON v."CustomFieldId" = l."CustomFieldId" AND v."UserId" = $2
$$;

CREATE FUNCTION "Enterprises.CustomDataTypes.Values.Select"("CustomDataTypeId" integer, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS TABLE ("ValueId" integer, "Value" text, "CustomDataTypeName" text)
LANGUAGE sql AS $$
    SELECT v."ValueId", v."Value", c."CustomDataTypeName"
    FROM "Enterprises.CustomDataTypes.Values" v JOIN "Enterprises.CustomDataTypes" c ON c."CustomDataTypeId" = v."CustomDataTypeId"
    WHERE v."CustomDataTypeId" = $1 AND ($2 IS NULL OR v."LanguageId" = $2) AND ($3 IS NULL OR v."CultureId" = $3)
    ORDER BY v."ValueId", v."LanguageId", v."CultureId"
$$;

CREATE FUNCTION "Languages.Languages.Select"() RETURNS SETOF "Languages.Languages"
LANGUAGE sql AS $$ SELECT * FROM "Languages.Languages" ORDER BY "LanguageId", "LanguageIdAsTranslatedTo" $$;

-- Stylesheets (002 Enterprise.vb)
CREATE FUNCTION "Css.Select"("CssId" integer) RETURNS SETOF "Css"
LANGUAGE sql AS $$ SELECT * FROM "Css" WHERE "CssId" = $1 $$;

-- Site (002 Domain.vb, Enterprise.8.vb; 004 VirtualProvider.vb). Languages are compared in
-- upper case and cultures in lower case, so "EN" and "en-us" find "en-US"; a culture of ALL
-- stands in for any other.
CREATE TYPE "Pages.Languages.SelectByStrs.Row" AS ("PageId" integer, "PathId" integer, "DomainId" integer, "LanguageId" text, "CultureId" text,
    "Name" text, "FileName" text, "Code" text, "RedirectTo" text, "RedirectLanguageId" text, "RedirectCultureId" text, "Theme" boolean,
    "Cached" integer, "Cache" integer, "CacheWithIncludeFiles" integer, "CacheMode" integer);

-- The language version of the page that answers to the file name in the domain's path: the one
-- in the language asked, else in the domain's default language, and of the culture asked before
-- ALL.
CREATE FUNCTION "Pages.Languages.SelectByStrs"("DomainStr" text, "PathStr" text, "PageFileName" text, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Pages.Languages.SelectByStrs.Row"
LANGUAGE sql AS $$
    SELECT p."PageId", p."PathId", p."DomainId", l."LanguageId", l."CultureId", l."Name", l."FileName", coalesce(l."Code", ''), l."RedirectTo",
        l."RedirectLanguageId", l."RedirectCultureId", p."Theme", p."Cached", p."Cache", p."CacheWithIncludeFiles", p."CacheMode"
    FROM "Domains" d
    JOIN "Paths" pa ON pa."DomainId" = d."DomainId" AND pa."PathStr" = $2
    JOIN "Pages" p ON p."PathId" = pa."PathId"
    JOIN "Pages.Languages" l ON l."PageId" = p."PageId"
    WHERE d."Url" = $1 AND (lower(p."FileName") = lower($3)
        OR EXISTS (SELECT FROM "Pages.Languages" o WHERE o."PageId" = p."PageId" AND lower(o."FileName") = lower($3)))
        AND (l."LanguageId" = upper($4) OR l."LanguageId" = d."DefaultLanguageId")
        AND (lower(l."CultureId") = lower($5) OR l."CultureId" = 'ALL')
    ORDER BY l."LanguageId" = upper($4) DESC, l."CultureId" = 'ALL'
    LIMIT 1
$$;

CREATE FUNCTION "Paths.Languages.SelectCss"("DomainId" integer, "PathId" integer, "LanguageId" text, "CultureId" text)
RETURNS TABLE ("CssId" integer)
LANGUAGE sql AS $$
    SELECT coalesce(v."CssId", 0) FROM "Paths.Languages.View" v
    WHERE v."DomainId" = $1 AND v."PathId" = $2 AND v."LanguageId" = upper($3) AND (lower(v."CultureId") = lower($4) OR v."CultureId" = 'ALL')
    ORDER BY v."CultureOrder", v."CultureId"
$$;

CREATE TYPE "Paths.SelectThemeLanguage.Row" AS ("LanguageId" text, "CultureId" text, "Code" text, "Title" text, "SubTitle" text);

-- The theme of the path in the language asked, else in the domain's default language.
CREATE FUNCTION "Paths.SelectThemeLanguage"("DomainId" integer, "PathId" integer, "LanguageId" text, "CultureId" text)
RETURNS SETOF "Paths.SelectThemeLanguage.Row"
LANGUAGE sql AS $$
    SELECT t."LanguageId", t."CultureId", t."Code", d."Title", d."SubTitle"
    FROM "Paths" p JOIN "Domains" d ON d."DomainId" = p."DomainId" JOIN "Themes.Languages" t ON t."ThemeId" = p."ThemeId"
    WHERE p."DomainId" = $1 AND p."PathId" = $2 AND (t."LanguageId" = upper($3) OR t."LanguageId" = d."DefaultLanguageId")
        AND (lower(t."CultureId") = lower($4) OR t."CultureId" = 'ALL')
    ORDER BY t."LanguageId" = upper($3) DESC, t."CultureId" = 'ALL'
    LIMIT 1
$$;

-- The pages of the path, or of the path and the paths below it, that have a file in the
-- language asked (culture asked before ALL), with their link and classification.
CREATE FUNCTION "Pages.ForPath"("DomainId" integer, "PathId" integer, "LanguageId" text, "CultureId" text, "SubItems" boolean)
RETURNS TABLE ("Link" text, "Name" text, "Classification" text, "Code" text, "OrderInt" integer, "CreationDate" timestamp)
LANGUAGE sql AS $$
    WITH RECURSIVE "Below" AS (
        SELECT pa."PathId" FROM "Paths" pa WHERE pa."PathId" = $2 AND pa."DomainId" = $1
        UNION SELECT c."PathId" FROM "Paths" c JOIN "Below" b ON c."ParentPathId" = b."PathId" WHERE $5
    )
    SELECT DISTINCT ON (p."PageId") d."Url" || pa."PathStr" || l."FileName", l."Name", c."Classification", coalesce(l."Code", ''), p."OrderInt", p."CreationDate"
    FROM "Pages" p
    JOIN "Below" b ON b."PathId" = p."PathId"
    JOIN "Paths" pa ON pa."PathId" = p."PathId"
    JOIN "Domains" d ON d."DomainId" = p."DomainId"
    JOIN "Pages.Languages" l ON l."PageId" = p."PageId" AND l."LanguageId" = upper($3) AND (lower(l."CultureId") = lower($4) OR l."CultureId" = 'ALL')
    LEFT JOIN "Classifications" c ON c."ClassificationId" = p."ClassificationId"
    WHERE l."FileName" IS NOT NULL
    ORDER BY p."PageId", l."CultureId" = 'ALL'
$$;

-- Menu entries in the order asked: c by classification, d newest first, otherwise by OrderInt.
-- MaxItems 0 gives all.
CREATE FUNCTION "Pages.SelectForMenu"("DomainId" integer, "PathId" integer, "LanguageId" text, "CultureId" text, "GetPages" boolean, "GetPosts" boolean,
    "SubItems" boolean, "MaxItems" integer, "Order" text, "Order2" text)
RETURNS TABLE ("Link" text, "Name" text, "Classification" text)
LANGUAGE sql AS $$
    SELECT f."Link", f."Name", f."Classification" FROM "Pages.ForPath"($1, $2, $3, $4, $7) f
    WHERE $5
    ORDER BY CASE WHEN $9 = 'c' THEN f."Classification" END NULLS LAST, CASE WHEN $9 = 'd' OR $10 = 'd' THEN f."CreationDate" END DESC, f."OrderInt", f."Name"
    LIMIT nullif($8, 0)
$$;

CREATE FUNCTION "Pages.SelectForControlLastPages"("DomainId" integer, "PathId" integer, "LanguageId" text, "CultureId" text, "GetPages" boolean,
    "GetPosts" boolean, "SubItems" boolean, "MaxItems" integer)
RETURNS TABLE ("Link" text, "Name" text, "Code" text)
LANGUAGE sql AS $$
    SELECT f."Link", f."Name", f."Code" FROM "Pages.ForPath"($1, $2, $3, $4, $7) f
    WHERE $5
    ORDER BY f."CreationDate" DESC, f."OrderInt" DESC
    LIMIT $8
$$;

CREATE FUNCTION "Forums.SelectPathsLanguages"("ForumId" integer) RETURNS SETOF "Paths.Languages.View"
LANGUAGE sql AS $$ SELECT * FROM "Paths.Languages.View" v WHERE v."ForumId" = $1 ORDER BY v."PathId", v."LanguageId", v."CultureOrder" $$;

CREATE FUNCTION "Forums.SelectPathsLanguagesPerDomain"("DomainId" integer) RETURNS SETOF "Paths.Languages.View"
LANGUAGE sql AS $$ SELECT * FROM "Paths.Languages.View" v WHERE v."DomainId" = $1 ORDER BY v."PathId", v."LanguageId", v."CultureOrder" $$;

CREATE FUNCTION "Forums.SelectPathsLanguagesPerDomainMinusPathsPerForum"("DomainId" integer, "ForumId" integer) RETURNS SETOF "Paths.Languages.View"
LANGUAGE sql AS $$
    SELECT * FROM "Paths.Languages.View" v
    WHERE v."DomainId" = $1 AND v."PathId" NOT IN (SELECT fp."PathId" FROM "Forums.Paths" fp WHERE fp."ForumId" = $2)
    ORDER BY v."PathId", v."LanguageId", v."CultureOrder"
$$;
