-- Seed data: lookup rows the program expects, logins, groups, contacts, page access, facilities, assets, a module.

-- ---------------------------------------------------------------- lookups (LookupCat, LookupKey, Description, DefaultID)
INSERT INTO tblFALookup (LookupCat, LookupKey, Description, DefaultID) VALUES
  ('AppSettings', 'FACADMINTARGET', '{Facility Admin}', 1),
  ('AppSettings', 'DEBUGLEVEL', '0', 2),
  -- user-defined fields: LookupKey = UDF number (or range 'n-m'), Description = field name
  ('FBFieldMappings', '1', 'Lesson Type', 1),
  ('FBFieldMappings', '8', 'Room Type', 2),
  ('FMFieldMappings', '1', 'UDF1', 1),
  ('FMFieldMappings', '2', 'UDF2', 2),
  ('FMFieldMappings', '3', 'Area', 3),
  ('FMFieldMappings', '4', 'Exam Capacity', 4),
  ('FBStatus', 'P', 'Pending', 1),
  ('FBStatus', 'A', 'Approved', 2),
  ('FBStatus', 'D', 'Denied', 3),
  ('FBStatus', 'C', 'Cancelled', 4),
  ('FBStatus', 'L', 'Planning', 5),
  ('FBStatus', 'N', 'No-Show', 6),
  ('NOTSTAT', 'N', 'None', 1),
  ('NOTSTAT', 'P', 'Pending', 2),
  ('NOTSTAT', 'S', 'Sent', 3),
  ('NOTSTAT', 'X', 'Cancelled', 4),
  ('FACTYPE', 'All', 'All', 0),
  ('FACTYPE', 'SEM', 'Seminar Room', 1),
  ('FACTYPE', 'LT', 'Lecture Theatre', 2),
  ('FACTYPE', 'MTG', 'Meeting Room', 3),
  ('FACTYPE', 'LAB', 'Computer Lab', 4),
  ('FACSTAT', 'A', 'Available', 1),
  ('FACSTAT', 'I', 'In Use', 2),
  ('FACSTAT', 'X', 'Out of Service', 3),
  ('ASTSTAT', 'A', 'Available', 1),
  ('ASTSTAT', 'I', 'In Store', 2),
  ('ASTSTAT', 'O', 'On Loan', 3),
  ('ASTSTAT', 'X', 'Written Off', 4),
  ('ASTTYPE', 'PROJ', 'Projector', 1),
  ('ASTTYPE', 'LAPTOP', 'Laptop', 2),
  ('ASTTYPE', 'CAM', 'Camera', 3),
  ('ASTTYPE', 'MIC', 'Microphone', 4),
  ('BKPurpose', 'MTG', 'Meeting', 1),
  ('BKPurpose', 'CLS', 'Class', 2),
  ('BKPurpose', 'EVT', 'Event', 3),
  ('BKPurpose', 'EXT', 'External', 4),
  ('BKPurpose', '_', 'Others', 9),
  ('FACGRP', 'ADM', 'Administration', 1),
  ('FACGRP', 'ENG', 'Engineering', 2),
  ('FACGRP', 'BUS', 'Business', 3),
  ('FACLAYOUT', 'CLS', 'Classroom', 1),
  ('FACLAYOUT', 'THR', 'Theatre', 2),
  ('FACLAYOUT', 'UBS', 'U-shape', 3),
  ('FACLAYOUT', 'BNQ', 'Banquet', 4),
  ('EQTYPE', 'AUS', 'Audio System', 1),
  ('EQTYPE', 'MMS', 'Multimedia System', 2),
  ('EQTYPE', 'LNS', 'Laptop', 3),
  ('FBTYPE', 'M', 'One-off booking', 1),
  ('FBTYPE', 'B', 'Block booking', 2),
  ('FBTYPE', 'L', 'Module lesson', 4),
  ('FACSelectLocation', 'Seminar Room SR-1', 'North\B1 Level 1', 1),
  ('FACSelectLocation', 'Lecture Theatre LT-', 'South\A Level G', 2),
  ('AREA', 'North', 'North Campus', 1),
  ('AREA', 'South', 'South Campus', 2),
  ('LESSONTYPE', 'LEC', 'Lecture', 1),
  ('LESSONTYPE', 'TUT', 'Tutorial', 2),
  ('LESSONTYPE', 'LAB', 'Practical', 3);

-- ---------------------------------------------------------------- logins, groups, contacts
INSERT INTO tblSecLogins (LoginID, LoginName, DispName, Email) VALUES
  (1, 'admin', 'Facility Administrator', 'admin@example.org'),
  (2, 'requester', 'Requester One', 'requester@example.org');
SELECT setval(pg_get_serial_sequence('tblseclogins', 'loginid'), 100);

INSERT INTO tblSecGroups (SecGroupID, SecGroupName) VALUES (1, 'Facility Admin'), (2, 'Everyone');
SELECT setval(pg_get_serial_sequence('tblsecgroups', 'secgroupid'), 100);

INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (1, 1), (2, 1), (2, 2);

INSERT INTO tblCtcPersons (PersonID, LoginID, DisplayName) VALUES
  (1, 1, 'Facility Administrator'), (2, 2, 'Requester One');
SELECT setval(pg_get_serial_sequence('tblctcpersons', 'personid'), 100);

INSERT INTO tblCtcRoles (RoleID, PersonID, RoleName, Organisation, Title, Dept, Designation, Mobile, Email1) VALUES
  (1, 1, 'Facility Administrator', NULL, 'Mr', 'Estates', 'Facility Administrator', '91110001', 'admin@example.org'),
  (2, 2, 'Requester One', NULL, 'Ms', 'Finance', 'Officer', '91110002', 'requester@example.org');
SELECT setval(pg_get_serial_sequence('tblctcroles', 'roleid'), 100);

-- Pages Main.aspx shows a tile for when CheckMyAccess(path) finds the login in Target.
INSERT INTO tblAccessLinks (LinkURL, Target) VALUES
  ('/FacAssetMgmt/Facility/AdminFacilityMain.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Facility/AdminFacBookMain3.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/FATracking.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Facility/AdminFacUseHistory.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Asset/AdminAssetMain.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Asset/AdminAstBookMain.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Asset/AdminAstLoanHistory.aspx', '{Facility Admin}'),
  ('/FacAssetMgmt/Facility/UserFacBookMain.aspx', '{Everyone}'),
  ('/FacAssetMgmt/Facility/UserFacilityHistory.aspx', '{Everyone}'),
  ('/FacAssetMgmt/Asset/UserAstBookMain.aspx', '{Everyone}'),
  ('/FacAssetMgmt/Asset/UserAssetHistory.aspx', '{Everyone}');

-- ---------------------------------------------------------------- facilities (0 = unassigned placeholder, nameless: an asset without a location reloads with an empty one), assets
INSERT INTO tblFAFacilities (FacilityID, Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, BookingNotification,
                             Location, Capacity, SeatingCapacity, Details, Owner, Target, AdminTarget, UDF1, UDF2, UDF4, CreatedBy, CreatedDate) VALUES
  (0, '', 'X', 'All', 0, 0, 0, NULL, NULL, NULL, 'Placeholder for bookings without a facility', NULL, '', '{Facility Admin}', NULL, NULL, NULL, 1, '2026-01-01'),
  (1, 'Seminar Room SR-101', 'A', 'SEM', 1, 0, 1, 'North\B1', 30, 30, 'Seminar Room 101', 1, '{Everyone}', '{Facility Admin}', 'North', 'B1', '20', 1, '2026-01-01'),
  (2, 'Seminar Room SR-102', 'A', 'SEM', 1, 0, 0, 'North\B1', 40, 40, 'Seminar Room 102', 1, '{Everyone}', '{Facility Admin}', 'North', 'B1', '25', 1, '2026-01-01'),
  (3, 'Lecture Theatre LT-A', 'A', 'LT', 0, 0, 0, 'South\A', 120, 120, 'Lecture Theatre A', 1, '{Everyone}', '{Facility Admin}', 'South', 'A', '80', 1, '2026-01-01'),
  (4, 'Meeting Room MR-3', 'A', 'MTG', 0, 1, 0, 'South\A', 10, 10, 'Meeting Room 3 (approves automatically)', 1, '{Everyone}', '{Facility Admin}', 'South', 'A', NULL, 1, '2026-01-01');
SELECT setval(pg_get_serial_sequence('tblfafacilities', 'facilityid'), 100);

INSERT INTO tblFAAssets (AssetID, Asset, AssetQty, AssetStatus, AssetType, CanAssign, AutoApprove, FacilityID, DateIn, RefDoc,
                         Item, Details, Target, AdminTarget, UnitCost, CreatedBy, CreatedDate) VALUES
  (1, 'A0001', 1, 'A', 'PROJ', 1, 0, 1, '2026-01-05', 'PO-1001', 'Projector', 'Ceiling projector', '{Everyone}', '{Facility Admin}', 1200, 1, '2026-01-05'),
  (2, 'A0002', 1, 'I', 'LAPTOP', 1, 0, NULL, '2026-01-05', 'PO-1001', 'Laptop', 'Loan laptop', '{Everyone}', '{Facility Admin}', 900, 1, '2026-01-05'),
  (3, 'A0003', 1, 'I', 'CAM', 1, 1, NULL, '2026-02-10', 'PO-1002', 'Camera', 'Video camera', '{Everyone}', '{Facility Admin}', 650, 1, '2026-02-10');
SELECT setval(pg_get_serial_sequence('tblfaassets', 'assetid'), 100);

-- ---------------------------------------------------------------- course modules
INSERT INTO tblFAModulesLookup (ModuleCode, RunCode, ModuleTitle, Classes, StartDate, EndDate, BookingRemarks) VALUES
  ('MOD101', 'R2027A', 'Introduction to Facilities', 'C1,C2', '2027-01-04', '2027-04-30', 'Projector needed');
