-- The relational store of ElviRa on PostgreSQL: the tables and views its jobs read and write.
-- Names are quoted, as the data store quotes them. Flags are integers 0 and 1.
-- Assets are kept with the audit range they are valid in; the *_Now views show the live rows.

CREATE SCHEMA IF NOT EXISTS dbo;

CREATE TABLE "String" (
	"ID" serial PRIMARY KEY,
	"Value" text
);

CREATE TABLE "Blob" (
	"ID" serial PRIMARY KEY,
	"Hash" bytea,
	"Value" bytea,
	"ContentType" integer REFERENCES "String" ("ID")
);
CREATE INDEX "IX_Blob_Hash" ON "Blob" ("Hash");

CREATE TABLE "Audit" (
	"ID" serial PRIMARY KEY,
	"ChangeDateUTC" timestamp NOT NULL,
	"ChangedByID" integer
);

CREATE TABLE "AssetAudit" (
	"ID" integer NOT NULL,
	"AssetType" text NOT NULL,
	"AuditID" integer NOT NULL REFERENCES "Audit" ("ID"),
	PRIMARY KEY ("ID", "AuditID")
);

CREATE TABLE "MultiMultiAudit" (
	"ID" integer NOT NULL,
	"AssetType" text NOT NULL,
	"AuditID" integer NOT NULL REFERENCES "Audit" ("ID"),
	PRIMARY KEY ("ID", "AuditID")
);

CREATE TABLE "Role" (
	"ID" integer NOT NULL,
	"AuditBegin" integer NOT NULL,
	"AuditEnd" integer,
	"Name" text NOT NULL,
	"PrivilegesMask" bigint NOT NULL DEFAULT 0,
	"RightsMask" bigint NOT NULL DEFAULT 0,
	PRIMARY KEY ("ID", "AuditBegin")
);
CREATE VIEW "Role_Now" AS
	SELECT "ID", "AuditBegin", "Name", "PrivilegesMask", "RightsMask" FROM "Role" WHERE "AuditEnd" IS NULL;

CREATE TABLE "Member" (
	"ID" integer NOT NULL,
	"AuditBegin" integer NOT NULL,
	"AuditEnd" integer,
	"Name" text NOT NULL,
	"Email" integer REFERENCES "String" ("ID"),
	"DefaultRoleID" integer,
	"UsesLicense" integer NOT NULL DEFAULT 1,
	PRIMARY KEY ("ID", "AuditBegin")
);
CREATE VIEW "Member_Now" AS
	SELECT "ID", "AuditBegin", "Name", "Email", "DefaultRoleID", "UsesLicense" FROM "Member" WHERE "AuditEnd" IS NULL;

CREATE TABLE "Login" (
	"ID" integer PRIMARY KEY,
	"Username" text NOT NULL UNIQUE,
	"PasswordHash" bytea,
	"IsLoginDisabled" integer NOT NULL DEFAULT 0,
	"ResetKeyHash" bytea
);

CREATE TABLE "ScopeMemberACL" (
	"ScopeID" integer NOT NULL,
	"MemberID" integer NOT NULL,
	"RoleID" integer NOT NULL,
	"Owner" integer NOT NULL DEFAULT 0,
	PRIMARY KEY ("ScopeID", "MemberID")
);

CREATE TABLE "EffectiveACL" (
	"ScopeID" integer NOT NULL,
	"MemberID" integer NOT NULL,
	"RoleID" integer,
	"RightsMask" bigint NOT NULL DEFAULT 0,
	PRIMARY KEY ("ScopeID", "MemberID")
);

-- A profile path is the concatenation of the 4-byte big-endian IDs of its names.
CREATE TABLE "ProfileName" (
	"ID" serial PRIMARY KEY,
	"Name" text NOT NULL UNIQUE
);

CREATE TABLE "ProfileValue" (
	"Path" bytea PRIMARY KEY,
	"Value" text NOT NULL
);

-- The meta event stream: one event per commit, numbered by StreamRevision and CommitSequence.
CREATE TABLE "Commits" (
	"BucketId" varchar(40) NOT NULL,
	"StreamId" char(40) NOT NULL,
	"StreamIdOriginal" text NOT NULL,
	"StreamRevision" integer NOT NULL,
	"Items" smallint NOT NULL,
	"CommitId" uuid NOT NULL,
	"CommitSequence" integer NOT NULL,
	"CommitStamp" timestamp NOT NULL,
	"Dispatched" integer NOT NULL DEFAULT 0,
	"Payload" bytea NOT NULL,
	PRIMARY KEY ("BucketId", "StreamId", "CommitSequence"),
	UNIQUE ("BucketId", "StreamId", "StreamRevision")
);

CREATE TABLE "Activity" (
	"ActivityId" uuid PRIMARY KEY,
	"Verb" text NOT NULL,
	"SecurityScopeId" integer,
	"SecurityMask" bigint NOT NULL DEFAULT 0,
	"Body" text NOT NULL
);

CREATE TABLE "ActivityStream" (
	"ActivityStreamId" serial PRIMARY KEY,
	"StreamName" text NOT NULL,
	"ActivityId" uuid NOT NULL REFERENCES "Activity" ("ActivityId"),
	"DateOccurred" timestamp NOT NULL,
	UNIQUE ("StreamName", "ActivityId")
);

-- The shape of the key sets kept in a user-defined table variable (KeySetStyle Udtt).
CREATE TABLE dbo."__keyset_r_4_4" (
	"k1" integer, "k2" integer, "k3" integer, "k4" integer,
	"n1" integer, "n2" integer, "n3" integer, "n4" integer,
	"rownum" serial
);
