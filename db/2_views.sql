-- Views the program reads (PostgreSQL 15; names unquoted, columns spelled as the program reads them).

CREATE VIEW vwFASecLogins AS
  SELECT LoginID, LoginName, DispName, Email FROM tblSecLogins;

-- Contact roles with their person: Organisation NULL/'' is the person's own role.
CREATE VIEW vwCtcPRoles AS
  SELECT R.RoleID, P.PersonID, P.LoginID, P.DisplayName, R.RoleName, R.Organisation, R.Title, R.Dept, R.Designation, R.Email1, R.Mobile
  FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID;

CREATE VIEW vwFAAstTypes AS
  SELECT LookupKey, Description, DefaultID FROM tblFALookup WHERE LookupCat = 'ASTTYPE';
CREATE VIEW vwFAAstStatus AS
  SELECT LookupKey, Description, DefaultID FROM tblFALookup WHERE LookupCat = 'ASTSTAT';
CREATE VIEW vwFAFacTypes AS
  SELECT LookupKey, Description, DefaultID FROM tblFALookup WHERE LookupCat = 'FACTYPE';
CREATE VIEW vwFAFacStatus AS
  SELECT LookupKey, Description, DefaultID FROM tblFALookup WHERE LookupCat = 'FACSTAT';

-- A booking's own times (stored DateFrom/DateTo less setup and teardown), lesson type (UDF1) and facility code.
CREATE VIEW vwFAFacBookBase AS
  SELECT FB.FacilityBookingID, FB.FacilityID,
         FB.DateFrom + make_interval(mins => COALESCE(FB.SetupTime, 0)) AS StartDateTime,
         FB.DateTo - make_interval(mins => COALESCE(FB.TeardownTime, 0)) AS EndDateTime,
         FB.ApprovalStatus, FB.BookingType, FB.UDF1 AS BookingSubType, FB.RoomType AS ReqFacType,
         FB.SeatingCapacity AS ReqCapacity, F.Facility AS FacilityCode, FB.RequestedBy,
         COALESCE(FB.ModifiedDate, FB.CreatedDate) AS ModifiedDate
  FROM tblFAFacilityBooking FB LEFT OUTER JOIN tblFAFacilities F ON F.FacilityID = FB.FacilityID;

-- Module lesson bookings with their module, run and class.
CREATE VIEW vwFAFacBookDetailsAll AS
  SELECT FBM.RunCode, FBM.ModuleCode, FBM.ClassCode, FBB.BookingSubType AS Type, FBB.ReqFacType, FBB.ReqCapacity,
         FBB.FacilityBookingID, FBB.FacilityID, FBB.FacilityCode, FBB.ApprovalStatus, FBB.BookingType,
         FBB.StartDateTime, FBB.EndDateTime
  FROM vwFAFacBookBase FBB INNER JOIN tblFAFacilityBookingModules FBM ON FBM.FacilityBookingID = FBB.FacilityBookingID;

-- Status-change notifications for requesters (the program reads RequestedBy..FacilityBookingID by position 0..7).
CREATE VIEW vwFAFacBookingNotifications AS
  SELECT FB.RequestedBy, FB.DateFrom, FB.DateTo, F.Facility AS Venue, LK.Description AS Status, FB.Comments,
         FB.BookingTitle, FB.FacilityBookingID, F.AdminTarget, FB.NotificationStatus, FB.ApprovalStatus, FB.FacilityID
  FROM tblFAFacilityBooking FB
  INNER JOIN tblFAFacilities F ON F.FacilityID = FB.FacilityID
  LEFT OUTER JOIN tblFALookup LK ON LK.LookupCat = 'FBStatus' AND LK.LookupKey = FB.ApprovalStatus;

CREATE VIEW vwFAFacUse AS
  SELECT FU.FacilityUseID, FU.FacilityBookingID, F.Facility, L.DispName, FU.CheckIn, FU.CheckOut, FU.FacilityDue,
         FU.Comments, FU.FacilityID, FU.UserID
  FROM tblFAFacilityUse FU
  LEFT OUTER JOIN tblFAFacilities F ON F.FacilityID = FU.FacilityID
  LEFT OUTER JOIN tblSecLogins L ON L.LoginID = FU.UserID;

CREATE VIEW vwFAAstUse AS
  SELECT AU.AssetUseID, AU.AssetBookingID, A.Asset, L.DispName, AU.DateOut, AU.DateIn, AU.AssetDue,
         AU.Comments, AU.AssetID, AU.UserID
  FROM tblFAAssetUse AU
  LEFT OUTER JOIN tblFAAssets A ON A.AssetID = AU.AssetID
  LEFT OUTER JOIN tblSecLogins L ON L.LoginID = AU.UserID;
