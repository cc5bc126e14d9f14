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

INSERT INTO "Users.Types" VALUES (1, 'Administrator'), (2, 'SuperModerator'), (3, 'Moderator'), (4, 'Registrered');
