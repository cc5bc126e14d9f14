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
