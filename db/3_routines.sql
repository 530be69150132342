-- Functions and procedures the program calls (PostgreSQL 15). Procedures are functions returning their OUTPUT
-- parameters as one row (the SQL Server stand-in turns EXEC ... OUTPUT; SELECT @x into SELECT ... FROM proc(...)).
-- Values the callers send as N'..' text arrive as text and are converted here; bare numbers arrive as integers.
-- Booking status codes: P pending, A approved, D denied, C cancelled, L layout/planning, N no-show.

-- ---------------------------------------------------------------- helpers
-- Text to integer; NULL when empty or not a whole number.
CREATE FUNCTION fa_int(p text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN p ~ '^\s*-?[0-9]{1,9}\s*$' THEN trim(p)::integer END
$$;

-- Text to timestamp; NULL when empty or not a date.
CREATE FUNCTION fa_ts(p text) RETURNS timestamp LANGUAGE plpgsql STABLE AS $$
BEGIN
  IF p IS NULL OR trim(p) = '' THEN RETURN NULL; END IF;
  RETURN p::timestamp;
EXCEPTION WHEN others THEN
  RETURN NULL;
END $$;

CREATE FUNCTION fa_fmt(d timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char(d, 'FMDD Mon YYYY HH24:MI')
$$;

-- True when a brace list such as '{Requester One}{Everyone}' names the login's display name or one of its groups.
CREATE FUNCTION fa_in_target(p_loginid integer, p_target text) RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT COALESCE(p_target, '') <> '' AND EXISTS (
    SELECT 1 FROM (
      SELECT DispName::text AS n FROM tblSecLogins WHERE LoginID = p_loginid
      UNION ALL
      SELECT G.SecGroupName::text FROM tblSecGroupPersons GP
        INNER JOIN tblSecGroups G ON G.SecGroupID = GP.SecGroupID WHERE GP.LoginID = p_loginid
    ) t WHERE strpos(lower(p_target), lower('{' || t.n || '}')) > 0)
$$;

-- True for overall facility admins (tblFALookup AppSettings FACADMINTARGET) and for the facility's AdminTarget.
CREATE FUNCTION fa_is_admin(p_loginid integer, p_facilityid integer) RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT fa_in_target(p_loginid, COALESCE((SELECT Description FROM tblFALookup
                                            WHERE LookupCat = 'AppSettings' AND LookupKey = 'FACADMINTARGET'), '{Facility Admin}'))
      OR fa_in_target(p_loginid, (SELECT AdminTarget FROM tblFAFacilities WHERE FacilityID = p_facilityid))
$$;

-- Other bookings of the facility that overlap [p_from, p_to) (approved, and pending when asked), one line each, as
-- CheckFacBookSlot lists them; NULL when the slot is free.
CREATE FUNCTION fa_clashes(p_facilityid integer, p_from timestamp, p_to timestamp, p_exclid integer, p_pending boolean)
RETURNS text LANGUAGE sql STABLE AS $$
  SELECT string_agg('BookingID: ' || FB.FacilityBookingID || ', '
                    || CASE FB.ApprovalStatus WHEN 'A' THEN 'booked' ELSE 'pending booking' END
                    || ' By: ' || COALESCE(L.DispName::text, '') || ', Period: ' || fa_fmt(FB.DateFrom) || ' - ' || fa_fmt(FB.DateTo),
                    E'\n' ORDER BY FB.DateFrom, FB.FacilityBookingID)
  FROM tblFAFacilityBooking FB LEFT OUTER JOIN tblSecLogins L ON L.LoginID = FB.RequestedBy
  WHERE FB.FacilityID = p_facilityid AND p_facilityid > 0
    AND FB.DateFrom < p_to AND FB.DateTo > p_from
    AND FB.FacilityBookingID <> COALESCE(p_exclid, 0)
    AND (FB.ApprovalStatus = 'A' OR (p_pending AND FB.ApprovalStatus = 'P'))
$$;

-- ---------------------------------------------------------------- scalar functions
-- Clashes of one booking with the other approved or pending bookings of its facility; NULL when none
-- (or when the booking holds no slot: no facility, cancelled or denied).
CREATE FUNCTION fnFA_GetFacBookClash_All(p_id integer) RETURNS text LANGUAGE sql STABLE AS $$
  SELECT fa_clashes(FB.FacilityID, FB.DateFrom, FB.DateTo, FB.FacilityBookingID, true)
  FROM tblFAFacilityBooking FB
  WHERE FB.FacilityBookingID = p_id AND FB.FacilityID > 0 AND FB.ApprovalStatus NOT IN ('C', 'D')
$$;

-- Number of the login's bookings in a status, optionally starting in [p_from, p_to) (dates as text, '' = open).
CREATE FUNCTION fnFA_GetCountFacStatusByDate(p_loginid integer, p_status text, p_from text, p_to text)
RETURNS integer LANGUAGE sql STABLE AS $$
  SELECT count(*)::integer FROM tblFAFacilityBooking
  WHERE RequestedBy = p_loginid AND ApprovalStatus = p_status
    AND (fa_ts(p_from) IS NULL OR DateFrom >= fa_ts(p_from))
    AND (fa_ts(p_to) IS NULL OR DateFrom < fa_ts(p_to))
$$;

-- Confirmation text shown before a requester cancels: the refund that applies at this time.
CREATE FUNCTION fnFA_GetFacBookCancellationRefund(p_id integer) RETURNS text LANGUAGE sql STABLE AS $$
  SELECT 'Cancel booking ' || FB.FacilityBookingID || ' (' || fa_fmt(FB.DateFrom) || ')? '
         || CASE WHEN FB.DateFrom - localtimestamp >= interval '7 days' THEN 'Cancelled 7 days or more ahead: full refund.'
                 WHEN FB.DateFrom - localtimestamp >= interval '2 days' THEN 'Cancelled 2 to 7 days ahead: 50% refund.'
                 ELSE 'Cancelled less than 2 days ahead: no refund.' END
  FROM tblFAFacilityBooking FB WHERE FB.FacilityBookingID = p_id
$$;

-- 1 = overall facility admin or admin of this facility (the booking form's admin rows), 2 = ordinary user
-- (booking type kept for the call shape).
CREATE FUNCTION fnFA_GetUserPermissionLevel(p_loginid integer, p_facilityid text, p_bookingtype text)
RETURNS integer LANGUAGE sql STABLE AS $$
  SELECT CASE WHEN fa_is_admin(p_loginid, fa_int(p_facilityid)) THEN 1 ELSE 2 END
$$;

-- Checks a booking slot before it is saved; '' when it may be saved, else the reasons (HTML lines).
CREATE FUNCTION fnFA_CheckBooking(p_from text, p_till text, p_loginid integer, p_facilityid integer,
                                  p_bookingid integer, p_bookingtype text)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
  v_from timestamp := fa_ts(p_from);
  v_till timestamp := fa_ts(p_till);
  v_clash text;
BEGIN
  IF v_from IS NULL OR v_till IS NULL THEN
    RETURN 'Please give a valid start and end date and time.<br>';
  END IF;
  IF v_from >= v_till THEN
    RETURN 'The booking must end after it starts.<br>';
  END IF;
  IF v_till <= localtimestamp AND NOT fa_is_admin(p_loginid, p_facilityid) THEN
    RETURN 'Cannot make bookings that have fully passed.<br>';
  END IF;
  v_clash := fa_clashes(p_facilityid, v_from, v_till, p_bookingid, true);
  IF v_clash IS NOT NULL THEN
    RETURN 'The facility is not available for this period:<br>' || replace(v_clash, E'\n', '<br>') || '<br>';
  END IF;
  RETURN '';
END $$;

-- ---------------------------------------------------------------- term tables
-- Timetable of a run's modules ('{M1},{M2}'): one row a day, lessons before noon, afternoon, evening.
-- p_all = 1 also lists cancelled and denied lessons.
CREATE FUNCTION fnFA_GenTermTable(p_start text, p_end text, p_run text, p_modules text, p_all integer)
RETURNS TABLE (Day text, Date text, Morning text, Afternoon text, Evening text) LANGUAGE sql STABLE AS $$
  WITH days AS (
    SELECT d::timestamp AS d FROM generate_series(fa_ts(p_start), fa_ts(p_end), interval '1 day') d
  ), lessons AS (
    SELECT DISTINCT FBB.FacilityBookingID, FBB.StartDateTime, FBB.EndDateTime,
           FBM.ModuleCode || ' ' || FBM.ClassCode || ' ' || to_char(FBB.StartDateTime, 'HH24:MI') || '-'
             || to_char(FBB.EndDateTime, 'HH24:MI') || CASE WHEN FBB.FacilityID > 0 THEN ' ' || FBB.FacilityCode ELSE '' END
             || COALESCE(' (' || NULLIF(FBB.BookingSubType, '') || ')', '') AS Txt
    FROM vwFAFacBookBase FBB INNER JOIN tblFAFacilityBookingModules FBM ON FBM.FacilityBookingID = FBB.FacilityBookingID
    WHERE FBM.RunCode = p_run AND strpos(lower(p_modules), lower('{' || FBM.ModuleCode || '}')) > 0
      AND (p_all = 1 OR FBB.ApprovalStatus NOT IN ('C', 'D'))
  )
  SELECT to_char(days.d, 'Dy'), to_char(days.d, 'YYYY-MM-DD'),
         (SELECT string_agg(Txt, E'\r\n' ORDER BY StartDateTime) FROM lessons
           WHERE StartDateTime::date = days.d::date AND StartDateTime::time < '12:00'),
         (SELECT string_agg(Txt, E'\r\n' ORDER BY StartDateTime) FROM lessons
           WHERE StartDateTime::date = days.d::date AND StartDateTime::time >= '12:00' AND StartDateTime::time < '17:00'),
         (SELECT string_agg(Txt, E'\r\n' ORDER BY StartDateTime) FROM lessons
           WHERE StartDateTime::date = days.d::date AND StartDateTime::time >= '17:00')
  FROM days ORDER BY days.d
$$;

-- Fills the session temp table p_name (Day, Date, one column per 'HH:MM-HH:MM' slot) with the approved and pending
-- bookings of every facility overlapping each slot of each day; returns the number of rows.
CREATE FUNCTION spFA_GenTermTable(p_name text, p_start text, p_end text, p_slots text)
RETURNS integer LANGUAGE plpgsql SET client_min_messages = warning AS $$
DECLARE
  v_slots text[] := ARRAY(SELECT trim(s) FROM unnest(string_to_array(p_slots, ',')) s WHERE trim(s) <> '');
  v_slot text;
  v_cols text := '';
  v_vals text := '';
  v_rows integer;
BEGIN
  EXECUTE format('DROP TABLE IF EXISTS pg_temp.%I', lower(p_name));
  FOREACH v_slot IN ARRAY v_slots LOOP
    v_cols := v_cols || format(', %I citext', v_slot);
    v_vals := v_vals || format(
      ', (SELECT string_agg(F.Facility || '': '' || COALESCE(FB.BookingTitle, '''')'
      || ' || CASE WHEN FB.ApprovalStatus = ''P'' THEN '' (Pending)'' ELSE '''' END, E''\r\n'' ORDER BY F.Facility)'
      || ' FROM tblFAFacilityBooking FB INNER JOIN tblFAFacilities F ON F.FacilityID = FB.FacilityID'
      || ' WHERE FB.ApprovalStatus IN (''A'', ''P'') AND FB.FacilityID > 0'
      || ' AND FB.DateFrom < d + %L::time AND FB.DateTo > d + %L::time)',
      split_part(v_slot, '-', 2), split_part(v_slot, '-', 1));
  END LOOP;
  EXECUTE format('CREATE TEMP TABLE %I (Day citext, Date citext%s)', lower(p_name), v_cols);
  EXECUTE format('INSERT INTO %I SELECT to_char(d, ''Dy''), to_char(d, ''FMDD Mon YYYY'')%s'
                 || ' FROM generate_series($1, $2, interval ''1 day'') AS g(d)', lower(p_name), v_vals)
    USING fa_ts(p_start), fa_ts(p_end);
  GET DIAGNOSTICS v_rows = ROW_COUNT;
  RETURN v_rows;
END $$;

-- ---------------------------------------------------------------- booking procedures
-- Approves a pending, planning or denied booking when the login administers its facility, or the facility
-- approves automatically, and no approved booking of that facility overlaps it.
CREATE FUNCTION spFA_FacBooking_Approve(p_id integer, p_loginid integer, p_comments text)
RETURNS TABLE (Success integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  b tblFAFacilityBooking%ROWTYPE;
  v_clash text;
BEGIN
  SELECT * INTO b FROM tblFAFacilityBooking WHERE FacilityBookingID = p_id;
  IF NOT FOUND THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' does not exist.'; RETURN;
  END IF;
  IF NOT fa_is_admin(p_loginid, b.FacilityID)
     AND (SELECT AutoApprove FROM tblFAFacilities WHERE FacilityID = b.FacilityID) IS DISTINCT FROM 1 THEN
    RETURN QUERY SELECT 0, 'You are not an administrator of the facility of booking ' || p_id || '.'; RETURN;
  END IF;
  IF b.ApprovalStatus IN ('A', 'N') THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is already approved.'; RETURN;
  END IF;
  IF b.ApprovalStatus NOT IN ('P', 'L', 'D') THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is cancelled and cannot be approved.'; RETURN;
  END IF;
  IF b.FacilityID <= 0 THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' has no facility assigned; assign one before approving.'; RETURN;
  END IF;
  v_clash := fa_clashes(b.FacilityID, b.DateFrom, b.DateTo, p_id, false);
  IF v_clash IS NOT NULL THEN
    RETURN QUERY SELECT 0, 'BookingID: ' || p_id || ' clashes with the following other bookings - ' || E'\n' || v_clash; RETURN;
  END IF;
  UPDATE tblFAFacilityBooking
     SET ApprovalStatus = 'A', ProcessedBy = p_loginid, ProcessedDate = localtimestamp,
         Comments = COALESCE(NULLIF(p_comments, ''), Comments), NotificationStatus = 'P',
         ModifiedBy = p_loginid, ModifiedDate = localtimestamp
   WHERE FacilityBookingID = p_id;
  RETURN QUERY SELECT 1, 'Booking ' || p_id || ' approved.';
END $$;

-- Denies a pending, planning or approved booking when the login administers its facility.
CREATE FUNCTION spFA_FacBooking_Reject(p_id integer, p_loginid integer, p_comments text)
RETURNS TABLE (Success integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  b tblFAFacilityBooking%ROWTYPE;
BEGIN
  SELECT * INTO b FROM tblFAFacilityBooking WHERE FacilityBookingID = p_id;
  IF NOT FOUND THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' does not exist.'; RETURN;
  END IF;
  IF NOT fa_is_admin(p_loginid, b.FacilityID) THEN
    RETURN QUERY SELECT 0, 'You are not an administrator of the facility of booking ' || p_id || '.'; RETURN;
  END IF;
  IF b.ApprovalStatus = 'D' THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is already rejected.'; RETURN;
  END IF;
  IF b.ApprovalStatus NOT IN ('P', 'L', 'A') THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is cancelled and cannot be rejected.'; RETURN;
  END IF;
  UPDATE tblFAFacilityBooking
     SET ApprovalStatus = 'D', ProcessedBy = p_loginid, ProcessedDate = localtimestamp,
         Comments = COALESCE(NULLIF(p_comments, ''), Comments), NotificationStatus = 'P',
         ModifiedBy = p_loginid, ModifiedDate = localtimestamp
   WHERE FacilityBookingID = p_id;
  RETURN QUERY SELECT 1, 'Booking ' || p_id || ' rejected.';
END $$;

-- Cancels a booking for its requester (not once it has fully passed) or for an admin of its facility.
CREATE FUNCTION spFA_FacBooking_Cancel(p_id integer, p_loginid integer)
RETURNS TABLE (Success integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  b tblFAFacilityBooking%ROWTYPE;
  v_admin boolean;
BEGIN
  SELECT * INTO b FROM tblFAFacilityBooking WHERE FacilityBookingID = p_id;
  IF NOT FOUND THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' does not exist.'; RETURN;
  END IF;
  v_admin := fa_is_admin(p_loginid, b.FacilityID);
  IF NOT v_admin AND p_loginid IS DISTINCT FROM b.RequestedBy AND p_loginid IS DISTINCT FROM b.CreatedBy THEN
    RETURN QUERY SELECT 0, 'Only the requester or a facility administrator can cancel booking ' || p_id || '.'; RETURN;
  END IF;
  IF b.ApprovalStatus = 'C' THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is already cancelled.'; RETURN;
  END IF;
  IF b.ApprovalStatus = 'D' THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' was rejected and cannot be cancelled.'; RETURN;
  END IF;
  IF NOT v_admin AND b.DateTo <= localtimestamp THEN
    RETURN QUERY SELECT 0, 'Cannot cancel bookings that have fully passed.'; RETURN;
  END IF;
  UPDATE tblFAFacilityBooking
     SET ApprovalStatus = 'C',
         NotificationStatus = CASE WHEN p_loginid IS DISTINCT FROM b.RequestedBy THEN 'P' ELSE NotificationStatus END,
         ModifiedBy = p_loginid, ModifiedDate = localtimestamp
   WHERE FacilityBookingID = p_id;
  RETURN QUERY SELECT 1, 'Booking ' || p_id || ' cancelled.';
END $$;

-- Moves a pending booking to another facility the login administers, when no approved booking there overlaps it.
CREATE FUNCTION spFA_FacBooking_Assign(p_id integer, p_loginid integer, p_facilityid integer)
RETURNS TABLE (Success integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  b tblFAFacilityBooking%ROWTYPE;
  v_fac citext;
  v_clash text;
BEGIN
  SELECT * INTO b FROM tblFAFacilityBooking WHERE FacilityBookingID = p_id;
  IF NOT FOUND THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' does not exist.'; RETURN;
  END IF;
  SELECT Facility INTO v_fac FROM tblFAFacilities WHERE FacilityID = p_facilityid AND FacilityID > 0;
  IF v_fac IS NULL THEN
    RETURN QUERY SELECT 0, 'Facility ' || p_facilityid || ' does not exist.'; RETURN;
  END IF;
  IF NOT fa_is_admin(p_loginid, p_facilityid) THEN
    RETURN QUERY SELECT 0, 'You are not an administrator of ' || v_fac || '.'; RETURN;
  END IF;
  IF b.ApprovalStatus <> 'P' THEN
    RETURN QUERY SELECT 0, 'Only pending bookings can be assigned; booking ' || p_id || ' is not pending.'; RETURN;
  END IF;
  v_clash := fa_clashes(p_facilityid, b.DateFrom, b.DateTo, p_id, false);
  IF v_clash IS NOT NULL THEN
    RETURN QUERY SELECT 0, v_fac || ' is not available for booking ' || p_id || ':' || E'\n' || v_clash; RETURN;
  END IF;
  UPDATE tblFAFacilityBooking SET FacilityID = p_facilityid, ModifiedBy = p_loginid, ModifiedDate = localtimestamp
   WHERE FacilityBookingID = p_id;
  RETURN QUERY SELECT 1, 'Booking ' || p_id || ' assigned to ' || v_fac || '.';
END $$;

-- Reasons a booking slot cannot be saved ('' = none): facility, dates, past, the login's access, overlaps
-- with approved or pending bookings. Dates are the padded ones (setup and teardown included).
CREATE FUNCTION fa_booking_problem(p_facilityid integer, p_from timestamp, p_to timestamp, p_loginid integer, p_exclid integer)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
  f tblFAFacilities%ROWTYPE;
  v_clash text;
BEGIN
  SELECT * INTO f FROM tblFAFacilities WHERE FacilityID = p_facilityid AND FacilityID > 0;
  IF NOT FOUND THEN RETURN 'Please choose a facility.'; END IF;
  IF p_from IS NULL OR p_to IS NULL THEN RETURN 'Please give a valid start and end date and time.'; END IF;
  IF p_from >= p_to THEN RETURN 'The booking must end after it starts.'; END IF;
  IF NOT fa_is_admin(p_loginid, p_facilityid) THEN
    IF p_to <= localtimestamp THEN RETURN 'Cannot make bookings that have fully passed.'; END IF;
    IF NOT fa_in_target(p_loginid, f.Target) THEN RETURN 'You may not book ' || f.Facility || '.'; END IF;
  END IF;
  v_clash := fa_clashes(p_facilityid, p_from, p_to, p_exclid, true);
  IF v_clash IS NOT NULL THEN
    RETURN f.Facility || ' is not available for this period:' || E'\n' || v_clash;
  END IF;
  RETURN '';
END $$;

-- Saves a new booking request (JSON.ashx GetBooking). Approved at once when an admin asks for it (SetApprove = 1)
-- or the facility approves automatically, else pending. Returns the new ID (0 when refused) and a message.
CREATE FUNCTION spFA_FacNewBooking(
  p_type text, p_facilityid text, p_from text, p_till text, p_setup text, p_teardown text,
  p_title text, p_purpose text, p_equip text, p_reqcomments text, p_comments text, p_roomtype text, p_area text,
  p_capacity integer, p_mobile text, p_email text,
  p_cd1 text, p_cd2 text, p_cd3 text, p_cd4 text, p_cd5 text, p_cd6 text, p_cd7 text,
  p_notifyrequestor text, p_notifyother1 text, p_notifyother2 text,
  p_othername1 text, p_otheremail1 text, p_othermobile1 text, p_othername2 text, p_otheremail2 text, p_othermobile2 text,
  p_requestdate timestamp, p_requestedby integer, p_loginid integer, p_setapprove integer)
RETURNS TABLE (MasterFacBookingID integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  v_fac integer := fa_int(p_facilityid);
  v_setup integer := COALESCE(fa_int(p_setup), 0);
  v_teardown integer := COALESCE(fa_int(p_teardown), 0);
  v_from timestamp := fa_ts(p_from) - make_interval(mins => COALESCE(fa_int(p_setup), 0));
  v_to timestamp := fa_ts(p_till) + make_interval(mins => COALESCE(fa_int(p_teardown), 0));
  v_requester integer := COALESCE(NULLIF(p_requestedby, 0), p_loginid);
  v_problem text;
  v_status text := 'P';
  v_id integer;
BEGIN
  v_problem := fa_booking_problem(v_fac, v_from, v_to, p_loginid, 0);
  IF v_problem <> '' THEN
    RETURN QUERY SELECT 0, v_problem; RETURN;
  END IF;
  IF (p_setapprove = 1 AND fa_is_admin(p_loginid, v_fac))
     OR (SELECT AutoApprove FROM tblFAFacilities WHERE FacilityID = v_fac) = 1 THEN
    v_status := 'A';
  END IF;
  INSERT INTO tblFAFacilityBooking (FacilityID, DateFrom, DateTo, RequestDate, RequestedBy, RequestComments,
      ApprovalStatus, ProcessedDate, ProcessedBy, Comments, NotificationStatus, BookingTitle, RoomType, Area,
      SeatingCapacity, Purpose, EquipmentRequest, SetupTime, TeardownTime, BookingType,
      CustomData1, CustomData2, CustomData3, CustomData4, CustomData5, CustomData6, CustomData7,
      NotifyRequestor, NotifyOther1, NotifyOther2, OtherName1, OtherEmail1, OtherMobile1, OtherName2, OtherEmail2, OtherMobile2,
      CreatedBy, CreatedDate)
  VALUES (v_fac, v_from, v_to, COALESCE(p_requestdate, localtimestamp), v_requester, p_reqcomments,
      v_status, CASE WHEN v_status = 'A' THEN localtimestamp END, CASE WHEN v_status = 'A' THEN p_loginid END,
      NULLIF(p_comments, ''), CASE WHEN v_status = 'A' THEN 'P' ELSE 'N' END, p_title, NULLIF(p_roomtype, ''), NULLIF(p_area, ''),
      p_capacity, NULLIF(p_purpose, ''), p_equip, v_setup, v_teardown, COALESCE(NULLIF(p_type, ''), 'M'),
      p_cd1, p_cd2, p_cd3, p_cd4, p_cd5, p_cd6, p_cd7,
      p_notifyrequestor, p_notifyother1, p_notifyother2, p_othername1, p_otheremail1, p_othermobile1,
      p_othername2, p_otheremail2, p_othermobile2, p_loginid, localtimestamp)
  RETURNING FacilityBookingID INTO v_id;
  -- The requester's contact details go to the requester's own (personal) contact role.
  UPDATE tblCtcRoles R SET Mobile = COALESCE(NULLIF(p_mobile, ''), R.Mobile), Email1 = COALESCE(NULLIF(p_email, ''), R.Email1)
   FROM tblCtcPersons P
   WHERE P.PersonID = R.PersonID AND P.LoginID = v_requester AND COALESCE(R.Organisation, '') = ''
     AND (COALESCE(p_mobile, '') <> '' OR COALESCE(p_email, '') <> '');
  RETURN QUERY SELECT v_id, 'Booking ' || v_id || ' saved'
                            || CASE WHEN v_status = 'A' THEN ' and approved.' ELSE ', pending approval.' END;
END $$;

-- Changes a booking (JSON.ashx UpdateFacBooking) for its requester or an admin of its facility, under the same
-- checks as a new booking (its own slot excluded). A requester's change goes back to pending unless the facility
-- approves automatically; an admin's keeps the status, or approves with SetApprove = 1.
CREATE FUNCTION spFA_FacUpdBooking(
  p_id integer, p_type text, p_facilityid text, p_from text, p_till text, p_setup text, p_teardown text,
  p_title text, p_purpose text, p_equip text, p_reqcomments text, p_comments text, p_roomtype text, p_area text,
  p_capacity integer,
  p_cd1 text, p_cd2 text, p_cd3 text, p_cd4 text, p_cd5 text, p_cd6 text, p_cd7 text,
  p_notifyrequestor text, p_notifyother1 text, p_notifyother2 text,
  p_othername1 text, p_otheremail1 text, p_othermobile1 text, p_othername2 text, p_otheremail2 text, p_othermobile2 text,
  p_requestedby integer, p_loginid integer, p_setapprove integer)
RETURNS TABLE (Success integer, ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE
  b tblFAFacilityBooking%ROWTYPE;
  v_fac integer := fa_int(p_facilityid);
  v_from timestamp := fa_ts(p_from) - make_interval(mins => COALESCE(fa_int(p_setup), 0));
  v_to timestamp := fa_ts(p_till) + make_interval(mins => COALESCE(fa_int(p_teardown), 0));
  v_admin boolean;
  v_problem text;
  v_status text;
BEGIN
  SELECT * INTO b FROM tblFAFacilityBooking WHERE FacilityBookingID = p_id;
  IF NOT FOUND THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' does not exist.'; RETURN;
  END IF;
  v_admin := fa_is_admin(p_loginid, b.FacilityID) OR fa_is_admin(p_loginid, v_fac);
  IF NOT v_admin AND p_loginid IS DISTINCT FROM b.RequestedBy AND p_loginid IS DISTINCT FROM b.CreatedBy THEN
    RETURN QUERY SELECT 0, 'Only the requester or a facility administrator can change booking ' || p_id || '.'; RETURN;
  END IF;
  IF b.ApprovalStatus IN ('C', 'D') THEN
    RETURN QUERY SELECT 0, 'Booking ' || p_id || ' is ' || CASE b.ApprovalStatus WHEN 'C' THEN 'cancelled' ELSE 'rejected' END
                           || ' and cannot be changed.'; RETURN;
  END IF;
  v_problem := fa_booking_problem(v_fac, v_from, v_to, p_loginid, p_id);
  IF v_problem <> '' THEN
    RETURN QUERY SELECT 0, v_problem; RETURN;
  END IF;
  v_status := CASE WHEN p_setapprove = 1 AND v_admin THEN 'A'
                   WHEN v_admin THEN b.ApprovalStatus
                   WHEN (SELECT AutoApprove FROM tblFAFacilities WHERE FacilityID = v_fac) = 1 THEN 'A'
                   ELSE 'P' END;
  UPDATE tblFAFacilityBooking
     SET FacilityID = v_fac, DateFrom = v_from, DateTo = v_to, RequestedBy = COALESCE(NULLIF(p_requestedby, 0), RequestedBy),
         RequestComments = p_reqcomments, Comments = COALESCE(NULLIF(p_comments, ''), Comments),
         ApprovalStatus = v_status,
         ProcessedDate = CASE WHEN v_status = 'A' AND b.ApprovalStatus <> 'A' THEN localtimestamp ELSE ProcessedDate END,
         ProcessedBy = CASE WHEN v_status = 'A' AND b.ApprovalStatus <> 'A' THEN p_loginid ELSE ProcessedBy END,
         NotificationStatus = CASE WHEN v_status <> b.ApprovalStatus THEN 'P' ELSE NotificationStatus END,
         BookingTitle = p_title, RoomType = COALESCE(NULLIF(p_roomtype, ''), RoomType), Area = COALESCE(NULLIF(p_area, ''), Area),
         SeatingCapacity = p_capacity, Purpose = NULLIF(p_purpose, ''), EquipmentRequest = p_equip,
         SetupTime = COALESCE(fa_int(p_setup), 0), TeardownTime = COALESCE(fa_int(p_teardown), 0),
         BookingType = COALESCE(NULLIF(p_type, ''), BookingType),
         CustomData1 = p_cd1, CustomData2 = p_cd2, CustomData3 = p_cd3, CustomData4 = p_cd4,
         CustomData5 = p_cd5, CustomData6 = p_cd6, CustomData7 = p_cd7,
         NotifyRequestor = p_notifyrequestor, NotifyOther1 = p_notifyother1, NotifyOther2 = p_notifyother2,
         OtherName1 = p_othername1, OtherEmail1 = p_otheremail1, OtherMobile1 = p_othermobile1,
         OtherName2 = p_othername2, OtherEmail2 = p_otheremail2, OtherMobile2 = p_othermobile2,
         ModifiedBy = p_loginid, ModifiedDate = localtimestamp
   WHERE FacilityBookingID = p_id;
  RETURN QUERY SELECT 1, 'Booking ' || p_id || ' updated'
                         || CASE v_status WHEN 'A' THEN ' (approved).' WHEN 'P' THEN ', pending approval.' ELSE '.' END;
END $$;
