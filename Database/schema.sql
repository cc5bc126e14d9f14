-- The project's database in PostgreSQL: plain tables. procedures.sql holds one function per
-- stored procedure that the code calls.

CREATE TABLE "Enterprises" (
    "EnterpriseId" serial PRIMARY KEY,
    "AffiliedOfEnterpriseId" integer REFERENCES "Enterprises"
);

CREATE TABLE "Users" (
    "UserId" serial PRIMARY KEY,
    "EnterpriseId" integer NOT NULL REFERENCES "Enterprises",
    "Name" text NOT NULL,
    "Email" text NOT NULL UNIQUE,
    "Password" text NOT NULL,
    "Newsletters" boolean NOT NULL DEFAULT false,
    "IP" text,
    "LastLogonIp" text,
    "LastLogonDate" timestamp
);

CREATE TABLE "Users.Types" (
    "UserTypeId" integer PRIMARY KEY,
    "UserType" text NOT NULL
);

CREATE TABLE "Domains" (
    "DomainId" serial PRIMARY KEY,
    "EnterpriseId" integer NOT NULL REFERENCES "Enterprises",
    "UserId" integer REFERENCES "Users",
    "DomainsGroupId" integer,
    "ParentDomainId" integer REFERENCES "Domains",
    "ParentDomainsGroupId" integer,
    "SubDomainId" integer,
    "AffiliedOfDomainId" integer REFERENCES "Domains",
    "AllowSubDomains" boolean,
    "AllowAffiliedSubDomains" boolean,
    "ClassificationId" integer,
    "DefaultLanguageId" text NOT NULL,
    "DefaultCultureId" text NOT NULL,
    "Url" text UNIQUE,
    "Name" text,
    "LanguageRedirectEnabled" boolean,
    "PathLanguageRedirectEnabled" boolean,
    "PublicAccess" integer,
    "PublicComments" integer,
    "Theme" boolean,
    "Title" text,
    "SubTitle" text
);

CREATE TABLE "Domains.Users" (
    "UserId" integer NOT NULL REFERENCES "Users",
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "UserTypeId" integer REFERENCES "Users.Types",
    PRIMARY KEY ("UserId", "DomainId")
);

CREATE TABLE "Css" (
    "CssId" serial PRIMARY KEY,
    "EnterpriseId" integer NOT NULL REFERENCES "Enterprises",
    "CssName" text NOT NULL,
    "CssVersion" integer NOT NULL DEFAULT 1,
    "StyleSheet" text NOT NULL
);

CREATE TABLE "Languages.Languages" (
    "LanguageId" text NOT NULL,
    "LanguageIdAsTranslatedTo" text,
    "Language" text
);

CREATE TABLE "DataTypes" (
    "DataTypeId" integer PRIMARY KEY,
    "DataType" text NOT NULL
);

CREATE TABLE "Enterprises.CustomDataTypes" (
    "CustomDataTypeId" serial PRIMARY KEY,
    "EnterpriseId" integer NOT NULL REFERENCES "Enterprises",
    "CustomDataTypeName" text NOT NULL
);

-- The values of a custom data type, each in one language and culture.
CREATE TABLE "Enterprises.CustomDataTypes.Values" (
    "ValueId" integer NOT NULL,
    "CustomDataTypeId" integer NOT NULL REFERENCES "Enterprises.CustomDataTypes",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "Value" text NOT NULL,
    PRIMARY KEY ("CustomDataTypeId", "ValueId", "LanguageId", "CultureId")
);

CREATE TABLE "Users.CustomFields" (
    "CustomFieldId" serial PRIMARY KEY,
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "Name" text NOT NULL,
    "IsMandatory" boolean NOT NULL DEFAULT false,
    "DataTypeId" integer NOT NULL REFERENCES "DataTypes",
    "CustomDataTypeId" integer REFERENCES "Enterprises.CustomDataTypes",
    "Lenght" integer NOT NULL DEFAULT 0,
    "DefaultBitValue" boolean NOT NULL DEFAULT false
);

CREATE TABLE "Users.CustomFields.Names.Languages" (
    "CustomFieldId" integer NOT NULL REFERENCES "Users.CustomFields",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "NameTranslated" text NOT NULL,
    "Description" text,
    PRIMARY KEY ("CustomFieldId", "LanguageId", "CultureId")
);

-- A user's value of a custom field: text, or the id of a value of the field's custom data type.
CREATE TABLE "Users.CustomFields.Values" (
    "CustomFieldId" integer NOT NULL REFERENCES "Users.CustomFields",
    "UserId" integer NOT NULL REFERENCES "Users",
    "Value" text,
    "CustomValueId" integer,
    PRIMARY KEY ("CustomFieldId", "UserId")
);

-- Site: themes, paths, pages and their language versions, and the forums of paths.
CREATE TABLE "Themes" (
    "ThemeId" serial PRIMARY KEY,
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "Theme" text NOT NULL
);

-- A theme's page in one language and culture; the page goes between <!--GarmeRix:BodyStart-->
-- and <!--GarmeRix:BodyEnd-->, and [Domain.Title] and [Domain.SubTitle] are filled.
CREATE TABLE "Themes.Languages" (
    "ThemeId" integer NOT NULL REFERENCES "Themes",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "Code" text NOT NULL,
    PRIMARY KEY ("ThemeId", "LanguageId", "CultureId")
);

CREATE TABLE "Paths" (
    "PathId" serial PRIMARY KEY,
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "ParentPathId" integer REFERENCES "Paths",
    "Name" text NOT NULL,
    "ThemeId" integer REFERENCES "Themes",
    "PathStr" text NOT NULL,
    UNIQUE ("DomainId", "PathStr")
);

CREATE TABLE "Paths.Languages" (
    "PathId" integer NOT NULL REFERENCES "Paths",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "CultureOrder" integer NOT NULL DEFAULT 0,
    "NameTranslated" text NOT NULL,
    "Path" text NOT NULL,
    "CssId" integer REFERENCES "Css",
    PRIMARY KEY ("PathId", "LanguageId", "CultureId")
);

CREATE TABLE "Classifications" (
    "ClassificationId" serial PRIMARY KEY,
    "Classification" text NOT NULL
);

-- A page answers to its FileName and to the file name of any of its language versions. A
-- NULL Theme serves the page without its path's theme.
CREATE TABLE "Pages" (
    "PageId" serial PRIMARY KEY,
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "PathId" integer NOT NULL REFERENCES "Paths",
    "ParentPageId" integer REFERENCES "Pages",
    "ClassificationId" integer REFERENCES "Classifications",
    "FileName" text NOT NULL,
    "Theme" boolean,
    "OrderInt" integer NOT NULL DEFAULT 0,
    "CreationDate" timestamp NOT NULL DEFAULT localtimestamp,
    "Cached" integer,
    "Cache" integer,
    "CacheWithIncludeFiles" integer,
    "CacheMode" integer
);

-- A page in one language and culture. A NULL FileName with a RedirectTo is a pure redirect.
CREATE TABLE "Pages.Languages" (
    "PageId" integer NOT NULL REFERENCES "Pages",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "Name" text NOT NULL,
    "FileName" text,
    "Code" text,
    "RedirectTo" text,
    "RedirectLanguageId" text,
    "RedirectCultureId" text,
    PRIMARY KEY ("PageId", "LanguageId", "CultureId")
);

-- A forum and its texts in the domain's default language; Forums.Languages holds them per
-- language and culture.
CREATE TABLE "Forums" (
    "ForumId" serial PRIMARY KEY,
    "DomainId" integer NOT NULL REFERENCES "Domains",
    "Name" text NOT NULL,
    "ShowCategoriesOnlyForBrowserOrSpecificLanguage" boolean,
    "ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture" boolean,
    "LogoUrl" text NOT NULL DEFAULT '',
    "Description" text NOT NULL DEFAULT '',
    "MetaTitle" text NOT NULL DEFAULT '',
    "MetaDescription" text NOT NULL DEFAULT '',
    "MetaKeywords" text NOT NULL DEFAULT ''
);

CREATE TABLE "Forums.Languages" (
    "ForumId" integer NOT NULL REFERENCES "Forums",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "LogoUrl" text NOT NULL DEFAULT '',
    "Description" text NOT NULL DEFAULT '',
    "MetaTitle" text NOT NULL DEFAULT '',
    "MetaDescription" text NOT NULL DEFAULT '',
    "MetaKeywords" text NOT NULL DEFAULT '',
    PRIMARY KEY ("ForumId", "LanguageId", "CultureId")
);

CREATE TABLE "Forums.Paths" (
    "ForumId" integer NOT NULL REFERENCES "Forums",
    "PathId" integer NOT NULL REFERENCES "Paths",
    PRIMARY KEY ("ForumId", "PathId")
);

-- Every path in every language, with the forum it belongs to, if any.
CREATE VIEW "Paths.Languages.View" AS
SELECT p."DomainId", p."PathId", p."ParentPathId", p."Name", p."ThemeId", l."LanguageId", l."CultureId", l."CultureOrder", l."NameTranslated",
    l."Path", l."CssId", coalesce(f."Name", '') AS "ForumName", fp."ForumId"
FROM "Paths" p
JOIN "Paths.Languages" l ON l."PathId" = p."PathId"
LEFT JOIN "Forums.Paths" fp ON fp."PathId" = p."PathId"
LEFT JOIN "Forums" f ON f."ForumId" = fp."ForumId";

-- Forum categories, their languages, moderators (for every language when LanguageId is NULL)
-- and the user types that may write in them.
CREATE TABLE "Forums.Categories" (
    "CategoryId" serial PRIMARY KEY,
    "ForumId" integer NOT NULL REFERENCES "Forums",
    "ParentCategoryId" integer REFERENCES "Forums.Categories",
    "Name" text NOT NULL,
    "Description" text,
    "OrderInt" integer,
    "Sort" text NOT NULL DEFAULT '',
    "PictureUrl" text NOT NULL DEFAULT '',
    "MetaTitle" text NOT NULL DEFAULT '',
    "MetaDescription" text NOT NULL DEFAULT '',
    "MetaKeywords" text NOT NULL DEFAULT '',
    "AllowAnonymousPosts" boolean NOT NULL DEFAULT false,
    "AllowAnonymousThreads" boolean NOT NULL DEFAULT false,
    "UseVirtualUrls" boolean NOT NULL DEFAULT false
);

CREATE TABLE "Forums.Categories.Languages" (
    "CategoryId" integer NOT NULL REFERENCES "Forums.Categories",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "NameTranslated" text NOT NULL,
    "DescriptionTranslated" text NOT NULL DEFAULT '',
    "OrderInt" integer NOT NULL DEFAULT 0,
    "MetaTitle" text,
    "MetaDescription" text,
    "MetaKeywords" text,
    PRIMARY KEY ("CategoryId", "LanguageId", "CultureId")
);

CREATE TABLE "Forums.Categories.Moderators" (
    "CategoryId" integer NOT NULL REFERENCES "Forums.Categories",
    "UserId" integer NOT NULL REFERENCES "Users",
    "LanguageId" text
);

CREATE TABLE "Forums.Categories.WriteUserTypes" (
    "CategoryId" integer NOT NULL REFERENCES "Forums.Categories",
    "UserTypeId" integer NOT NULL REFERENCES "Users.Types",
    "LanguageId" text
);

-- Threads, their titles per language and culture, posts (each in one language and culture)
-- and ratings.
CREATE TABLE "Forums.Threads" (
    "ThreadId" serial PRIMARY KEY,
    "CategoryId" integer NOT NULL REFERENCES "Forums.Categories",
    "CreatorId" integer REFERENCES "Users",
    "Views" integer NOT NULL DEFAULT 0,
    "MovedToCategoryId" integer NOT NULL DEFAULT 0,
    "MovedToThreadId" integer NOT NULL DEFAULT 0,
    "DateCreated" timestamp NOT NULL DEFAULT localtimestamp
);

CREATE TABLE "Forums.Threads.Languages" (
    "ThreadId" integer NOT NULL REFERENCES "Forums.Threads",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "Thread" text,
    "MetaKeywords" text NOT NULL DEFAULT '',
    "Views" integer NOT NULL DEFAULT 0,
    "DateCreated" timestamp NOT NULL DEFAULT localtimestamp,
    PRIMARY KEY ("ThreadId", "LanguageId", "CultureId")
);

CREATE TABLE "Forums.Posts" (
    "PostId" serial PRIMARY KEY,
    "ThreadId" integer NOT NULL REFERENCES "Forums.Threads",
    "LanguageId" text NOT NULL,
    "CultureId" text NOT NULL DEFAULT 'ALL',
    "CreatorId" integer REFERENCES "Users",
    "Post" text NOT NULL,
    "DateCreated" timestamp NOT NULL DEFAULT localtimestamp,
    "DateLastUpdate" timestamp NOT NULL DEFAULT localtimestamp,
    "IP" text,
    "PostIdToReply" integer REFERENCES "Forums.Posts"
);

CREATE TABLE "Forums.Threads.Ratings" (
    "ThreadId" integer NOT NULL REFERENCES "Forums.Threads",
    "Score" integer NOT NULL CHECK ("Score" BETWEEN 1 AND 5),
    "IP" text NOT NULL,
    "UserId" integer REFERENCES "Users",
    "DateScored" timestamp NOT NULL DEFAULT localtimestamp
);

-- Forum members: their type in each forum and their profile.
CREATE TABLE "Forums.Users" (
    "ForumId" integer NOT NULL REFERENCES "Forums",
    "UserId" integer NOT NULL REFERENCES "Users",
    "UserTypeId" integer NOT NULL REFERENCES "Users.Types",
    PRIMARY KEY ("ForumId", "UserId")
);

CREATE TABLE "Users.Profiles" (
    "UserId" integer PRIMARY KEY REFERENCES "Users",
    "DefaultLanguageId" text NOT NULL DEFAULT 'EN',
    "DefaultCultureId" text NOT NULL DEFAULT 'ALL',
    "RegistreredDateTime" timestamp NOT NULL DEFAULT localtimestamp,
    "GMT" integer NOT NULL DEFAULT 0,
    "Privacy" integer NOT NULL DEFAULT 0,
    "IM_Yahoo" text NOT NULL DEFAULT '',
    "IM_ICQ" text NOT NULL DEFAULT '',
    "IM_AOL" text NOT NULL DEFAULT '',
    "IM_MSN" text NOT NULL DEFAULT '',
    "IM_Skype" text NOT NULL DEFAULT '',
    "IM_Other" text NOT NULL DEFAULT '',
    "CustomUserTitle" text NOT NULL DEFAULT '',
    "Location" text NOT NULL DEFAULT '',
    "Occupation" text NOT NULL DEFAULT '',
    "Hobbies" text NOT NULL DEFAULT '',
    "HomepageUrl" text NOT NULL DEFAULT '',
    "AvatarPictureUrl" text NOT NULL DEFAULT '',
    "ProfilePictureUrl" text NOT NULL DEFAULT '',
    "Signature" text NOT NULL DEFAULT '',
    "EnableInvisibleMode" boolean NOT NULL DEFAULT false,
    "AutomaticThreadSubscription" boolean NOT NULL DEFAULT false,
    "AllowMembersSendMeEmail" boolean NOT NULL DEFAULT false,
    "AllowMembersSendMePM" boolean NOT NULL DEFAULT true,
    "ReceiveNotificationsOfNewPM" boolean NOT NULL DEFAULT true,
    "ShowPopUpOfNewPM" boolean NOT NULL DEFAULT false
);

INSERT INTO "DataTypes" VALUES (1, 'Text'), (2, 'Number'), (3, 'Bit'), (4, 'Date'), (5, 'CustomDataType');
INSERT INTO "Users.Types" VALUES (1, 'Administrator'), (2, 'SuperModerator'), (3, 'Moderator'), (4, 'Registrered');
