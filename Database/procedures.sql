-- One function per stored procedure that the code calls, named as the procedure and returning
-- the columns its callers read. Parameters are named as the callers' @names.

-- Users (GarmeRix.Libraries: User.vb, User.Types.vb)
CREATE FUNCTION "Users.SelectByEmailAndPassword"("Email" text, "Password" text) RETURNS SETOF "Users"
LANGUAGE sql AS $$ SELECT * FROM "Users" WHERE "Email" = $1 AND "Password" = $2 $$;

CREATE FUNCTION "Users.Select"("UserId" integer) RETURNS SETOF "Users"
LANGUAGE sql AS $$ SELECT * FROM "Users" WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.Insert"("Name" text, "Email" text, "Password" text, "Newsletters" boolean, "IP" text, "AffiliedOfEnterpriseId" integer DEFAULT NULL)
RETURNS TABLE ("UserId" integer, "EnterpriseId" integer)
LANGUAGE sql AS $$
    WITH "New" AS (INSERT INTO "Enterprises" ("AffiliedOfEnterpriseId") VALUES ($6) RETURNING "EnterpriseId"),
    "User" AS (INSERT INTO "Users" ("EnterpriseId", "Name", "Email", "Password", "Newsletters", "IP")
        SELECT "EnterpriseId", $1, $2, $3, $4, $5 FROM "New"
        RETURNING "UserId", "EnterpriseId"),
    "Profile" AS (INSERT INTO "Users.Profiles" ("UserId") SELECT "UserId" FROM "User")
    SELECT * FROM "User"
$$;

CREATE FUNCTION "Users.Update"("UserId" integer, "Name" text, "Email" text, "Password" text, "Newsletters" boolean) RETURNS void
LANGUAGE sql AS $$ UPDATE "Users" SET "Name" = $2, "Email" = $3, "Password" = $4, "Newsletters" = $5 WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.UpdateLogin"("UserId" integer, "LastLogonIp" text) RETURNS void
LANGUAGE sql AS $$ UPDATE "Users" SET "LastLogonIp" = $2, "LastLogonDate" = localtimestamp WHERE "UserId" = $1 $$;

CREATE FUNCTION "Users.Types.Select"() RETURNS SETOF "Users.Types"
LANGUAGE sql AS $$ SELECT * FROM "Users.Types" ORDER BY "UserTypeId" $$;

CREATE FUNCTION "Domains.Users.Select"("UserId" integer) RETURNS SETOF "Domains.Users"
LANGUAGE sql AS $$ SELECT * FROM "Domains.Users" WHERE "UserId" = $1 ORDER BY "DomainId" $$;

-- Domains (Enterprise.vb)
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
    -- With AddDefaultPage the domain also gets its root path "/" and the page Default.html
    -- there, in its default language with culture ALL, no theme and empty code.
    WITH d AS (
        INSERT INTO "Domains" ("UserId", "EnterpriseId", "DefaultLanguageId", "DefaultCultureId", "Url", "DomainsGroupId", "ParentDomainId",
            "ParentDomainsGroupId", "SubDomainId", "AffiliedOfDomainId", "AllowSubDomains", "AllowAffiliedSubDomains", "ClassificationId",
            "LanguageRedirectEnabled", "PathLanguageRedirectEnabled", "PublicAccess", "PublicComments", "Theme", "Title", "SubTitle")
        VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20)
        RETURNING *
    ), pa AS (
        INSERT INTO "Paths" ("DomainId", "Name", "PathStr") SELECT d."DomainId", 'Home', '/' FROM d WHERE $21 RETURNING "DomainId", "PathId"
    ), pg AS (
        INSERT INTO "Pages" ("DomainId", "PathId", "FileName") SELECT pa."DomainId", pa."PathId", 'Default.html' FROM pa RETURNING "PageId"
    ), pl AS (
        INSERT INTO "Pages.Languages" ("PageId", "LanguageId", "CultureId", "Name", "FileName", "Code") SELECT pg."PageId", $3, 'ALL', 'Home', 'Default.html', '' FROM pg
    )
    SELECT d."EnterpriseId", d."DomainId", d."DomainsGroupId", d."ParentDomainId", d."ParentDomainsGroupId" FROM d
$$;

CREATE FUNCTION "Domains.GetDomainIdByUrl"("Url" text) RETURNS TABLE ("DomainId" integer)
LANGUAGE sql AS $$ SELECT d."DomainId" FROM "Domains" d WHERE d."Url" = $1 $$;

-- The domain, every domain above it through ParentDomainId and every domain below it. An id
-- that is NULL comes back as 0, as the domain's own loader leaves it, and a NULL Url or Name as ''.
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
        h."DefaultCultureId", coalesce(h."Url", ''), coalesce(h."Name", ''), h."LanguageRedirectEnabled", h."PathLanguageRedirectEnabled", h."Theme", h."Title", h."SubTitle"
    FROM (SELECT * FROM "Up" UNION SELECT * FROM "Down") h ORDER BY h."DomainId"
$$;

CREATE FUNCTION "Domains.Delete"("DomainId" integer, "EnterpriseId" integer, "UserId" integer) RETURNS TABLE ("HasDomainsGroup" boolean)
LANGUAGE sql AS $$
    DELETE FROM "Domains.Users" du USING "Domains" d
    WHERE du."DomainId" = d."DomainId" AND d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3;
    DELETE FROM "Pages.Languages" l USING "Pages" p, "Domains" d
    WHERE l."PageId" = p."PageId" AND p."DomainId" = d."DomainId" AND d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3;
    DELETE FROM "Pages" p USING "Domains" d WHERE p."DomainId" = d."DomainId" AND d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3;
    DELETE FROM "Paths" pa USING "Domains" d WHERE pa."DomainId" = d."DomainId" AND d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3;
    DELETE FROM "Domains" d WHERE d."DomainId" = $1 AND d."EnterpriseId" = $2 AND d."UserId" = $3
    RETURNING d."DomainsGroupId" IS NOT NULL
$$;

-- Custom data (Enterprise.vb, ForumDomainCollectionAndCustomFieldValues.vb,
-- PathsThemesCustomDataTypesEmailAndLanguages.vb). A language or culture left out selects every
-- one.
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

-- Stylesheets (Enterprise.vb)
CREATE FUNCTION "Css.Select"("CssId" integer) RETURNS SETOF "Css"
LANGUAGE sql AS $$ SELECT * FROM "Css" WHERE "CssId" = $1 $$;

-- Site (Domain.vb, PathsThemesCustomDataTypesEmailAndLanguages.vb; VirtualProvider.vb). Languages
-- are compared in upper case and cultures in lower case, so "EN" and "en-us" find "en-US"; a culture of ALL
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

-- Forum (Forum.vb and the other Forum*.vb files of GarmeRix.Libraries.Enterprises). A procedure
-- whose name is longer than PostgreSQL's 63-byte names stands in the schema named by the part
-- before its last dot.
CREATE SCHEMA "Forums.Categories.Languages";
CREATE SCHEMA "Forums.Categories.Threads.Languages";
CREATE SCHEMA "Forums.Categories.Threads.Languages.Posts";

-- A language or culture left out
-- selects every one; posts and threads of culture ALL count for every culture of their
-- language.
CREATE TYPE "Forums.SelectByDomainIdByPathStr.Row" AS ("DomainId" integer, "ForumId" integer, "ShowCategoriesOnlyForBrowserOrSpecificLanguage" boolean,
    "ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture" boolean, "DefaultLanguageId" text, "PathId" integer, "PathStr" text, "Name" text, "LogoUrl" text,
    "Description" text, "MetaTitle" text, "MetaDescription" text, "MetaKeywords" text);

-- The forum of the domain's path, with its texts in the language asked (culture asked before
-- ALL), else its own.
CREATE FUNCTION "Forums.SelectByDomainIdByPathStr"("DomainId" integer, "PathStr" text, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Forums.SelectByDomainIdByPathStr.Row"
LANGUAGE sql AS $$
    SELECT f."DomainId", f."ForumId", f."ShowCategoriesOnlyForBrowserOrSpecificLanguage", f."ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture",
        d."DefaultLanguageId", p."PathId", p."PathStr", f."Name", coalesce(l."LogoUrl", f."LogoUrl"), coalesce(l."Description", f."Description"),
        coalesce(l."MetaTitle", f."MetaTitle"), coalesce(l."MetaDescription", f."MetaDescription"), coalesce(l."MetaKeywords", f."MetaKeywords")
    FROM "Forums" f
    JOIN "Domains" d ON d."DomainId" = f."DomainId"
    JOIN "Forums.Paths" fp ON fp."ForumId" = f."ForumId"
    JOIN "Paths" p ON p."PathId" = fp."PathId" AND p."PathStr" = $2
    LEFT JOIN LATERAL (SELECT * FROM "Forums.Languages" x WHERE x."ForumId" = f."ForumId" AND x."LanguageId" = upper($3)
        AND (lower(x."CultureId") = lower($4) OR x."CultureId" = 'ALL') ORDER BY x."CultureId" = 'ALL' LIMIT 1) l ON true
    WHERE f."DomainId" = $1
$$;

CREATE FUNCTION "Forums.GetAvailableLanguagesCultures"("ForumId" integer) RETURNS TABLE ("LanguageId" text, "CultureId" text)
LANGUAGE sql AS $$ SELECT l."LanguageId", l."CultureId" FROM "Forums.Languages" l WHERE l."ForumId" = $1 ORDER BY 1, 2 $$;

CREATE FUNCTION "Forums.Languages.SelectByForumId"("ForumId" integer) RETURNS SETOF "Forums.Languages"
LANGUAGE sql AS $$ SELECT * FROM "Forums.Languages" l WHERE l."ForumId" = $1 ORDER BY l."LanguageId", l."CultureId" $$;

CREATE TYPE "Forums.Categories.Info.Row" AS ("DomainId" integer, "ForumId" integer, "CategoryId" integer, "ParentCategoryId" integer, "Name" text,
    "Description" text, "OrderInt" integer, "Level" integer, "CategoryChilds" integer, "Threads" integer, "PostsUniques" integer, "PostsPerLanguages" integer,
    "PostsPerLanguagesAndCultures" integer, "ThreadsPerCurrentLanguageCulture" integer, "PostsPerCurrentLanguageCulture" integer, "PostsTotals" integer,
    "AllowAnonymousPosts" boolean, "AllowAnonymousThreads" boolean, "UseVirtualUrls" boolean, "Sort" text, "PictureUrl" text, "MetaTitle" text,
    "MetaDescription" text, "MetaKeywords" text);

-- The categories of a forum (or one category), parents before their children, with their
-- counts: threads, original posts (no reply), posts in the language, in the language and
-- culture (ALL included), threads and posts of exactly that language and culture, all posts.
CREATE FUNCTION "Forums.Categories.Info"("ForumId" integer, "CategoryId" integer, "LanguageId" text, "CultureId" text)
RETURNS SETOF "Forums.Categories.Info.Row"
LANGUAGE sql AS $$
    WITH RECURSIVE "Tree" AS (
        SELECT c."CategoryId", 0 AS "Level", lpad(coalesce(c."OrderInt", 0)::text, 9, '0') || lpad(c."CategoryId"::text, 9, '0') AS "SortKey"
        FROM "Forums.Categories" c WHERE c."ParentCategoryId" IS NULL
        UNION ALL
        SELECT c."CategoryId", t."Level" + 1, t."SortKey" || lpad(coalesce(c."OrderInt", 0)::text, 9, '0') || lpad(c."CategoryId"::text, 9, '0')
        FROM "Forums.Categories" c JOIN "Tree" t ON c."ParentCategoryId" = t."CategoryId"
    ), "Posts" AS (
        SELECT t."CategoryId", p.* FROM "Forums.Posts" p JOIN "Forums.Threads" t ON t."ThreadId" = p."ThreadId"
    )
    SELECT f."DomainId", c."ForumId", c."CategoryId", c."ParentCategoryId", c."Name", c."Description", c."OrderInt", t."Level",
        (SELECT count(*) FROM "Forums.Categories" k WHERE k."ParentCategoryId" = c."CategoryId")::integer,
        (SELECT count(*) FROM "Forums.Threads" th WHERE th."CategoryId" = c."CategoryId")::integer,
        (SELECT count(*) FROM "Posts" p WHERE p."CategoryId" = c."CategoryId" AND p."PostIdToReply" IS NULL)::integer,
        (SELECT count(*) FROM "Posts" p WHERE p."CategoryId" = c."CategoryId" AND p."LanguageId" = upper($3))::integer,
        (SELECT count(*) FROM "Posts" p WHERE p."CategoryId" = c."CategoryId" AND p."LanguageId" = upper($3)
            AND (lower(p."CultureId") = lower($4) OR p."CultureId" = 'ALL'))::integer,
        (SELECT count(DISTINCT tl."ThreadId") FROM "Forums.Threads.Languages" tl JOIN "Forums.Threads" th ON th."ThreadId" = tl."ThreadId"
            WHERE th."CategoryId" = c."CategoryId" AND tl."LanguageId" = upper($3) AND lower(tl."CultureId") = lower($4))::integer,
        (SELECT count(*) FROM "Posts" p WHERE p."CategoryId" = c."CategoryId" AND p."LanguageId" = upper($3) AND lower(p."CultureId") = lower($4))::integer,
        (SELECT count(*) FROM "Posts" p WHERE p."CategoryId" = c."CategoryId")::integer,
        c."AllowAnonymousPosts", c."AllowAnonymousThreads", c."UseVirtualUrls", c."Sort", c."PictureUrl",
        coalesce(l."MetaTitle", c."MetaTitle"), coalesce(l."MetaDescription", c."MetaDescription"), coalesce(l."MetaKeywords", c."MetaKeywords")
    FROM "Tree" t
    JOIN "Forums.Categories" c ON c."CategoryId" = t."CategoryId"
    JOIN "Forums" f ON f."ForumId" = c."ForumId"
    LEFT JOIN LATERAL (SELECT * FROM "Forums.Categories.Languages" x WHERE x."CategoryId" = c."CategoryId" AND x."LanguageId" = upper($3)
        AND (lower(x."CultureId") = lower($4) OR x."CultureId" = 'ALL') ORDER BY x."CultureId" = 'ALL' LIMIT 1) l ON true
    WHERE ($1 IS NULL OR c."ForumId" = $1) AND ($2 IS NULL OR c."CategoryId" = $2)
    ORDER BY t."SortKey"
$$;

CREATE FUNCTION "Forums.Categories.SelectAllWithInfo"("ForumId" integer, "LanguageId" text, "CultureId" text) RETURNS SETOF "Forums.Categories.Info.Row"
LANGUAGE sql AS $$ SELECT * FROM "Forums.Categories.Info"($1, NULL, $2, $3) $$;

CREATE FUNCTION "Forums.Categories.SelectByCategoryIdWithInfo"("CategoryId" integer, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Forums.Categories.Info.Row"
LANGUAGE sql AS $$ SELECT * FROM "Forums.Categories.Info"(NULL, $1, $2, $3) $$;

-- Moderators and write permissions as comma-separated names and ids, paired by position: those
-- for every language, and those of the language asked.
CREATE FUNCTION "Forums.Categories.Languages"."SelectCoalesceModeratorsAndWriteUsers"("ForumId" integer, "CategoryId" integer, "LanguageId" text DEFAULT NULL,
    "CultureId" text DEFAULT NULL)
RETURNS TABLE ("Moderators" text, "ModeratorsIds" text, "ModeratorsPerLanguage" text, "ModeratorsPerLanguageIds" text, "WritePermissionsUserTypes" text,
    "WritePermissionsUserTypesIds" text, "WritePermissionsPerLanguageUserTypes" text, "WritePermissionsPerLanguageUserTypesIds" text)
LANGUAGE sql AS $$
    SELECT m."Moderators", m."ModeratorsIds", m."ModeratorsPerLanguage", m."ModeratorsPerLanguageIds", w."Names", w."Ids", w."NamesPerLanguage", w."IdsPerLanguage"
    FROM (SELECT string_agg(u."Name", ',' ORDER BY u."UserId") FILTER (WHERE x."LanguageId" IS NULL) AS "Moderators",
            string_agg(u."UserId"::text, ',' ORDER BY u."UserId") FILTER (WHERE x."LanguageId" IS NULL) AS "ModeratorsIds",
            string_agg(u."Name", ',' ORDER BY u."UserId") FILTER (WHERE x."LanguageId" = upper($3)) AS "ModeratorsPerLanguage",
            string_agg(u."UserId"::text, ',' ORDER BY u."UserId") FILTER (WHERE x."LanguageId" = upper($3)) AS "ModeratorsPerLanguageIds"
        FROM "Forums.Categories.Moderators" x JOIN "Users" u ON u."UserId" = x."UserId" JOIN "Forums.Categories" c ON c."CategoryId" = x."CategoryId"
        WHERE x."CategoryId" = $2 AND c."ForumId" = $1) m,
        (SELECT string_agg(t."UserType", ',' ORDER BY t."UserTypeId") FILTER (WHERE x."LanguageId" IS NULL) AS "Names",
            string_agg(t."UserTypeId"::text, ',' ORDER BY t."UserTypeId") FILTER (WHERE x."LanguageId" IS NULL) AS "Ids",
            string_agg(t."UserType", ',' ORDER BY t."UserTypeId") FILTER (WHERE x."LanguageId" = upper($3)) AS "NamesPerLanguage",
            string_agg(t."UserTypeId"::text, ',' ORDER BY t."UserTypeId") FILTER (WHERE x."LanguageId" = upper($3)) AS "IdsPerLanguage"
        FROM "Forums.Categories.WriteUserTypes" x JOIN "Users.Types" t ON t."UserTypeId" = x."UserTypeId" JOIN "Forums.Categories" c ON c."CategoryId" = x."CategoryId"
        WHERE x."CategoryId" = $2 AND c."ForumId" = $1) w
$$;

CREATE FUNCTION "Forums.Categories.Languages.SelectCoalesceModerators"("ForumId" integer, "CategoryId" integer, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS TABLE ("Moderators" text, "ModeratorsIds" text, "ModeratorsPerLanguage" text, "ModeratorsPerLanguageIds" text)
LANGUAGE sql AS $$
    SELECT m."Moderators", m."ModeratorsIds", m."ModeratorsPerLanguage", m."ModeratorsPerLanguageIds"
    FROM "Forums.Categories.Languages"."SelectCoalesceModeratorsAndWriteUsers"($1, $2, $3, $4) m
$$;

CREATE FUNCTION "Forums.Categories.SelectCoalesceHWs"("ForumId" integer, "CategoryId" integer) RETURNS TABLE ("HWs" text, "HWsIds" text)
LANGUAGE sql AS $$
    SELECT m."WritePermissionsUserTypes", m."WritePermissionsUserTypesIds" FROM "Forums.Categories.Languages"."SelectCoalesceModeratorsAndWriteUsers"($1, $2) m
$$;

CREATE FUNCTION "Forums.Categories.Languages.GetAvailableLanguagesCultures"("ForumId" integer DEFAULT NULL, "CategoryId" integer DEFAULT NULL)
RETURNS TABLE ("LanguageId" text, "CultureId" text)
LANGUAGE sql AS $$
    SELECT l."LanguageId", l."CultureId" FROM "Forums.Categories.Languages" l JOIN "Forums.Categories" c ON c."CategoryId" = l."CategoryId"
    WHERE l."CategoryId" = $2 AND ($1 IS NULL OR c."ForumId" = $1) ORDER BY l."OrderInt", l."LanguageId", l."CultureId"
$$;

CREATE TYPE "Forums.Categories.Languages.Row" AS ("DomainId" integer, "ForumId" integer, "CategoryId" integer, "ParentCategoryId" integer, "Name" text,
    "OrderInt" integer, "Level" integer, "CategoryChilds" integer, "LanguageId" text, "CultureId" text, "NameTranslated" text, "DescriptionTranslated" text,
    "LanguageOrderInt" integer, "Sort" text, "PictureUrl" text, "MetaTitle" text, "MetaDescription" text, "MetaKeywords" text,
    "AllowAnonymousPosts" boolean, "AllowAnonymousThreads" boolean, "UseVirtualUrls" boolean);

-- Every category of the forum in every language it has, in tree order.
CREATE FUNCTION "Forums.Categories.Languages.SelectByForumId"("ForumId" integer) RETURNS SETOF "Forums.Categories.Languages.Row"
LANGUAGE sql AS $$
    SELECT i."DomainId", i."ForumId", i."CategoryId", i."ParentCategoryId", i."Name", i."OrderInt", i."Level", i."CategoryChilds", l."LanguageId", l."CultureId",
        l."NameTranslated", l."DescriptionTranslated", l."OrderInt", i."Sort", i."PictureUrl", coalesce(l."MetaTitle", i."MetaTitle"),
        coalesce(l."MetaDescription", i."MetaDescription"), coalesce(l."MetaKeywords", i."MetaKeywords"), i."AllowAnonymousPosts", i."AllowAnonymousThreads", i."UseVirtualUrls"
    FROM "Forums.Categories.Info"($1, NULL, NULL, NULL) WITH ORDINALITY i
    JOIN "Forums.Categories.Languages" l ON l."CategoryId" = i."CategoryId"
    ORDER BY i.ordinality, l."OrderInt", l."LanguageId", l."CultureId"
$$;

CREATE FUNCTION "Forums.Category.Language.GetSomeData"("CategoryId" integer, "LanguageId" text, "CultureId" text)
RETURNS TABLE ("UseVirtualUrls" boolean, "NameTranslated" text)
LANGUAGE sql AS $$
    SELECT c."UseVirtualUrls", l."NameTranslated" FROM "Forums.Categories" c JOIN "Forums.Categories.Languages" l ON l."CategoryId" = c."CategoryId"
    WHERE c."CategoryId" = $1 AND l."LanguageId" = upper($2) AND (lower(l."CultureId") = lower($3) OR l."CultureId" = 'ALL')
    ORDER BY l."CultureId" = 'ALL' LIMIT 1
$$;

-- Every post with its thread, category, forum, creator and the counts of its thread.
CREATE VIEW "Forums.Posts.View" AS
SELECT f."DomainId", c."ForumId", t."CategoryId", p."ThreadId", p."PostId", p."LanguageId", p."CultureId", p."Post", p."DateCreated", p."DateLastUpdate",
    p."IP", p."PostIdToReply", p."CreatorId", pu."Name" AS "Creator", t."CreatorId" AS "ThreadCreatorId", tu."Name" AS "ThreadCreator",
    coalesce(tl."Thread", (SELECT x."Thread" FROM "Forums.Threads.Languages" x WHERE x."ThreadId" = t."ThreadId" ORDER BY x."DateCreated" LIMIT 1), '') AS "Thread",
    coalesce(tl."MetaKeywords", '') AS "MetaKeywords", c."UseVirtualUrls",
    (SELECT count(*) FROM "Forums.Posts" x WHERE x."ThreadId" = p."ThreadId")::integer AS "PostsNr", t."Views",
    (SELECT count(*) FROM "Forums.Posts" x WHERE x."ThreadId" = p."ThreadId" AND x."LanguageId" = p."LanguageId" AND x."CultureId" = p."CultureId")::integer AS "PostsNrPerLangCult",
    coalesce(tl."Views", 0) AS "ViewsPerLangCult"
FROM "Forums.Posts" p
JOIN "Forums.Threads" t ON t."ThreadId" = p."ThreadId"
JOIN "Forums.Categories" c ON c."CategoryId" = t."CategoryId"
JOIN "Forums" f ON f."ForumId" = c."ForumId"
LEFT JOIN "Forums.Threads.Languages" tl ON tl."ThreadId" = p."ThreadId" AND tl."LanguageId" = p."LanguageId" AND tl."CultureId" = p."CultureId"
LEFT JOIN "Users" pu ON pu."UserId" = p."CreatorId"
LEFT JOIN "Users" tu ON tu."UserId" = t."CreatorId";

-- The last post of each category of the forum, in the language asked or in any.
CREATE TYPE "Forums.Categories.LastThreadsAndPosts.Row" AS ("CategoryId" integer, "ThreadId" integer, "Thread" text, "PostId" integer, "Post" text,
    "PostDateCreated" timestamp, "ThreadCreatorId" integer, "ThreadCreator" text, "PostCreatorId" integer, "PostCreator" text, "PostLanguageId" text,
    "PostCultureId" text);

CREATE FUNCTION "Forums.Categories.LastThreadsAndPosts"("ForumId" integer, "LanguageId" text, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Forums.Categories.LastThreadsAndPosts.Row"
LANGUAGE sql AS $$
    SELECT DISTINCT ON (v."CategoryId") v."CategoryId", v."ThreadId", v."Thread", v."PostId", v."Post", v."DateCreated", v."ThreadCreatorId", v."ThreadCreator",
        v."CreatorId", v."Creator", v."LanguageId", v."CultureId"
    FROM "Forums.Posts.View" v
    WHERE v."ForumId" = $1 AND ($2 IS NULL OR v."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(v."CultureId") = lower($3) OR v."CultureId" = 'ALL')
    ORDER BY v."CategoryId", v."DateCreated" DESC, v."PostId" DESC
$$;

CREATE FUNCTION "Forums.Categories.LastThreadsAndPostsAllLangCult"("ForumId" integer, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Forums.Categories.LastThreadsAndPosts.Row" LANGUAGE sql AS $$ SELECT * FROM "Forums.Categories.LastThreadsAndPosts"($1, NULL, $2) $$;

CREATE TYPE "Forums.Category.LastPosts.Row" AS ("DomainId" integer, "ForumId" integer, "CategoryId" integer, "ThreadId" integer, "Thread" text,
    "PostLanguageId" text, "PostCultureId" text, "PostId" integer, "Post" text, "PostDateCreated" timestamp, "PostDateLastUpdate" timestamp,
    "ThreadCreatorId" integer, "PostCreatorId" integer, "PostsNr" integer, "Views" integer, "PostsNrPerLangCult" integer, "ViewsPerLangCult" integer,
    "IP" text, "UseVirtualUrls" boolean);

-- The last post of each thread of the category, newest first, in the language asked or in any.
CREATE FUNCTION "Forums.Category.LastPosts"("CategoryId" integer, "LanguageId" text, "CultureId" text DEFAULT NULL)
RETURNS SETOF "Forums.Category.LastPosts.Row"
LANGUAGE sql AS $$
    SELECT * FROM (
        SELECT DISTINCT ON (v."ThreadId") v."DomainId", v."ForumId", v."CategoryId", v."ThreadId", v."Thread", v."LanguageId", v."CultureId", v."PostId", v."Post",
            v."DateCreated", v."DateLastUpdate", v."ThreadCreatorId", v."CreatorId", v."PostsNr", v."Views", v."PostsNrPerLangCult", v."ViewsPerLangCult",
            v."IP", v."UseVirtualUrls"
        FROM "Forums.Posts.View" v
        WHERE v."CategoryId" = $1 AND ($2 IS NULL OR v."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(v."CultureId") = lower($3) OR v."CultureId" = 'ALL')
        ORDER BY v."ThreadId", v."DateCreated" DESC, v."PostId" DESC) l
    ORDER BY l."DateCreated" DESC, l."PostId" DESC
$$;

CREATE FUNCTION "Forums.Category.LastPostsAllLangCult"("CategoryId" integer, "CultureId" text DEFAULT NULL) RETURNS SETOF "Forums.Category.LastPosts.Row"
LANGUAGE sql AS $$ SELECT * FROM "Forums.Category.LastPosts"($1, NULL, $2) $$;

-- Every thread in every language and culture it has, with its counts.
CREATE VIEW "Forums.Threads.Languages.View" AS
SELECT tl."LanguageId", tl."CultureId", t."ThreadId", tl."Thread", coalesce(t."CreatorId", 0) AS "CreatorId", coalesce(u."Name", 'Anonymous') AS "Creator",
    tl."DateCreated", t."CategoryId", c."Name" AS "CategoryName",
    (SELECT count(*) FROM "Forums.Posts" p WHERE p."ThreadId" = t."ThreadId")::integer AS "PostsNr", t."Views",
    (SELECT count(*) FROM "Forums.Posts" p WHERE p."ThreadId" = t."ThreadId" AND p."LanguageId" = tl."LanguageId" AND p."CultureId" = tl."CultureId")::integer AS "PostsNrPerLangCult",
    tl."Views" AS "ViewsPerLangCult", t."MovedToCategoryId", t."MovedToThreadId"
FROM "Forums.Threads.Languages" tl
JOIN "Forums.Threads" t ON t."ThreadId" = tl."ThreadId"
JOIN "Forums.Categories" c ON c."CategoryId" = t."CategoryId"
LEFT JOIN "Users" u ON u."UserId" = t."CreatorId";

CREATE FUNCTION "Forums.Categories.Threads.Languages"."SelectByCategoryIdByCustomOrderCounts"("CategoryId" integer, "LanguageId" text DEFAULT NULL, "CultureId" text DEFAULT NULL)
RETURNS TABLE ("CountNr" integer, "CountNrAsPerUniqueThreads" integer)
LANGUAGE sql AS $$
    SELECT count(*)::integer, count(DISTINCT v."ThreadId")::integer FROM "Forums.Threads.Languages.View" v
    WHERE v."CategoryId" = $1 AND ($2 IS NULL OR v."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(v."CultureId") = lower($3) OR v."CultureId" = 'ALL')
$$;

-- One page of threads: StartFromRecord counts from 1; OrderBy names a column of the view
-- (DateCreated, PostsNrPerLangCult, PostsNr, ViewsPerLangCult, Views), OrderDirection is ASC or DESC.
CREATE FUNCTION "Forums.Categories.Threads.Languages"."SelectByCategoryIdByCustomOrder"("CategoryId" integer, "LanguageId" text DEFAULT NULL,
    "CultureId" text DEFAULT NULL, "StartFromRecord" integer DEFAULT 1, "MaxRecords" integer DEFAULT 10, "OrderBy" text DEFAULT 'DateCreated',
    "OrderDirection" text DEFAULT 'DESC')
RETURNS SETOF "Forums.Threads.Languages.View"
LANGUAGE sql AS $$
    SELECT v.* FROM "Forums.Threads.Languages.View" v
    WHERE v."CategoryId" = $1 AND ($2 IS NULL OR v."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(v."CultureId") = lower($3) OR v."CultureId" = 'ALL')
    ORDER BY
        CASE WHEN upper($7) = 'ASC' AND $6 = 'DateCreated' THEN v."DateCreated" END ASC,
        CASE WHEN upper($7) <> 'ASC' AND $6 = 'DateCreated' THEN v."DateCreated" END DESC,
        CASE WHEN upper($7) = 'ASC' THEN CASE $6 WHEN 'PostsNrPerLangCult' THEN v."PostsNrPerLangCult" WHEN 'PostsNr' THEN v."PostsNr"
            WHEN 'ViewsPerLangCult' THEN v."ViewsPerLangCult" WHEN 'Views' THEN v."Views" END END ASC,
        CASE WHEN upper($7) <> 'ASC' THEN CASE $6 WHEN 'PostsNrPerLangCult' THEN v."PostsNrPerLangCult" WHEN 'PostsNr' THEN v."PostsNr"
            WHEN 'ViewsPerLangCult' THEN v."ViewsPerLangCult" WHEN 'Views' THEN v."Views" END END DESC,
        v."ThreadId", v."LanguageId", v."CultureId"
    OFFSET greatest($4, 1) - 1 LIMIT $5
$$;

CREATE FUNCTION "Forums.Categories.Threads.Languages"."GetAvailableLanguagesCultures"("ThreadId" integer) RETURNS TABLE ("LanguageId" text, "CultureId" text)
LANGUAGE sql AS $$ SELECT l."LanguageId", l."CultureId" FROM "Forums.Threads.Languages" l WHERE l."ThreadId" = $1 ORDER BY 1, 2 $$;

-- A reply may use every language and culture of the thread's category.
CREATE FUNCTION "Forums.Categories.Threads.Languages"."GetAvailableLanguagesCulturesPerThreadToReply"("ForumId" integer DEFAULT NULL, "CategoryId" integer DEFAULT NULL,
    "ThreadId" integer DEFAULT NULL)
RETURNS TABLE ("LanguageId" text, "CultureId" text)
LANGUAGE sql AS $$
    SELECT l."LanguageId", l."CultureId" FROM "Forums.Threads" t
    JOIN "Forums.Categories" c ON c."CategoryId" = t."CategoryId"
    JOIN "Forums.Categories.Languages" l ON l."CategoryId" = c."CategoryId"
    WHERE t."ThreadId" = $3 AND t."CategoryId" = $2 AND ($1 IS NULL OR c."ForumId" = $1)
    ORDER BY l."OrderInt", l."LanguageId", l."CultureId"
$$;

CREATE TYPE "Forums.Posts.Row" AS ("DomainId" integer, "ForumId" integer, "CategoryId" integer, "ThreadLanguageName" text, "MetaKeywords" text,
    "LanguageId" text, "CultureId" text, "CreatorId" integer, "Creator" text, "PostId" integer, "Post" text, "DateCreated" timestamp, "IP" text,
    "PostIdToReply" integer);

-- The posts of a thread in a language and culture, oldest first; StartFromRecord counts from 1.
CREATE FUNCTION "Forums.Categories.Threads.Languages.Posts"."SelectByThreadIdByLangByCult"("ThreadId" integer, "LanguageId" text DEFAULT NULL,
    "CultureId" text DEFAULT NULL, "StartFromRecord" integer DEFAULT 1, "MaxRecords" integer DEFAULT NULL)
RETURNS SETOF "Forums.Posts.Row"
LANGUAGE sql AS $$
    SELECT v."DomainId", v."ForumId", v."CategoryId", v."Thread", v."MetaKeywords", v."LanguageId", v."CultureId", v."CreatorId", v."Creator", v."PostId",
        v."Post", v."DateCreated", v."IP", v."PostIdToReply"
    FROM "Forums.Posts.View" v
    WHERE v."ThreadId" = $1 AND ($2 IS NULL OR v."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(v."CultureId") = lower($3))
    ORDER BY v."DateCreated", v."PostId"
    OFFSET greatest($4, 1) - 1 LIMIT $5
$$;

CREATE FUNCTION "Forums.Categories.Threads.Languages.Posts"."SelectByThreadIdByLangByCultCountTotal"("ThreadId" integer, "LanguageId" text DEFAULT NULL,
    "CultureId" text DEFAULT NULL)
RETURNS TABLE ("CountNrTotalPerThreadPerLangPerCult" integer)
LANGUAGE sql AS $$
    SELECT count(*)::integer FROM "Forums.Posts" p
    WHERE p."ThreadId" = $1 AND ($2 IS NULL OR p."LanguageId" = upper($2)) AND ($3 IS NULL OR lower(p."CultureId") = lower($3))
$$;

-- The replies to a post in its thread, by one creator when CreatorId is given.
CREATE FUNCTION "Forums.Categories.Threads.Languages.Posts.GetRelated"("PostId" integer, "ThreadId" integer, "CreatorId" integer DEFAULT NULL)
RETURNS SETOF "Forums.Posts.Row"
LANGUAGE sql AS $$
    SELECT v."DomainId", v."ForumId", v."CategoryId", v."Thread", v."MetaKeywords", v."LanguageId", v."CultureId", v."CreatorId", v."Creator", v."PostId",
        v."Post", v."DateCreated", v."IP", v."PostIdToReply"
    FROM "Forums.Posts.View" v
    WHERE v."PostIdToReply" = $1 AND v."ThreadId" = $2 AND ($3 IS NULL OR v."CreatorId" = $3)
    ORDER BY v."DateCreated", v."PostId"
$$;

CREATE FUNCTION "Forums.Categories.Threads.Ratings.SelectByThreadId"("ThreadId" integer)
RETURNS TABLE ("Average" integer, "TotalRatings" integer, "DateScored" timestamp)
LANGUAGE sql AS $$
    SELECT round(avg(r."Score"))::integer, count(*)::integer, max(r."DateScored") FROM "Forums.Threads.Ratings" r WHERE r."ThreadId" = $1
$$;

-- Records a score from 1 to 5, one per IP address (and user) and thread. Result is OK, or why the
-- score was refused: InvalidScore, ThreadNotFound or AlreadyRated.
CREATE FUNCTION "Forums.Categories.Threads.Ratings.Insert"("ThreadId" integer, "Score" integer, "IP" text, "UserId" integer DEFAULT NULL)
RETURNS TABLE ("Result" text, "Average" integer, "TotalRatings" integer, "DateScored" timestamp)
LANGUAGE sql AS $$
    WITH "Check" AS (
        SELECT CASE WHEN $2 NOT BETWEEN 1 AND 5 THEN 'InvalidScore'
            WHEN NOT EXISTS (SELECT FROM "Forums.Threads" t WHERE t."ThreadId" = $1) THEN 'ThreadNotFound'
            WHEN EXISTS (SELECT FROM "Forums.Threads.Ratings" r WHERE r."ThreadId" = $1 AND (r."IP" = $3 OR r."UserId" = $4)) THEN 'AlreadyRated'
            ELSE 'OK' END AS "Result"
    ), "New" AS (
        INSERT INTO "Forums.Threads.Ratings" ("ThreadId", "Score", "IP", "UserId") SELECT $1, $2, $3, $4 FROM "Check" WHERE "Result" = 'OK'
        RETURNING "Score", "DateScored"
    )
    SELECT c."Result", round(avg(s."Score"))::integer, count(s."Score")::integer, max(s."DateScored")
    FROM "Check" c LEFT JOIN (SELECT r."Score", r."DateScored" FROM "Forums.Threads.Ratings" r WHERE r."ThreadId" = $1
        UNION ALL SELECT n."Score", n."DateScored" FROM "New" n) s ON true
    GROUP BY c."Result"
$$;

CREATE TYPE "Users.SelectFromForum.Row" AS ("UserId" integer, "Name" text, "Email" text, "Password" text, "Newsletters" boolean, "DefaultLanguageId" text,
    "DefaultCultureId" text, "RegistreredDateTime" timestamp, "RegistreredIP" text, "LastLogonDateTime" timestamp, "LastLogonIP" text, "GMT" integer,
    "Privacy" integer, "IM_Yahoo" text, "IM_ICQ" text, "IM_AOL" text, "IM_MSN" text, "IM_Skype" text, "IM_Other" text, "CustomUserTitle" text,
    "Location" text, "Occupation" text, "Hobbies" text, "HomepageUrl" text, "AvatarPictureUrl" text, "ProfilePictureUrl" text, "Signature" text,
    "EnableInvisibleMode" boolean, "AutomaticThreadSubscription" boolean, "AllowMembersSendMeEmail" boolean, "AllowMembersSendMePM" boolean,
    "ReceiveNotificationsOfNewPM" boolean, "ShowPopUpOfNewPM" boolean, "UserTypeId" integer);

-- A member of a forum of the domain, by e-mail and password, with the profile and the user type
-- in that forum.
CREATE FUNCTION "Users.SelectFromForumByDomainIdEmailAndPassword"("DomainId" integer, "ForumId" integer, "Email" text, "Password" text)
RETURNS SETOF "Users.SelectFromForum.Row"
LANGUAGE sql AS $$
    SELECT u."UserId", u."Name", u."Email", u."Password", u."Newsletters", p."DefaultLanguageId", p."DefaultCultureId", p."RegistreredDateTime",
        coalesce(u."IP", ''), coalesce(u."LastLogonDate", p."RegistreredDateTime"), coalesce(u."LastLogonIp", u."IP", ''), p."GMT", p."Privacy",
        p."IM_Yahoo", p."IM_ICQ", p."IM_AOL", p."IM_MSN", p."IM_Skype", p."IM_Other", p."CustomUserTitle", p."Location", p."Occupation", p."Hobbies",
        p."HomepageUrl", p."AvatarPictureUrl", p."ProfilePictureUrl", p."Signature", p."EnableInvisibleMode", p."AutomaticThreadSubscription",
        p."AllowMembersSendMeEmail", p."AllowMembersSendMePM", p."ReceiveNotificationsOfNewPM", p."ShowPopUpOfNewPM", fu."UserTypeId"
    FROM "Users" u
    JOIN "Users.Profiles" p ON p."UserId" = u."UserId"
    JOIN "Forums.Users" fu ON fu."UserId" = u."UserId" AND fu."ForumId" = $2
    JOIN "Forums" f ON f."ForumId" = fu."ForumId" AND f."DomainId" = $1
    WHERE u."Email" = $3 AND u."Password" = $4
$$;
