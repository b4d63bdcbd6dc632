-- The procedures of ElviRa's relational store, as PostgreSQL functions. Output parameters come
-- back as the columns of the function's row.

-- Recomputes the effective role and rights of a member in a scope from the role set there.
CREATE FUNCTION "Security_GenerateEffectiveACL"(p_scopeid integer, p_memberid integer) RETURNS void AS $$
	DELETE FROM "EffectiveACL" WHERE "ScopeID" = p_scopeid AND "MemberID" = p_memberid;
	INSERT INTO "EffectiveACL" ("ScopeID", "MemberID", "RoleID", "RightsMask")
		SELECT acl."ScopeID", acl."MemberID", acl."RoleID", role."RightsMask"
		FROM "ScopeMemberACL" acl INNER JOIN "Role_Now" role ON role."ID" = acl."RoleID"
		WHERE acl."ScopeID" = p_scopeid AND acl."MemberID" = p_memberid;
$$ LANGUAGE sql;

-- The 4-byte big-endian ID of a profile name, adding the name when it is new.
CREATE FUNCTION "Profile_ResolveName"(p_name text, OUT p_id bytea) AS $$
BEGIN
	INSERT INTO "ProfileName" ("Name") VALUES (p_name) ON CONFLICT DO NOTHING;
	SELECT int4send("ID") INTO p_id FROM "ProfileName" WHERE "Name" = p_name;
END
$$ LANGUAGE plpgsql;

-- The binary form of a path string: "/a/b" gives the IDs of a and b. NULL when a name is unknown,
-- since nothing can be stored under it then.
CREATE FUNCTION "Profile_PathStrToBin"(p_path text, OUT p_bin bytea) AS $$
DECLARE
	names text[] := string_to_array(p_path, '/');
	nameid integer;
BEGIN
	p_bin := ''::bytea;
	FOR i IN 2 .. coalesce(array_length(names, 1), 0) LOOP
		nameid := NULL;
		SELECT "ID" INTO nameid FROM "ProfileName" WHERE "Name" = names[i];
		IF nameid IS NULL THEN
			p_bin := NULL;
			RETURN;
		END IF;
		p_bin := p_bin || int4send(nameid);
	END LOOP;
END
$$ LANGUAGE plpgsql;

-- The least binary path above every path that starts with the given one.
CREATE FUNCTION dbo."Profile_PathUpperBound"(p_bin bytea) RETURNS bytea AS $$
DECLARE
	n integer := length(p_bin);
BEGIN
	WHILE n > 0 LOOP
		IF get_byte(p_bin, n - 1) < 255 THEN
			RETURN set_byte(substring(p_bin FROM 1 FOR n), n - 1, get_byte(p_bin, n - 1) + 1);
		END IF;
		n := n - 1;
	END LOOP;
	RETURN NULL;
END
$$ LANGUAGE plpgsql;

-- Sets the value at a path; a NULL value removes it.
CREATE FUNCTION "Profile_SaveValue"(p_path bytea, p_value text) RETURNS void AS $$
BEGIN
	IF p_value IS NULL THEN
		DELETE FROM "ProfileValue" WHERE "Path" = p_path;
	ELSE
		INSERT INTO "ProfileValue" ("Path", "Value") VALUES (p_path, p_value)
			ON CONFLICT ("Path") DO UPDATE SET "Value" = excluded."Value";
	END IF;
END
$$ LANGUAGE plpgsql;

-- Removes the values at a path and below it.
CREATE FUNCTION "Profile_DeleteValues"(p_path text) RETURNS void AS $$
DECLARE
	bin bytea := "Profile_PathStrToBin"(p_path);
BEGIN
	DELETE FROM "ProfileValue" WHERE "Path" >= bin AND "Path" < dbo."Profile_PathUpperBound"(bin);
END
$$ LANGUAGE plpgsql;

-- The highest audit the meta stream may read up to.
CREATE FUNCTION dbo."AuditHorizon"(p_auditid integer) RETURNS TABLE ("ID" integer) AS $$
	SELECT max("ID") FROM "Audit";
$$ LANGUAGE sql;
