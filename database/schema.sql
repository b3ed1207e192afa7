-- Spread: MariaDB schema (tables, the function isvalidemail, stored procedures, seed data).
-- Procedures keep the names and parameter names the code uses (without "@"); the SQL Server
-- stand-in calls them by name. Load into a fresh database, e.g. `mariadb < schema.sql`.
-- Inside a procedure an unqualified name equal to a parameter means the parameter, so table
-- columns are always written with a table alias.

CREATE DATABASE IF NOT EXISTS spread CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE spread;
ALTER DATABASE spread CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

-- ---------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------

-- Status names of users, subscribers and subscription categories (ids do not collide).
CREATE TABLE NewsLetterSystem_Status (
  status_id int NOT NULL PRIMARY KEY,
  status varchar(50) NOT NULL
);

-- Status names of campaigns (0 Deleted, 1 Sent, 2 Draft, 3 Pause, 4 Sending, 5 Waiting).
CREATE TABLE NewsLetterSystem_CampaignStatus (
  status_id int NOT NULL PRIMARY KEY,
  status varchar(50) NOT NULL
);

-- Accounts. The login name is Email; Password holds SpreadSecurity.Encrypt (MD5, "XX-XX-...").
CREATE TABLE Users (
  UserID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name varchar(255) NULL,
  Email varchar(255) NOT NULL,
  Password varchar(100) NULL,
  status_id int NOT NULL DEFAULT 1,
  date_registered datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  first_name varchar(255) NULL,
  middle_name varchar(255) NULL,
  last_name varchar(255) NULL,
  company_name varchar(255) NULL,
  job_title varchar(255) NULL,
  telephone_no varchar(100) NULL,
  fax varchar(100) NULL,
  web_address varchar(500) NOT NULL DEFAULT '',
  address1 varchar(255) NULL,
  address2 varchar(255) NULL,
  address3 varchar(255) NULL,
  city varchar(255) NULL,
  us_state varchar(255) NULL,
  international_state varchar(255) NULL,
  zip_postal_code varchar(50) NULL,
  country_id int NULL,
  ServerGroup int NULL,            -- SMTP server group of the owner; NULL = per subscriber
  UNIQUE KEY UX_Users_Email (Email)
);

CREATE TABLE Roles (
  RoleID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  RoleName varchar(50) NOT NULL,
  UNIQUE KEY UX_Roles_RoleName (RoleName)
);

CREATE TABLE UserRoles (
  UserID int NOT NULL,
  RoleID int NOT NULL,
  PRIMARY KEY (UserID, RoleID)
);

CREATE TABLE Announcements (
  ItemID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ModuleID int NOT NULL DEFAULT 0,
  CreatedByUser varchar(100) NULL,
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Title varchar(150) NULL,
  MoreLink varchar(150) NULL,
  MobileMoreLink varchar(150) NULL,
  ExpireDate datetime NULL,
  Description varchar(2000) NULL
);

-- Per-user options; double_opt_in is int 0/1 (a bit would reach VB as True = -1).
CREATE TABLE NewsLetterSystem_UserOption (
  user_id int NOT NULL PRIMARY KEY,
  double_opt_in int NOT NULL DEFAULT 0,
  language varchar(20) NULL
);

-- Verified sender e-mails; a repeat must fail on the PRIMARY KEY.
CREATE TABLE NewsLetterSystem_UserEmail (
  user_id int NOT NULL,
  user_email varchar(255) NOT NULL,
  PRIMARY KEY (user_id, user_email)
);

CREATE TABLE NewsLetterSystem_UserSignature (
  user_id int NOT NULL,
  user_signature_name varchar(255) NOT NULL,
  user_signature text NOT NULL,
  user_email varchar(255) NOT NULL,
  PRIMARY KEY (user_id, user_signature_name)
);

-- Countries; no row 0 (0 = none on subscribers).
CREATE TABLE NewsLetterSystem_Country (
  country_id int NOT NULL PRIMARY KEY,
  country varchar(100) NOT NULL,
  UNIQUE KEY UX_Country_country (country)
);

-- Subscription categories ("subscriptions" in the UI): 0 Deleted, 1 Active, 5 Invisible.
CREATE TABLE NewsLetterSystem_Category (
  category_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  category_name varchar(255) NOT NULL,
  category_parent_id int NOT NULL DEFAULT 0,
  user_id int NOT NULL,
  description text NULL,
  status_id int NOT NULL DEFAULT 1,
  KEY IX_Category_user (user_id)
);

-- Subscribers of one owner (user_id). No unique e-mail: a permanently deleted (7) address is
-- added again as a new row. status_id takes negative values during the upload (-category_id).
CREATE TABLE NewsLetterSystem_Subscriber (
  subscriber_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  user_id int NOT NULL,
  subscriber_email varchar(255) NOT NULL,
  status_id int NOT NULL,
  subscriber_date_added datetime NULL,
  first_name varchar(255) NULL,
  middle_name varchar(255) NULL,
  last_name varchar(255) NULL,
  job_title varchar(255) NULL,
  company_name varchar(255) NULL,
  home_phone varchar(100) NULL,
  address1 varchar(255) NULL,
  address2 varchar(255) NULL,
  address3 varchar(255) NULL,
  city varchar(255) NULL,
  state varchar(255) NULL,
  country_id int NOT NULL DEFAULT 0,
  postal_code varchar(50) NULL,
  sub_post_code varchar(50) NULL,
  custom_field1 varchar(255) NULL,
  custom_field2 varchar(255) NULL,
  custom_field3 varchar(255) NULL,
  count_sent int NOT NULL DEFAULT 0,   -- mails sent with the confirm header (engine)
  ServerGroup int NULL,
  KEY IX_Subscriber_user_email (user_id, subscriber_email),
  KEY IX_Subscriber_email (subscriber_email)
);

-- Membership of a subscriber in a category (0 deleted, 1 active); a repeat insert must fail.
CREATE TABLE NewsLetterSystem_CategorySubscriber (
  category_id int NOT NULL,
  subscriber_id int NOT NULL,
  added_date datetime NULL,
  status_id int NOT NULL DEFAULT 1,
  PRIMARY KEY (category_id, subscriber_id),
  KEY IX_CategorySubscriber_subscriber (subscriber_id)
);

-- Monthly peak of active subscribers (billing); month holds a date without time.
CREATE TABLE NewsLetterSystem_PeakSubscriber (
  user_id int NOT NULL,
  `month` datetime NOT NULL,
  peak_subscriber int NOT NULL DEFAULT 0,
  PRIMARY KEY (user_id, `month`)
);

-- Campaigns. regular_interval -1 = send once; n >= 0 = n days after each subscription.
CREATE TABLE NewsLetterSystem_EmailCampaign (
  campaign_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  campaign_name varchar(250) NOT NULL,
  campaign_email varchar(250) NOT NULL DEFAULT '',
  campaign_from varchar(250) NOT NULL DEFAULT '',
  campaign_subject varchar(500) NOT NULL DEFAULT '',
  text_format int NOT NULL DEFAULT 1,
  text_coding varchar(50) NULL,
  campaign_greet varchar(500) NULL,
  campaign_content longtext NOT NULL DEFAULT '',
  campaign_signature text NOT NULL DEFAULT '',
  language varchar(20) NULL,
  cdate_created datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  date_edit datetime NULL,
  schedule datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  user_id int NOT NULL,
  css_id int NOT NULL DEFAULT 0,
  template_id int NOT NULL DEFAULT 0,
  regular_interval int NOT NULL DEFAULT -1,
  status_id int NOT NULL DEFAULT 2,
  last_sent_subscriber_id int NOT NULL DEFAULT 0,
  KEY IX_EmailCampaign_user (user_id, campaign_name)
);

-- Categories a campaign goes to (link status 0 deleted, 1 active); a repeat insert must fail.
CREATE TABLE NewsLetterSystem_CampaignCategory (
  campaign_id int NOT NULL,
  category_id int NOT NULL,
  status_id int NOT NULL DEFAULT 1,
  date_added datetime NULL,
  date_edit datetime NULL,
  sending_status_time datetime NULL,
  PRIMARY KEY (campaign_id, category_id)
);

-- Sent log: one row per mail sent by the engine (status_id 1 sent, -1 send error).
CREATE TABLE NewsLetterSystem_CampaignCategorySubscriber (
  id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  campaign_id int NOT NULL,
  category_id int NOT NULL,
  subscriber_id int NOT NULL,
  status_id int NOT NULL,
  sending_status_time datetime NOT NULL,
  counted int NOT NULL DEFAULT 0,      -- 1 once added to the subscriber's count_sent
  KEY IX_Sent_campaign_subscriber (campaign_id, subscriber_id),
  KEY IX_Sent_subscriber (subscriber_id)
);

-- E-mail templates. category_id: a template category, or -user_id for a private template.
CREATE TABLE NewsLetterSystem_Template (
  template_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  template_name varchar(250) NOT NULL,
  template_content_url varchar(260) NULL,
  template_preview_url varchar(260) NULL,
  template_created_date datetime NULL,
  template_date_edit datetime NULL,
  status_id int NOT NULL DEFAULT 1,
  category_id int NOT NULL DEFAULT 0
);

-- Template categories; parent_id 0 = top level.
CREATE TABLE NewsLetterSystem_TemplateCategory (
  tempcat_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  category_name varchar(250) NOT NULL,
  parent_id int NOT NULL DEFAULT 0
);

-- Files uploaded for a template.
CREATE TABLE NewsLetterSystem_TemplateFile (
  file_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  template_id int NOT NULL,
  file_name varchar(260) NOT NULL,
  date_added datetime NULL,
  KEY IX_TemplateFile_template (template_id)
);

-- Opens (one row per open: TrackingDB.boolOpened inserts with inline SQL).
CREATE TABLE NewsLetterSystem_OpenTracking (
  open_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  campaign_id int NOT NULL,
  subscriber_id int NOT NULL,
  email_opening_time datetime NOT NULL,
  KEY IX_OpenTracking_campaign (campaign_id)
);

-- Tracked links of a campaign and the clicks on them (written by the tracking site).
CREATE TABLE NewsLetterSystem_URLTracking (
  link_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  campaign_id int NOT NULL,
  url varchar(2000) NOT NULL,
  KEY IX_URLTracking_campaign (campaign_id)
);

CREATE TABLE NewsLetterSystem_URLClick (
  click_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  link_id int NOT NULL,
  subscriber_id int NOT NULL,
  click_time datetime NOT NULL,
  KEY IX_URLClick_link (link_id)
);

-- Bounces read by the helper; one row per message UID and matching subscriber.
CREATE TABLE newslettersystem_bounce (
  uid varchar(100) NOT NULL,
  subscriber_id int NOT NULL,
  subscriber_email varchar(250) NULL,
  delivery_status varchar(5) NULL,
  diagnostic_code varchar(1000) NULL,
  chkdate datetime NULL,
  campaign_id int NOT NULL DEFAULT -1,
  PRIMARY KEY (uid, subscriber_id),
  KEY IX_bounce_subscriber (subscriber_id),
  KEY IX_bounce_campaign (campaign_id)
);

-- Spam reports and unsubscribes; campaign_id -1 = unknown campaign.
CREATE TABLE Spread_Spam (
  subscriber_id int NOT NULL,
  campaign_id int NOT NULL,
  report_date datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (subscriber_id, campaign_id)
);

CREATE TABLE Spread_Unsubscribe (
  subscriber_id int NOT NULL,
  campaign_id int NOT NULL,
  type varchar(50) NULL,               -- w = web form, h = html mail link, p = plain mail link
  unsubscribe_date datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (subscriber_id, campaign_id)
);

-- Sent report per campaign, rebuilt by Spread_Report_BuildSent / BuildAllSent.
CREATE TABLE Spread_Report_Sent (
  campaign_id int NOT NULL PRIMARY KEY,
  user_id int NOT NULL,
  email varchar(255) NULL,             -- owner's e-mail
  campaign_name varchar(250) NULL,
  status_id int NOT NULL,              -- campaign status
  schedule datetime NULL,
  sent_date datetime NULL,             -- last send time
  total_sent int NOT NULL DEFAULT 0,
  total_failed int NOT NULL DEFAULT 0,
  total_opened int NOT NULL DEFAULT 0,
  total_clicked int NOT NULL DEFAULT 0,
  total_bounced int NOT NULL DEFAULT 0,
  total_spam int NOT NULL DEFAULT 0,
  total_unsubscribed int NOT NULL DEFAULT 0,
  built_date datetime NOT NULL
);

-- SMTP servers by group; group 0 is the default group.
CREATE TABLE Spread_Server (
  server_id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Host_addr varchar(100) NOT NULL,
  Login_name varchar(100) NOT NULL DEFAULT '',
  Pwd varchar(100) NOT NULL DEFAULT '',
  Port int NOT NULL DEFAULT 25,
  SMTP_Auth int NOT NULL DEFAULT 0,
  ServerGroup int NOT NULL DEFAULT 0
);

-- ---------------------------------------------------------------------------------------------
-- Function used by the subscriber upload's inline SQL
-- ---------------------------------------------------------------------------------------------
DELIMITER $$

CREATE FUNCTION isvalidemail(email varchar(4000)) RETURNS int DETERMINISTIC
BEGIN
  IF email IS NULL THEN
    RETURN 0;
  END IF;
  RETURN IF(TRIM(email) REGEXP '^[A-Za-z0-9!#$%&''*+/=?^_`{|}~.-]+@[A-Za-z0-9-]+([.][A-Za-z0-9-]+)*[.][A-Za-z]{2,}$', 1, 0);
END$$

-- ---------------------------------------------------------------------------------------------
-- Spread_* user, role and announcement procedures (src/Spread/Web: UsersDB, RolesDB, AnnouncementsDB)
-- ---------------------------------------------------------------------------------------------

-- New user; returns the new UserID. A used e-mail fails on the unique key (caller gets -1).
CREATE PROCEDURE Spread_AddUser(IN `Name` varchar(255), IN Email varchar(255),
  IN `Password` varchar(100), IN StatusID int, OUT UserID int, IN `Date` datetime)
BEGIN
  INSERT INTO Users (Name, Email, Password, status_id, date_registered)
  VALUES (`Name`, Email, `Password`, COALESCE(StatusID, 1), COALESCE(`Date`, NOW()));
  SET UserID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE Spread_DeleteUser(IN UserID int)
BEGIN
  DELETE ur FROM UserRoles ur WHERE ur.UserID = UserID;
  DELETE u FROM Users u WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE Spread_UpdateUser(IN UserID int, IN Email varchar(255), IN `Password` varchar(100))
BEGIN
  UPDATE Users u SET u.Email = Email, u.Password = `Password` WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE Spread_GetRolesByUser(IN Email varchar(255))
BEGIN
  SELECT r.RoleID, r.RoleName
  FROM Users u
  JOIN UserRoles ur ON ur.UserID = u.UserID
  JOIN Roles r ON r.RoleID = ur.RoleID
  WHERE u.Email = Email
  ORDER BY r.RoleName;
END$$

CREATE PROCEDURE Spread_GetSingleUser(IN Email varchar(255))
BEGIN
  SELECT u.UserID, u.Name, u.Email, u.status_id, u.date_registered
  FROM Users u
  WHERE u.Email = Email;
END$$

-- UserName = the user's name (the e-mail when no name is set) when e-mail and password match.
CREATE PROCEDURE Spread_UserLogin(IN Email varchar(255), IN `Password` varchar(100), OUT UserName varchar(255))
BEGIN
  SET UserName = (SELECT COALESCE(NULLIF(u.Name, ''), u.Email)
                  FROM Users u
                  WHERE u.Email = Email AND u.Password = `Password`
                  LIMIT 1);
END$$

CREATE PROCEDURE Spread_GetRoles()
BEGIN
  SELECT r.RoleID, r.RoleName FROM Roles r ORDER BY r.RoleName;
END$$

CREATE PROCEDURE Spread_AddRole(IN RoleName varchar(50), OUT RoleID int)
BEGIN
  INSERT INTO Roles (RoleName) VALUES (RoleName);
  SET RoleID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE Spread_DeleteRole(IN RoleID int)
BEGIN
  DELETE ur FROM UserRoles ur WHERE ur.RoleID = RoleID;
  DELETE r FROM Roles r WHERE r.RoleID = RoleID;
END$$

CREATE PROCEDURE Spread_UpdateRole(IN RoleID int, IN RoleName varchar(50))
BEGIN
  UPDATE Roles r SET r.RoleName = RoleName WHERE r.RoleID = RoleID;
END$$

CREATE PROCEDURE Spread_GetRoleMembership(IN RoleID int)
BEGIN
  SELECT ur.RoleID, u.UserID, u.Name, u.Email
  FROM UserRoles ur
  JOIN Users u ON u.UserID = ur.UserID
  WHERE ur.RoleID = RoleID
  ORDER BY u.Email;
END$$

CREATE PROCEDURE Spread_AddUserRole(IN RoleID int, IN UserID int)
BEGIN
  INSERT IGNORE INTO UserRoles (UserID, RoleID) VALUES (UserID, RoleID);
END$$

CREATE PROCEDURE Spread_DeleteUserRole(IN RoleID int, IN UserID int)
BEGIN
  DELETE ur FROM UserRoles ur WHERE ur.RoleID = RoleID AND ur.UserID = UserID;
END$$

CREATE PROCEDURE Spread_GetUsers()
BEGIN
  SELECT u.UserID, u.Name, u.Email FROM Users u ORDER BY u.Email;
END$$

-- Up to max unexpired announcements of a module, newest first.
CREATE PROCEDURE Spread_GetAnnouncements(IN ModuleID int, IN `max` int)
BEGIN
  DECLARE n int DEFAULT COALESCE(`max`, 2147483647);
  SELECT a.ItemID, a.ModuleID, a.CreatedByUser, a.CreatedDate, a.Title, a.MoreLink,
         a.MobileMoreLink, a.ExpireDate, a.Description
  FROM Announcements a
  WHERE a.ModuleID = ModuleID AND (a.ExpireDate IS NULL OR a.ExpireDate > NOW())
  ORDER BY a.CreatedDate DESC, a.ItemID DESC
  LIMIT n;
END$$

CREATE PROCEDURE Spread_GetSingleAnnouncement(IN ItemID int)
BEGIN
  SELECT a.ItemID, a.ModuleID, a.CreatedByUser, a.CreatedDate, a.Title, a.MoreLink,
         a.MobileMoreLink, a.ExpireDate, a.Description
  FROM Announcements a
  WHERE a.ItemID = ItemID;
END$$

CREATE PROCEDURE Spread_DeleteAnnouncement(IN ItemID int)
BEGIN
  DELETE a FROM Announcements a WHERE a.ItemID = ItemID;
END$$

CREATE PROCEDURE Spread_AddAnnouncement(OUT ItemID int, IN ModuleID int, IN UserName varchar(100),
  IN Title varchar(150), IN MoreLink varchar(150), IN MobileMoreLink varchar(150),
  IN ExpireDate datetime, IN Description varchar(2000))
BEGIN
  INSERT INTO Announcements (ModuleID, CreatedByUser, CreatedDate, Title, MoreLink, MobileMoreLink, ExpireDate, Description)
  VALUES (COALESCE(ModuleID, 0), UserName, NOW(), Title, MoreLink, MobileMoreLink, ExpireDate, Description);
  SET ItemID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE Spread_UpdateAnnouncement(IN ItemID int, IN UserName varchar(100),
  IN Title varchar(150), IN MoreLink varchar(150), IN MobileMoreLink varchar(150),
  IN ExpireDate datetime, IN Description varchar(2000))
BEGIN
  UPDATE Announcements a
  SET a.CreatedByUser = UserName, a.CreatedDate = NOW(), a.Title = Title, a.MoreLink = MoreLink,
      a.MobileMoreLink = MobileMoreLink, a.ExpireDate = ExpireDate, a.Description = Description
  WHERE a.ItemID = ItemID;
END$$

-- ---------------------------------------------------------------------------------------------
-- UserDB (src/Spread/Data/UserDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_UserDB_GetAllUser()
BEGIN
  SELECT u.UserID, u.Name, u.Email, u.status_id, st.status, u.date_registered,
         u.first_name, u.middle_name, u.last_name, u.company_name, u.job_title,
         u.telephone_no, u.fax, u.web_address, u.address1, u.address2, u.address3, u.city,
         u.us_state AS us_status, u.international_state, u.zip_postal_code, u.country_id,
         u.ServerGroup
  FROM Users u
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = u.status_id
  ORDER BY u.UserID;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_GetUser(IN UserID int)
BEGIN
  SELECT u.UserID, u.Name, u.Email, u.status_id, st.status, u.date_registered,
         u.first_name, u.middle_name, u.last_name, u.company_name, u.job_title,
         u.telephone_no, u.fax, u.web_address, u.address1, u.address2, u.address3, u.city,
         u.us_state AS us_status, u.international_state, u.zip_postal_code, u.country_id,
         u.ServerGroup
  FROM Users u
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = u.status_id
  WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_GetUserByEmail(IN Email varchar(255))
BEGIN
  SELECT u.UserID, u.Name, u.Email, u.Password, u.status_id, u.date_registered
  FROM Users u
  WHERE u.Email = Email;
END$$

CREATE PROCEDURE NewsLettterSystem_UserDB_UpdateUser(IN UserID int, IN `Name` varchar(255), IN Email varchar(255))
BEGIN
  UPDATE Users u SET u.Name = `Name`, u.Email = Email WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_UpdateUserInfo(IN UserID int, IN FirstName varchar(255),
  IN LastName varchar(255), IN Company varchar(255), IN Phone varchar(100),
  IN WebAddress varchar(500), IN Address1 varchar(255), IN Address2 varchar(255),
  IN Address3 varchar(255), IN City varchar(255), IN InternationalState varchar(255),
  IN PostalCode varchar(50), IN CountryID int, IN Fax varchar(100), IN JobTitle varchar(255),
  IN MiddleName varchar(255), IN Email varchar(255), IN `Name` varchar(255))
BEGIN
  UPDATE Users u
  SET u.first_name = FirstName, u.last_name = LastName, u.company_name = Company,
      u.telephone_no = Phone, u.web_address = COALESCE(WebAddress, ''), u.address1 = Address1,
      u.address2 = Address2, u.address3 = Address3, u.city = City,
      u.international_state = InternationalState, u.zip_postal_code = PostalCode,
      u.country_id = CountryID, u.fax = Fax, u.job_title = JobTitle, u.middle_name = MiddleName,
      u.Email = COALESCE(Email, u.Email), u.Name = `Name`
  WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_UpdateUserStatus(IN UserID int, IN StatusID int)
BEGIN
  UPDATE Users u SET u.status_id = StatusID WHERE u.UserID = UserID;
END$$

-- Verified sender e-mail; a repeat fails on the PRIMARY KEY (caller reports "already there").
CREATE PROCEDURE NewsLetterSystem_UserDB_AddVerifyEmail(IN UserID int, IN Email varchar(255))
BEGIN
  INSERT INTO NewsLetterSystem_UserEmail (user_id, user_email) VALUES (UserID, Email);
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_UpdatePassword(IN UserID int, IN `Password` varchar(100))
BEGIN
  UPDATE Users u SET u.Password = `Password` WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_AddUserSignature(IN UserID int, IN UserSignatureName varchar(255),
  IN UserSignature text, IN UserEmail varchar(255))
BEGIN
  INSERT INTO NewsLetterSystem_UserSignature (user_id, user_signature_name, user_signature, user_email)
  VALUES (UserID, UserSignatureName, COALESCE(UserSignature, ''), COALESCE(UserEmail, ''));
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_GetUserSignature(IN UserID int)
BEGIN
  SELECT us.user_id, us.user_signature_name, us.user_signature, us.user_email
  FROM NewsLetterSystem_UserSignature us
  WHERE us.user_id = UserID
  ORDER BY us.user_signature_name;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_AddUserEmail(IN UserID int, IN UserEmail varchar(255))
BEGIN
  INSERT INTO NewsLetterSystem_UserEmail (user_id, user_email) VALUES (UserID, UserEmail);
END$$

-- Exactly one column: callers make all columns the primary key and Find one e-mail.
CREATE PROCEDURE NewsLetterSystem_UserDB_UserEmail(IN UserID int)
BEGIN
  SELECT DISTINCT ue.user_email
  FROM NewsLetterSystem_UserEmail ue
  WHERE ue.user_id = UserID
  ORDER BY ue.user_email;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_GetUserSignatureInfo(IN UserID int, IN UserSignatureName varchar(255))
BEGIN
  SELECT us.user_signature, us.user_email
  FROM NewsLetterSystem_UserSignature us
  WHERE us.user_id = UserID AND us.user_signature_name = UserSignatureName;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_GetOption(IN UserID int)
BEGIN
  SELECT o.user_id, o.double_opt_in, o.language
  FROM NewsLetterSystem_UserOption o
  WHERE o.user_id = UserID;
END$$

-- Option is 'double_opt_in' or 'language'; creates the row when missing.
CREATE PROCEDURE NewsLetterSystem_UserDB_UpdateOption(IN UserID int, IN `Value` varchar(100), IN `Option` varchar(50))
BEGIN
  IF `Option` = 'double_opt_in' THEN
    INSERT INTO NewsLetterSystem_UserOption (user_id, double_opt_in)
    VALUES (UserID, CAST(COALESCE(`Value`, '0') AS SIGNED))
    ON DUPLICATE KEY UPDATE double_opt_in = CAST(COALESCE(`Value`, '0') AS SIGNED);
  ELSEIF `Option` = 'language' THEN
    INSERT INTO NewsLetterSystem_UserOption (user_id, language)
    VALUES (UserID, `Value`)
    ON DUPLICATE KEY UPDATE language = `Value`;
  ELSE
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Unknown option';
  END IF;
END$$

CREATE PROCEDURE NewsLetterSystem_UserDB_OptionAddNewRecord(IN UserID int)
BEGIN
  INSERT IGNORE INTO NewsLetterSystem_UserOption (user_id, double_opt_in, language)
  VALUES (UserID, 0, NULL);
END$$

-- ---------------------------------------------------------------------------------------------
-- SubscriberDB (src/Spread/Data/SubscriberDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_AddSubscriberFullDetail(OUT SubscriberID int,
  IN Email varchar(255), IN StatusID int, IN `Date` datetime, IN UserID int,
  IN FirstName varchar(255), IN MiddleName varchar(255), IN LastName varchar(255),
  IN JobTitle varchar(255), IN CompanyName varchar(255), IN HomePhone varchar(100),
  IN Address1 varchar(255), IN Address2 varchar(255), IN Address3 varchar(255),
  IN City varchar(255), IN State varchar(255), IN CountryID int, IN PostalCode varchar(50),
  IN SubPostCode varchar(50), IN CustomField1 varchar(255), IN CustomField2 varchar(255),
  IN CustomField3 varchar(255))
BEGIN
  INSERT INTO NewsLetterSystem_Subscriber (user_id, subscriber_email, status_id, subscriber_date_added,
    first_name, middle_name, last_name, job_title, company_name, home_phone, address1, address2,
    address3, city, state, country_id, postal_code, sub_post_code, custom_field1, custom_field2,
    custom_field3)
  VALUES (UserID, Email, StatusID, COALESCE(`Date`, NOW()), FirstName, MiddleName, LastName,
    JobTitle, CompanyName, HomePhone, Address1, Address2, Address3, City, State,
    COALESCE(CountryID, 0), PostalCode, SubPostCode, CustomField1, CustomField2, CustomField3);
  SET SubscriberID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_AddSubscriber(OUT SubscriberID int,
  IN SubscriberEmail varchar(255), IN SubscriberDateAdded datetime, IN StatusID int, IN UserID int)
BEGIN
  INSERT INTO NewsLetterSystem_Subscriber (user_id, subscriber_email, status_id, subscriber_date_added, country_id, count_sent)
  VALUES (UserID, SubscriberEmail, StatusID, COALESCE(SubscriberDateAdded, NOW()), 0, 0);
  SET SubscriberID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetSubscriber(IN UserID int)
BEGIN
  SELECT s.*, co.country
  FROM NewsLetterSystem_Subscriber s
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  WHERE s.user_id = UserID
  ORDER BY s.subscriber_id;
END$$

-- UserID -1 (or NULL) = subscribers of every owner with that e-mail.
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetSubscriberByEmail(IN UserID int, IN SubscriberEmail varchar(255))
BEGIN
  SELECT s.*, co.country
  FROM NewsLetterSystem_Subscriber s
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  WHERE s.subscriber_email = SubscriberEmail
    AND (UserID IS NULL OR UserID = -1 OR s.user_id = UserID)
  ORDER BY s.subscriber_id;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetSingleSubscriber(IN SubscriberID int)
BEGIN
  SELECT s.*, co.country, st.status
  FROM NewsLetterSystem_Subscriber s
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = s.status_id
  WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetSubscriberByStatus(IN UserID int, IN StatusID int)
BEGIN
  SELECT s.*, co.country
  FROM NewsLetterSystem_Subscriber s
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  WHERE s.user_id = UserID AND s.status_id = StatusID
  ORDER BY s.subscriber_id;
END$$

-- Active subscribers of the owner (billing).
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetTotalSubscriber(IN UserID int)
BEGIN
  SELECT COUNT(*) AS total_subscriber
  FROM NewsLetterSystem_Subscriber s
  WHERE s.user_id = UserID AND s.status_id = 1;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberStatus(IN SubscriberID int, IN StatusID int)
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.status_id = StatusID WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberInfo(IN SubscriberID int,
  IN FirstName varchar(255), IN MiddleName varchar(255), IN LastName varchar(255),
  IN JobTitle varchar(255), IN CompanyName varchar(255), IN HomePhone varchar(100),
  IN Address1 varchar(255), IN Address2 varchar(255), IN Address3 varchar(255),
  IN City varchar(255), IN State varchar(255), IN CountryID int, IN PostalCode varchar(50),
  IN SubPostCode varchar(50), IN CustomField1 varchar(255), IN CustomField2 varchar(255),
  IN CustomField3 varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s
  SET s.first_name = FirstName, s.middle_name = MiddleName, s.last_name = LastName,
      s.job_title = JobTitle, s.company_name = CompanyName, s.home_phone = HomePhone,
      s.address1 = Address1, s.address2 = Address2, s.address3 = Address3, s.city = City,
      s.state = State, s.country_id = COALESCE(CountryID, 0), s.postal_code = PostalCode,
      s.sub_post_code = SubPostCode, s.custom_field1 = CustomField1,
      s.custom_field2 = CustomField2, s.custom_field3 = CustomField3
  WHERE s.subscriber_id = SubscriberID;
END$$

-- From the web service: NULL (and country 0) keep the stored value.
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberInfoByClient(IN SubscriberID int,
  IN FirstName varchar(255), IN MiddleName varchar(255), IN LastName varchar(255),
  IN JobTitle varchar(255), IN CompanyName varchar(255), IN HomePhone varchar(100),
  IN Address1 varchar(255), IN Address2 varchar(255), IN Address3 varchar(255),
  IN City varchar(255), IN State varchar(255), IN CountryID int, IN PostalCode varchar(50),
  IN SubPostCode varchar(50))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s
  SET s.first_name = COALESCE(FirstName, s.first_name),
      s.middle_name = COALESCE(MiddleName, s.middle_name),
      s.last_name = COALESCE(LastName, s.last_name),
      s.job_title = COALESCE(JobTitle, s.job_title),
      s.company_name = COALESCE(CompanyName, s.company_name),
      s.home_phone = COALESCE(HomePhone, s.home_phone),
      s.address1 = COALESCE(Address1, s.address1),
      s.address2 = COALESCE(Address2, s.address2),
      s.address3 = COALESCE(Address3, s.address3),
      s.city = COALESCE(City, s.city),
      s.state = COALESCE(State, s.state),
      s.country_id = IF(COALESCE(CountryID, 0) = 0, s.country_id, CountryID),
      s.postal_code = COALESCE(PostalCode, s.postal_code),
      s.sub_post_code = COALESCE(SubPostCode, s.sub_post_code)
  WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberEmail(IN SubscriberID int, IN Email varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.subscriber_email = Email WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberFirstName(IN SubscriberID int, IN FirstName varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.first_name = FirstName WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberLastName(IN SubscriberID int, IN LastName varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.last_name = LastName WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSytem_SubscriberDb_UpdateSubscriberMiddleName(IN SubscriberID int, IN MiddleName varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.middle_name = MiddleName WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberJobTitle(IN SubscriberID int, IN JobTitle varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.job_title = JobTitle WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberCompanyName(IN SubscriberID int, IN CompanyName varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.company_name = CompanyName WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberHomePhone(IN SubscriberID int, IN HomePhone varchar(100))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.home_phone = HomePhone WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress1(IN SubscriberID int, IN Address1 varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.address1 = Address1 WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress2(IN SubscriberID int, IN Address2 varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.address2 = Address2 WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress3(IN SubscriberID int, IN Address3 varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.address3 = Address3 WHERE s.subscriber_id = SubscriberID;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberCity(IN SubscriberID int, IN City varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.city = City WHERE s.subscriber_id = SubscriberID;
END$$

-- Subscriber ids of the owner's address, oldest first (callers keep the last row = newest).
CREATE PROCEDURE NewsLetterSystem_CategoryDB_CheckSubscriberExist(IN UserID int, IN SubscriberEmail varchar(255))
BEGIN
  SELECT s.subscriber_id
  FROM NewsLetterSystem_Subscriber s
  WHERE s.user_id = UserID AND s.subscriber_email = SubscriberEmail
  ORDER BY s.subscriber_id;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetCategory(IN SubscriberID int)
BEGIN
  SELECT c.category_id, c.category_name, c.description, c.status_id,
         cs.status_id AS CS_status_id, cs.added_date
  FROM NewsLetterSystem_CategorySubscriber cs
  JOIN NewsLetterSystem_Category c ON c.category_id = cs.category_id
  WHERE cs.subscriber_id = SubscriberID
  ORDER BY c.category_name;
END$$

CREATE PROCEDURE NewsLetterSystem_SubscriberDB_GetCountryByName(IN Country varchar(100))
BEGIN
  SELECT co.country_id, co.country FROM NewsLetterSystem_Country co WHERE co.country = Country;
END$$

-- Another subscriber of the owner already using the address.
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_EmailNameExist(IN SubscriberID int, IN Email varchar(255), IN UserID int)
BEGIN
  SELECT s.subscriber_id, s.subscriber_email
  FROM NewsLetterSystem_Subscriber s
  WHERE s.user_id = UserID AND s.subscriber_email = Email
    AND s.subscriber_id <> COALESCE(SubscriberID, 0) AND s.status_id <> 7;
END$$

-- Double opt-in confirmed: pending (8) memberships and subscriber become active.
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdatePendingSubscriber(IN UserID int, IN SubscriberID int)
BEGIN
  UPDATE NewsLetterSystem_CategorySubscriber cs
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  SET cs.status_id = 1
  WHERE s.subscriber_id = SubscriberID AND s.user_id = UserID AND cs.status_id = 8;
  UPDATE NewsLetterSystem_Subscriber s
  SET s.status_id = 1
  WHERE s.subscriber_id = SubscriberID AND s.user_id = UserID AND s.status_id = 8;
END$$

-- After a campaign run: each subscriber with a successful, not yet counted send of the campaign
-- (within the last `day` days when day > 0) gets count_sent + 1 while below count_threshold.
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberCountSentByCampId(IN campaign_Id int,
  IN count_threshold int, IN `day` int)
BEGIN
  DECLARE v_cid int DEFAULT campaign_Id;
  DECLARE v_since datetime DEFAULT IF(COALESCE(`day`, 0) > 0, NOW() - INTERVAL `day` DAY, '1000-01-01');
  DECLARE v_max int DEFAULT COALESCE(count_threshold, 2147483647);
  UPDATE NewsLetterSystem_Subscriber s
  JOIN (SELECT DISTINCT l.subscriber_id
        FROM NewsLetterSystem_CampaignCategorySubscriber l
        WHERE l.campaign_id = v_cid AND l.status_id = 1 AND l.counted = 0
          AND l.sending_status_time >= v_since) x ON x.subscriber_id = s.subscriber_id
  SET s.count_sent = s.count_sent + 1
  WHERE s.count_sent < v_max;
  UPDATE NewsLetterSystem_CampaignCategorySubscriber l
  SET l.counted = 1
  WHERE l.campaign_id = v_cid AND l.counted = 0;
END$$

-- The subscriber confirmed the header link: no more confirm headers (count_sent set high).
CREATE PROCEDURE NewsLetterSystem_SubscriberDB_UpdateSubscriberCountSent(IN subscriber_id int)
BEGIN
  UPDATE NewsLetterSystem_Subscriber s SET s.count_sent = 999999 WHERE s.subscriber_id = subscriber_id;
END$$

-- ---------------------------------------------------------------------------------------------
-- CategoryDB (src/Spread/Data/CategoryDB.vb): subscription categories
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_CategoryDB_AddCategory(OUT CategoryID int, IN CategoryName varchar(255),
  IN CategoryParentID int, IN UserID int, IN Description text, IN StatusID int)
BEGIN
  INSERT INTO NewsLetterSystem_Category (category_name, category_parent_id, user_id, description, status_id)
  VALUES (CategoryName, COALESCE(CategoryParentID, 0), UserID, Description, COALESCE(StatusID, 1));
  SET CategoryID = LAST_INSERT_ID();
END$$

-- All categories of the owner with status name and number of active subscribers.
CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetCategory(IN UserID int)
BEGIN
  SELECT c.category_id, c.category_name, c.category_parent_id, c.user_id, c.description,
         c.status_id, st.status,
         (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
          JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
          WHERE cs.category_id = c.category_id AND cs.status_id = 1 AND s.status_id = 1) AS subscriber_no
  FROM NewsLetterSystem_Category c
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = c.status_id
  WHERE c.user_id = UserID
  ORDER BY c.category_id;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetCategoryByStatus(IN UserID int, IN StatusID int)
BEGIN
  SELECT c.category_id, c.category_name, c.category_parent_id, c.user_id, c.description,
         c.status_id, st.status,
         (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
          JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
          WHERE cs.category_id = c.category_id AND cs.status_id = 1 AND s.status_id = 1) AS subscriber_no
  FROM NewsLetterSystem_Category c
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = c.status_id
  WHERE c.user_id = UserID AND c.status_id = StatusID
  ORDER BY c.category_id;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSingleCategory(IN CategoryID int)
BEGIN
  SELECT c.category_id, c.category_name, c.category_parent_id, c.user_id, c.description,
         c.status_id, st.status
  FROM NewsLetterSystem_Category c
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = c.status_id
  WHERE c.category_id = CategoryID;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSingleCategoryByName(IN UserID int, IN `Name` varchar(255))
BEGIN
  SELECT c.category_id, c.category_name, c.category_parent_id, c.user_id, c.description,
         c.status_id, st.status
  FROM NewsLetterSystem_Category c
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = c.status_id
  WHERE c.user_id = UserID AND c.category_name = `Name`
  ORDER BY c.category_id;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSubscriberCount(IN CategoryID int, OUT `Count` int)
BEGIN
  SET `Count` = (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
                 WHERE cs.category_id = CategoryID AND cs.status_id = 1);
END$$

-- Active members whose subscriber status is StatusID.
CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSubscriberCountByStatus(IN CategoryID int, IN StatusID int, OUT `Count` int)
BEGIN
  SET `Count` = (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
                 JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
                 WHERE cs.category_id = CategoryID AND cs.status_id = 1 AND s.status_id = StatusID);
END$$

-- Active memberships over all the owner's categories.
CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetTotalSubscription(IN UserID int, OUT `Count` int)
BEGIN
  SET `Count` = (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
                 JOIN NewsLetterSystem_Category c ON c.category_id = cs.category_id
                 WHERE c.user_id = UserID AND cs.status_id = 1 AND c.status_id <> 0);
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_UpdateCategoryName(IN CategoryID int, IN CategoryName varchar(255))
BEGIN
  UPDATE NewsLetterSystem_Category c SET c.category_name = CategoryName WHERE c.category_id = CategoryID;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_UpdateCategoryDescription(IN CategoryID int, IN Description text)
BEGIN
  UPDATE NewsLetterSystem_Category c SET c.description = Description WHERE c.category_id = CategoryID;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_UpdateCategoryStatus(IN CategoryID int, IN StatusID int)
BEGIN
  UPDATE NewsLetterSystem_Category c SET c.status_id = StatusID WHERE c.category_id = CategoryID;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_UpdateCategorySubscriberStatus(IN CategoryID int,
  IN SubscriberID int, IN AddedDate datetime, IN StatusID int)
BEGIN
  UPDATE NewsLetterSystem_CategorySubscriber cs
  SET cs.status_id = StatusID, cs.added_date = COALESCE(AddedDate, cs.added_date)
  WHERE cs.category_id = CategoryID AND cs.subscriber_id = SubscriberID;
END$$

-- A repeat fails on the PRIMARY KEY (callers then update the status).
CREATE PROCEDURE NewsLetterSystem_CategoryDB_AddSubscriberIntoCategory(IN CategoryID int,
  IN SubscriberID int, IN AddedDate datetime, IN StatusID int)
BEGIN
  INSERT INTO NewsLetterSystem_CategorySubscriber (category_id, subscriber_id, added_date, status_id)
  VALUES (CategoryID, SubscriberID, COALESCE(AddedDate, NOW()), COALESCE(StatusID, 1));
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSubscriber(IN CategoryID int)
BEGIN
  SELECT s.*, co.country, cs.category_id, cs.added_date, cs.status_id AS CS_status_id, st.status
  FROM NewsLetterSystem_CategorySubscriber cs
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  LEFT JOIN NewsLetterSystem_Status st ON st.status_id = s.status_id
  WHERE cs.category_id = CategoryID
  ORDER BY s.subscriber_id;
END$$

CREATE PROCEDURE NewsLetterSystem_CategoryDB_GetSingleSubscriber(IN CategoryID int, IN SubscriberID int)
BEGIN
  SELECT s.*, co.country, cs.category_id, cs.added_date, cs.status_id AS CS_status_id
  FROM NewsLetterSystem_CategorySubscriber cs
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  WHERE cs.category_id = CategoryID AND cs.subscriber_id = SubscriberID;
END$$

-- ---------------------------------------------------------------------------------------------
-- PeakSubscriberDB (src/Spread/Data/PeakSubscriberDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_AddPeakSubscriber(IN UserID int, IN Peak int, IN `Date` datetime)
BEGIN
  INSERT INTO NewsLetterSystem_PeakSubscriber (user_id, `month`, peak_subscriber)
  VALUES (UserID, DATE(`Date`), COALESCE(Peak, 0));
END$$

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_GetPeak(IN UserID int)
BEGIN
  SELECT p.user_id, p.`month`, p.peak_subscriber
  FROM NewsLetterSystem_PeakSubscriber p
  WHERE p.user_id = UserID
  ORDER BY p.`month`;
END$$

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_GetLastestPeak(IN UserID int)
BEGIN
  SELECT p.user_id, p.`month`, p.peak_subscriber
  FROM NewsLetterSystem_PeakSubscriber p
  WHERE p.user_id = UserID
  ORDER BY p.`month` DESC
  LIMIT 1;
END$$

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_GetPreviousPeak(IN UserID int)
BEGIN
  SELECT p.user_id, p.`month`, p.peak_subscriber
  FROM NewsLetterSystem_PeakSubscriber p
  WHERE p.user_id = UserID
  ORDER BY p.`month` DESC
  LIMIT 1 OFFSET 1;
END$$

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_UpdatePeakSubscriber(IN UserID int, IN Peak int, IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_PeakSubscriber p
  SET p.peak_subscriber = Peak
  WHERE p.user_id = UserID AND p.`month` = DATE(`Date`);
END$$

CREATE PROCEDURE NewsLetterSystem_PeakSubscriberDB_GetSubscriberCount(IN UserID int, IN StatusID int, OUT `Count` int)
BEGIN
  SET `Count` = (SELECT COUNT(*) FROM NewsLetterSystem_Subscriber s
                 WHERE s.user_id = UserID AND s.status_id = StatusID);
END$$

-- ---------------------------------------------------------------------------------------------
-- GeneralDB
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_GeneralDB_GetCountry()
BEGIN
  SELECT co.country_id, co.country FROM NewsLetterSystem_Country co ORDER BY co.country;
END$$

-- ---------------------------------------------------------------------------------------------
-- EmailCampaignDB (src/Spread/Data/EmailCampaignDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_AddCampaign(OUT CampaignID int,
  IN CampaignName varchar(250), IN CampaignEmail varchar(250), IN CampaignFrom varchar(250),
  IN CampaignSubject varchar(500), IN TextFormat int, IN TextCoding varchar(50),
  IN CampaignGreet varchar(500), IN CampaignContent longtext, IN CampaignSignature text,
  IN CDateCreated datetime, IN `Schedule` datetime, IN UserID int, IN CssID int,
  IN TemplateID int, IN RegularInterval int, IN StatusID int)
BEGIN
  INSERT INTO NewsLetterSystem_EmailCampaign (campaign_name, campaign_email, campaign_from,
    campaign_subject, text_format, text_coding, campaign_greet, campaign_content,
    campaign_signature, cdate_created, schedule, user_id, css_id, template_id, regular_interval,
    status_id)
  VALUES (CampaignName, COALESCE(CampaignEmail, ''), COALESCE(CampaignFrom, ''),
    COALESCE(CampaignSubject, ''), COALESCE(TextFormat, 1), TextCoding, CampaignGreet,
    COALESCE(CampaignContent, ''), COALESCE(CampaignSignature, ''), COALESCE(CDateCreated, NOW()),
    COALESCE(`Schedule`, NOW()), UserID, COALESCE(CssID, 0), COALESCE(TemplateID, 0),
    COALESCE(RegularInterval, -1), COALESCE(StatusID, 2));
  SET CampaignID = LAST_INSERT_ID();
END$$

-- The user's campaigns (deleted ones too), with the status name as `status`.
-- Grid order: id, name, created, status (after a checkbox column: Cells(1) id, Cells(4) status).
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_GetSingleUserEmailCampaign(IN UserID int)
BEGIN
  SELECT ec.campaign_id, ec.campaign_name, ec.cdate_created, cst.status, ec.campaign_subject,
         ec.status_id, ec.campaign_email, ec.campaign_from, ec.schedule, ec.regular_interval,
         ec.date_edit, ec.template_id, ec.user_id
  FROM NewsLetterSystem_EmailCampaign ec
  LEFT JOIN NewsLetterSystem_CampaignStatus cst ON cst.status_id = ec.status_id
  WHERE ec.user_id = UserID
  ORDER BY ec.cdate_created DESC, ec.campaign_id DESC;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_GetAllEmailCampaign()
BEGIN
  SELECT ec.*, cst.status
  FROM NewsLetterSystem_EmailCampaign ec
  LEFT JOIN NewsLetterSystem_CampaignStatus cst ON cst.status_id = ec.status_id
  ORDER BY ec.campaign_id;
END$$

-- Name check: the user's campaigns (not deleted) with that name.
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_GetCampaignByName(IN CampaignName varchar(250), IN userID int)
BEGIN
  SELECT ec.campaign_id, ec.campaign_name, ec.user_id, ec.status_id
  FROM NewsLetterSystem_EmailCampaign ec
  WHERE ec.user_id = userID AND ec.campaign_name = CampaignName AND ec.status_id <> 0;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_GetSingleCampaign(IN CampaignID int)
BEGIN
  SELECT ec.*, cst.status
  FROM NewsLetterSystem_EmailCampaign ec
  LEFT JOIN NewsLetterSystem_CampaignStatus cst ON cst.status_id = ec.status_id
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaginStatusID(IN CampaignID int, IN CampaignStatusID int)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec SET ec.status_id = CampaignStatusID WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateEmailCampaign(IN CampaignID int,
  IN CampaignName varchar(250), IN CampaignEmail varchar(250), IN CampaignFrom varchar(250),
  IN CampaignSubject varchar(500), IN CampaignGreet varchar(500), IN CampaignContent longtext,
  IN CampaignSignature text, IN CDateCreated datetime, IN `Schedule` datetime, IN UserID int,
  IN CssID int, IN TemplateID int, IN RegularInterval int)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.campaign_name = CampaignName, ec.campaign_email = COALESCE(CampaignEmail, ''),
      ec.campaign_from = COALESCE(CampaignFrom, ''), ec.campaign_subject = COALESCE(CampaignSubject, ''),
      ec.campaign_greet = CampaignGreet, ec.campaign_content = COALESCE(CampaignContent, ''),
      ec.campaign_signature = COALESCE(CampaignSignature, ''),
      ec.cdate_created = COALESCE(CDateCreated, ec.cdate_created),
      ec.schedule = COALESCE(`Schedule`, ec.schedule), ec.user_id = COALESCE(UserID, ec.user_id),
      ec.css_id = COALESCE(CssID, 0), ec.template_id = COALESCE(TemplateID, 0),
      ec.regular_interval = COALESCE(RegularInterval, -1), ec.date_edit = NOW()
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignContentOnly(IN CampaignID int,
  IN TextFormat int, IN TextCoding varchar(50), IN Content longtext, IN `Date` datetime,
  IN `Language` varchar(20))
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.text_format = COALESCE(TextFormat, 0), ec.text_coding = TextCoding,
      ec.campaign_content = COALESCE(Content, ''), ec.date_edit = COALESCE(`Date`, NOW()),
      ec.language = `Language`
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignContent(IN CampaignID int,
  IN CampaignEmail varchar(250), IN CampaignFrom varchar(250), IN CampaignSubject varchar(500),
  IN TextFormat int, IN TextCoding varchar(50), IN CampaignGreet varchar(500),
  IN CampaignContent longtext, IN CampaignSignature text, IN CDateCreated datetime,
  IN `Language` varchar(20))
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.campaign_email = COALESCE(CampaignEmail, ''), ec.campaign_from = COALESCE(CampaignFrom, ''),
      ec.campaign_subject = COALESCE(CampaignSubject, ''), ec.text_format = COALESCE(TextFormat, 1),
      ec.text_coding = TextCoding, ec.campaign_greet = CampaignGreet,
      ec.campaign_content = COALESCE(CampaignContent, ''),
      ec.campaign_signature = COALESCE(CampaignSignature, ''),
      ec.date_edit = COALESCE(CDateCreated, NOW()), ec.language = `Language`
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignName(IN CampaignID int,
  IN CampaignName varchar(250), IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.campaign_name = CampaignName, ec.date_edit = COALESCE(`Date`, NOW())
  WHERE ec.campaign_id = CampaignID;
END$$

-- Progress of a send-once campaign: the last subscriber id of the last batch.
-- The code's name NewsLetterSystem_EmailCampaignDB_UpdateCampaignLastSentSubscriber has 65
-- characters; MariaDB allows 64, so the name is cut to its first 64 (the stand-in does the same).
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignLastSentSubscribe(IN CampaignID int, IN LastSentSubscriberID int)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.last_sent_subscriber_id = COALESCE(LastSentSubscriberID, 0)
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignTemplate(IN CampaignID int,
  IN TemplateID int, IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.template_id = COALESCE(TemplateID, 0), ec.date_edit = COALESCE(`Date`, NOW())
  WHERE ec.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignSchedule(IN CampaignID int,
  IN `Schedule` datetime, IN RegularInterval int)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.schedule = COALESCE(`Schedule`, NOW()), ec.regular_interval = COALESCE(RegularInterval, -1)
  WHERE ec.campaign_id = CampaignID;
END$$

-- A repeat fails on the PRIMARY KEY (the caller then updates the link status).
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_AddCampaignCategory(IN CampaignID int,
  IN CategoryID int, IN StatusID int, IN DateAdded datetime)
BEGIN
  INSERT INTO NewsLetterSystem_CampaignCategory (campaign_id, category_id, status_id, date_added)
  VALUES (CampaignID, CategoryID, COALESCE(StatusID, 1), COALESCE(DateAdded, NOW()));
END$$

-- Active categories of the campaign.
CREATE PROCEDURE NewsLetterSystem_GetCategoryToBeSent(IN CampaignID int)
BEGIN
  SELECT cc.campaign_id, cc.category_id, c.category_name, c.user_id
  FROM NewsLetterSystem_CampaignCategory cc
  JOIN NewsLetterSystem_Category c ON c.category_id = cc.category_id
  WHERE cc.campaign_id = CampaignID AND cc.status_id = 1 AND c.status_id <> 0
  ORDER BY cc.category_id;
END$$

-- Every category linked to the campaign (removed links too: CC_status_id 0); category_id first.
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_GetCategory(IN CampaignID int)
BEGIN
  SELECT cc.category_id, c.category_name, c.description, c.status_id,
         cc.status_id AS CC_status_id, cc.date_added, cc.sending_status_time, cc.campaign_id,
         (SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs
          JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
          WHERE cs.category_id = c.category_id AND cs.status_id = 1 AND s.status_id = 1) AS subscriber_no
  FROM NewsLetterSystem_CampaignCategory cc
  JOIN NewsLetterSystem_Category c ON c.category_id = cc.category_id
  WHERE cc.campaign_id = CampaignID
  ORDER BY cc.category_id;
END$$

-- Status and sending time of all category links of the campaign.
CREATE PROCEDURE NewsLetterSystem_EmailDB_UpdateCategoryStatus(IN CampaignID int, IN StatusID int, IN SendingStatusTime datetime)
BEGIN
  UPDATE NewsLetterSystem_CampaignCategory cc
  SET cc.status_id = StatusID, cc.sending_status_time = SendingStatusTime
  WHERE cc.campaign_id = CampaignID;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_UpdateCampaignCategoryStatus(IN CampaignID int,
  IN CategoryID int, IN StatusID int, IN DateEdit datetime)
BEGIN
  UPDATE NewsLetterSystem_CampaignCategory cc
  SET cc.status_id = StatusID, cc.date_edit = COALESCE(DateEdit, NOW())
  WHERE cc.campaign_id = CampaignID AND cc.category_id = CategoryID;
END$$

-- One sent-log row.
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_AddSubscriber(IN CampaignID int, IN CategoryID int,
  IN SubscriberID int, IN StatusID int, IN SendingStatusTime datetime)
BEGIN
  INSERT INTO NewsLetterSystem_CampaignCategorySubscriber (campaign_id, category_id, subscriber_id, status_id, sending_status_time)
  VALUES (CampaignID, CategoryID, SubscriberID, StatusID, COALESCE(SendingStatusTime, NOW()));
END$$

-- Reset: forget the campaign's sent log and progress.
-- Name cut to 64 characters (code: ..._RemoveCampaignCategorySubscriber, 65).
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_RemoveCampaignCategorySubscribe(IN CampaignID int)
BEGIN
  UPDATE NewsLetterSystem_EmailCampaign ec SET ec.last_sent_subscriber_id = 0 WHERE ec.campaign_id = CampaignID;
  DELETE l FROM NewsLetterSystem_CampaignCategorySubscriber l WHERE l.campaign_id = CampaignID;
END$$

-- Copy of a campaign (same owner, Draft, not sent) with its active category links.
-- newCampaignID = -1 when the old campaign does not exist.
CREATE PROCEDURE NewsLetterSystem_EmailCampaignDB_CopyCampaign(IN newCampaignName varchar(250),
  IN oldCampaignID int, OUT newCampaignID int)
BEGIN
  SET newCampaignID = -1;
  IF EXISTS (SELECT 1 FROM NewsLetterSystem_EmailCampaign ec WHERE ec.campaign_id = oldCampaignID) THEN
    INSERT INTO NewsLetterSystem_EmailCampaign (campaign_name, campaign_email, campaign_from,
      campaign_subject, text_format, text_coding, campaign_greet, campaign_content,
      campaign_signature, language, cdate_created, schedule, user_id, css_id, template_id,
      regular_interval, status_id, last_sent_subscriber_id)
    SELECT newCampaignName, ec.campaign_email, ec.campaign_from, ec.campaign_subject,
      ec.text_format, ec.text_coding, ec.campaign_greet, ec.campaign_content,
      ec.campaign_signature, ec.language, NOW(), NOW(), ec.user_id, ec.css_id, ec.template_id,
      ec.regular_interval, 2, 0
    FROM NewsLetterSystem_EmailCampaign ec
    WHERE ec.campaign_id = oldCampaignID;
    SET newCampaignID = LAST_INSERT_ID();
    INSERT INTO NewsLetterSystem_CampaignCategory (campaign_id, category_id, status_id, date_added)
    SELECT newCampaignID, cc.category_id, 1, NOW()
    FROM NewsLetterSystem_CampaignCategory cc
    WHERE cc.campaign_id = oldCampaignID AND cc.status_id = 1;
  END IF;
END$$

-- ---------------------------------------------------------------------------------------------
-- EmailDB (src/Spread/Data/EmailDB.vb): the engine's queries
-- ---------------------------------------------------------------------------------------------

-- Due campaigns (Waiting or Sending, schedule reached) of active/trial owners, both kinds.
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetActiveCampaign(IN `Schedule` datetime)
BEGIN
  DECLARE v_when datetime DEFAULT COALESCE(`Schedule`, NOW());
  SELECT ec.campaign_id, ec.campaign_name, ec.campaign_email, ec.campaign_from,
         ec.campaign_subject, ec.campaign_content, ec.campaign_signature, ec.language,
         ec.schedule, ec.regular_interval, ec.status_id, ec.user_id, u.status_id AS Ustatus_id,
         COALESCE((SELECT MIN(ur.RoleID) FROM UserRoles ur WHERE ur.UserID = u.UserID), 0) AS RoleID,
         u.ServerGroup
  FROM NewsLetterSystem_EmailCampaign ec
  JOIN Users u ON u.UserID = ec.user_id
  WHERE ec.schedule <= v_when AND ec.status_id IN (4, 5) AND u.status_id IN (1, 4)
  ORDER BY ec.schedule, ec.campaign_id;
END$$

-- Due recurring campaigns (regular_interval >= 0).
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetActivePrependCampaign(IN `Schedule` datetime)
BEGIN
  DECLARE v_when datetime DEFAULT COALESCE(`Schedule`, NOW());
  SELECT ec.campaign_id, ec.campaign_name, ec.campaign_email, ec.campaign_from,
         ec.campaign_subject, ec.campaign_content, ec.campaign_signature, ec.language,
         ec.schedule, ec.regular_interval, ec.status_id, ec.user_id, u.status_id AS Ustatus_id,
         COALESCE((SELECT MIN(ur.RoleID) FROM UserRoles ur WHERE ur.UserID = u.UserID), 0) AS RoleID,
         u.ServerGroup
  FROM NewsLetterSystem_EmailCampaign ec
  JOIN Users u ON u.UserID = ec.user_id
  WHERE ec.schedule <= v_when AND ec.status_id IN (4, 5) AND u.status_id IN (1, 4)
    AND ec.regular_interval >= 0
  ORDER BY ec.schedule, ec.campaign_id;
END$$

-- Due send-once campaigns (regular_interval = -1).
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetActiveNonPrependCampaign(IN `Schedule` datetime)
BEGIN
  DECLARE v_when datetime DEFAULT COALESCE(`Schedule`, NOW());
  SELECT ec.campaign_id, ec.campaign_name, ec.campaign_email, ec.campaign_from,
         ec.campaign_subject, ec.campaign_content, ec.campaign_signature, ec.language,
         ec.schedule, ec.regular_interval, ec.status_id, ec.user_id, u.status_id AS Ustatus_id,
         COALESCE((SELECT MIN(ur.RoleID) FROM UserRoles ur WHERE ur.UserID = u.UserID), 0) AS RoleID,
         u.ServerGroup
  FROM NewsLetterSystem_EmailCampaign ec
  JOIN Users u ON u.UserID = ec.user_id
  WHERE ec.schedule <= v_when AND ec.status_id IN (4, 5) AND u.status_id IN (1, 4)
    AND ec.regular_interval = -1
  ORDER BY ec.schedule, ec.campaign_id;
END$$

-- Subscribers not yet sent this campaign, through links/memberships/subscribers with the given
-- statuses; with RegularInterval n >= 0 only memberships at least n days old at Now.
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetActiveSubscriber(IN CampaignID int,
  IN CampaignCategoryStatusID int, IN CategorySubscriberStatusID int, IN SubscriberStatusID int,
  IN RegularInterval int, IN `Now` datetime)
BEGIN
  DECLARE v_now datetime DEFAULT COALESCE(`Now`, NOW());
  SELECT s.subscriber_id, s.subscriber_email, MIN(cs.category_id) AS category_id
  FROM NewsLetterSystem_CampaignCategory cc
  JOIN NewsLetterSystem_CategorySubscriber cs ON cs.category_id = cc.category_id
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  WHERE cc.campaign_id = CampaignID AND cc.status_id = CampaignCategoryStatusID
    AND cs.status_id = CategorySubscriberStatusID AND s.status_id = SubscriberStatusID
    AND (COALESCE(RegularInterval, -1) < 0 OR cs.added_date <= v_now - INTERVAL RegularInterval DAY)
    AND NOT EXISTS (SELECT 1 FROM NewsLetterSystem_CampaignCategorySubscriber l
                    WHERE l.campaign_id = cc.campaign_id AND l.subscriber_id = s.subscriber_id)
  GROUP BY s.subscriber_id, s.subscriber_email
  ORDER BY s.subscriber_id;
END$$

-- As GetActiveSubscriber at the current time, first 1000.
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetTopNActiveSubscriber(IN CampaignID int,
  IN CampaignCategoryStatusID int, IN CategorySubscriberStatusID int, IN SubscriberStatusID int,
  IN RegularInterval int)
BEGIN
  SELECT s.subscriber_id, s.subscriber_email, MIN(cs.category_id) AS category_id
  FROM NewsLetterSystem_CampaignCategory cc
  JOIN NewsLetterSystem_CategorySubscriber cs ON cs.category_id = cc.category_id
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  WHERE cc.campaign_id = CampaignID AND cc.status_id = CampaignCategoryStatusID
    AND cs.status_id = CategorySubscriberStatusID AND s.status_id = SubscriberStatusID
    AND (COALESCE(RegularInterval, -1) < 0 OR cs.added_date <= NOW() - INTERVAL RegularInterval DAY)
    AND NOT EXISTS (SELECT 1 FROM NewsLetterSystem_CampaignCategorySubscriber l
                    WHERE l.campaign_id = cc.campaign_id AND l.subscriber_id = s.subscriber_id)
  GROUP BY s.subscriber_id, s.subscriber_email
  ORDER BY s.subscriber_id
  LIMIT 1000;
END$$

-- As GetActiveSubscriber for trial owners, first 100 (Now optional).
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetActiveSubscriberTrial(IN CampaignID int,
  IN CampaignCategoryStatusID int, IN CategorySubscriberStatusID int, IN SubscriberStatusID int,
  IN RegularInterval int, IN `Now` datetime)
BEGIN
  DECLARE v_now datetime DEFAULT COALESCE(`Now`, NOW());
  SELECT s.subscriber_id, s.subscriber_email, MIN(cs.category_id) AS category_id
  FROM NewsLetterSystem_CampaignCategory cc
  JOIN NewsLetterSystem_CategorySubscriber cs ON cs.category_id = cc.category_id
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id
  WHERE cc.campaign_id = CampaignID AND cc.status_id = CampaignCategoryStatusID
    AND cs.status_id = CategorySubscriberStatusID AND s.status_id = SubscriberStatusID
    AND (COALESCE(RegularInterval, -1) < 0 OR cs.added_date <= v_now - INTERVAL RegularInterval DAY)
    AND NOT EXISTS (SELECT 1 FROM NewsLetterSystem_CampaignCategorySubscriber l
                    WHERE l.campaign_id = cc.campaign_id AND l.subscriber_id = s.subscriber_id)
  GROUP BY s.subscriber_id, s.subscriber_email
  ORDER BY s.subscriber_id
  LIMIT 100;
END$$

-- End of a run: stamps the active links; a send-once campaign becomes Sent (1).
-- A recurring campaign keeps its status so it is picked up again.
CREATE PROCEDURE NewsLetterSystem_EmailDB_CompleteCampaign(IN CampaignID int)
BEGIN
  UPDATE NewsLetterSystem_CampaignCategory cc
  SET cc.sending_status_time = NOW()
  WHERE cc.campaign_id = CampaignID AND cc.status_id = 1;
  UPDATE NewsLetterSystem_EmailCampaign ec
  SET ec.status_id = 1
  WHERE ec.campaign_id = CampaignID AND ec.regular_interval < 0 AND ec.status_id IN (4, 5);
END$$

-- Next batch for the engine: up to MaxSubscribers active subscribers (status 1) with an active
-- membership (1) in an active category link (1) of the campaign, one row per subscriber
-- (category_id = the lowest qualifying category), none already in the sent log.
-- RegInterval -1: subscriber_id above the saved progress marker, in subscriber_id order.
-- RegInterval n >= 0: memberships added at least n days ago.
CREATE PROCEDURE NewsLetterSystem_EmailDB_GetCampaignSubscribers(IN CampaignID int, IN MaxSubscribers int, IN RegInterval int)
BEGIN
  DECLARE v_max int DEFAULT COALESCE(MaxSubscribers, 1000);
  DECLARE v_interval int DEFAULT COALESCE(RegInterval, -1);
  DECLARE v_last int DEFAULT COALESCE((SELECT ec.last_sent_subscriber_id FROM NewsLetterSystem_EmailCampaign ec
                                        WHERE ec.campaign_id = CampaignID), 0);
  SELECT s.subscriber_id, s.subscriber_email, x.category_id, s.count_sent, s.first_name,
         s.middle_name, s.last_name, s.job_title, s.company_name, s.home_phone, s.address1,
         s.address2, s.address3, s.city, s.state, co.country, s.postal_code, s.sub_post_code,
         s.custom_field1, s.custom_field2, s.custom_field3, s.ServerGroup
  FROM (SELECT cs.subscriber_id, MIN(cs.category_id) AS category_id
        FROM NewsLetterSystem_CampaignCategory cc
        JOIN NewsLetterSystem_Category c ON c.category_id = cc.category_id AND c.status_id <> 0
        JOIN NewsLetterSystem_CategorySubscriber cs ON cs.category_id = cc.category_id AND cs.status_id = 1
        WHERE cc.campaign_id = CampaignID AND cc.status_id = 1
          AND (v_interval < 0 OR cs.added_date <= NOW() - INTERVAL v_interval DAY)
        GROUP BY cs.subscriber_id) x
  JOIN NewsLetterSystem_EmailCampaign ec ON ec.campaign_id = CampaignID
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = x.subscriber_id
  LEFT JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id
  WHERE s.status_id = 1 AND s.user_id = ec.user_id
    AND (v_interval >= 0 OR s.subscriber_id > v_last)
    AND NOT EXISTS (SELECT 1 FROM NewsLetterSystem_CampaignCategorySubscriber l
                    WHERE l.campaign_id = ec.campaign_id AND l.subscriber_id = s.subscriber_id)
  ORDER BY s.subscriber_id
  LIMIT v_max;
END$$

CREATE PROCEDURE NewsLetterSystem_EmailDB_UpdateSubscriber(IN CampaignID int, IN SubscriberID int,
  IN StatusID int, IN UpdateTime datetime)
BEGIN
  UPDATE NewsLetterSystem_CampaignCategorySubscriber l
  SET l.status_id = StatusID, l.sending_status_time = COALESCE(UpdateTime, NOW())
  WHERE l.campaign_id = CampaignID AND l.subscriber_id = SubscriberID;
END$$

-- One sent-log row per call (batched by a DataAdapter: must always report 1 row).
CREATE PROCEDURE NewsLetterSystem_EmailDB_BatchAddCampaignCategorySubscriber(IN CampaignID int,
  IN CategoryID int, IN SubscriberID int, IN StatusID int, IN SendingStatusTime datetime)
BEGIN
  INSERT INTO NewsLetterSystem_CampaignCategorySubscriber (campaign_id, category_id, subscriber_id, status_id, sending_status_time)
  VALUES (CampaignID, COALESCE(CategoryID, 0), SubscriberID, COALESCE(StatusID, 1), COALESCE(SendingStatusTime, NOW()));
END$$

-- ---------------------------------------------------------------------------------------------
-- TemplateDB (src/Spread/Data/TemplateDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_TemplateDB_AddTemplate(OUT TemplateID int, IN `Name` varchar(250),
  IN SourcePath varchar(260), IN PreviewPath varchar(260), IN CreatedDate datetime,
  IN StatusID int, IN CategoryID int)
BEGIN
  INSERT INTO NewsLetterSystem_Template (template_name, template_content_url, template_preview_url,
    template_created_date, status_id, category_id)
  VALUES (`Name`, SourcePath, PreviewPath, COALESCE(CreatedDate, NOW()), COALESCE(StatusID, 1),
    COALESCE(CategoryID, 0));
  SET TemplateID = LAST_INSERT_ID();
END$$

-- Templates of a category; Cat_ID -1 = all private templates (category_id < 0).
CREATE PROCEDURE NewsLetterSystem_TemplateDB_GetTemplate(IN Cat_ID int)
BEGIN
  SELECT t.template_id, t.template_name, t.template_content_url, t.template_preview_url,
         t.template_created_date, t.template_date_edit, t.status_id, t.category_id
  FROM NewsLetterSystem_Template t
  WHERE (Cat_ID = -1 AND t.category_id < 0) OR (Cat_ID <> -1 AND t.category_id = Cat_ID)
  ORDER BY t.template_name, t.template_id;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_GetTemplateInfo(IN TemplateName varchar(250))
BEGIN
  SELECT t.template_id, t.template_name, t.template_content_url, t.template_preview_url,
         t.template_created_date, t.template_date_edit, t.status_id, t.category_id
  FROM NewsLetterSystem_Template t
  WHERE t.template_name = TemplateName;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_GetSingleTemplate(IN TemplateID int)
BEGIN
  SELECT t.template_id, t.template_name, t.template_content_url, t.template_preview_url,
         t.template_created_date, t.template_date_edit, t.status_id, t.category_id
  FROM NewsLetterSystem_Template t
  WHERE t.template_id = TemplateID;
END$$

-- The caller sends the id as text and reads one named column.
CREATE PROCEDURE NewsLetterSystem_TemplateDB_GetTemplateInfoByID(IN TemplateID varchar(20))
BEGIN
  SELECT t.template_id, t.template_name, t.template_content_url, t.template_preview_url,
         t.template_created_date, t.template_date_edit, t.status_id, t.category_id
  FROM NewsLetterSystem_Template t
  WHERE t.template_id = CAST(TemplateID AS SIGNED);
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplate(IN TemplateID int, IN TemplateName varchar(250),
  IN TemplateContentURL varchar(260), IN TemplatePreviewURL varchar(260),
  IN TemplateCreatedDate datetime, IN CategoryID int)
BEGIN
  UPDATE NewsLetterSystem_Template t
  SET t.template_name = TemplateName, t.template_content_url = TemplateContentURL,
      t.template_preview_url = TemplatePreviewURL,
      t.template_created_date = COALESCE(TemplateCreatedDate, t.template_created_date),
      t.template_date_edit = NOW(), t.category_id = COALESCE(CategoryID, t.category_id)
  WHERE t.template_id = TemplateID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplateName(IN TemplateID int, IN `Name` varchar(250), IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_Template t
  SET t.template_name = `Name`, t.template_date_edit = COALESCE(`Date`, NOW())
  WHERE t.template_id = TemplateID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplateSource(IN TemplateID int, IN `Source` varchar(260), IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_Template t
  SET t.template_content_url = `Source`, t.template_date_edit = COALESCE(`Date`, NOW())
  WHERE t.template_id = TemplateID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplatePreview(IN TemplateID int, IN Preview varchar(260), IN `Date` datetime)
BEGIN
  UPDATE NewsLetterSystem_Template t
  SET t.template_preview_url = Preview, t.template_date_edit = COALESCE(`Date`, NOW())
  WHERE t.template_id = TemplateID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplateStatus(IN TemplateID int, IN StatusID int)
BEGIN
  UPDATE NewsLetterSystem_Template t SET t.status_id = StatusID WHERE t.template_id = TemplateID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateDB_UpdateTemplateCategory(IN TemplateID int, IN `Date` datetime, IN CategoryID int)
BEGIN
  UPDATE NewsLetterSystem_Template t
  SET t.category_id = CategoryID, t.template_date_edit = COALESCE(`Date`, NOW())
  WHERE t.template_id = TemplateID;
END$$

-- ---------------------------------------------------------------------------------------------
-- TemplateCategoryDB (src/Spread/Data/TemplateCategoryDB.vb; the code's names carry a trailing
-- space, which SQL Server ignores)
-- ---------------------------------------------------------------------------------------------

-- Deletes the category and all its descendants.
CREATE PROCEDURE NewsLetterSystem_TemplateCategoryDB_DeleteCategory(IN cat_id int)
BEGIN
  DELETE tc FROM NewsLetterSystem_TemplateCategory tc
  JOIN (WITH RECURSIVE d AS (
          SELECT c.tempcat_id FROM NewsLetterSystem_TemplateCategory c WHERE c.tempcat_id = cat_id
          UNION ALL
          SELECT c.tempcat_id FROM NewsLetterSystem_TemplateCategory c JOIN d ON c.parent_id = d.tempcat_id)
        SELECT d.tempcat_id FROM d) x ON x.tempcat_id = tc.tempcat_id;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateCategoryDB_AddCategory(IN cat_name varchar(250), IN parent int)
BEGIN
  INSERT INTO NewsLetterSystem_TemplateCategory (category_name, parent_id) VALUES (cat_name, COALESCE(parent, 0));
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateCategoryDB_GetCategory(IN cat_id int)
BEGIN
  SELECT c.tempcat_id, c.category_name, c.parent_id
  FROM NewsLetterSystem_TemplateCategory c
  WHERE c.tempcat_id = cat_id;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateCategoryDB_GetChildren(IN cat_id int)
BEGIN
  SELECT c.tempcat_id, c.category_name, c.parent_id
  FROM NewsLetterSystem_TemplateCategory c
  WHERE c.parent_id = cat_id
  ORDER BY c.category_name;
END$$

-- All descendants, parents first; parentPath = tree value path of the parent ("0", "0/3", ...).
CREATE PROCEDURE NewsLetterSystem_TemplateCategoryDB_GetAllChildren(IN cat_id int)
BEGIN
  WITH RECURSIVE t AS (
    SELECT c.tempcat_id, c.category_name, c.parent_id,
           CAST(cat_id AS CHAR(1000)) AS parentPath, 1 AS lvl
    FROM NewsLetterSystem_TemplateCategory c
    WHERE c.parent_id = cat_id
    UNION ALL
    SELECT c.tempcat_id, c.category_name, c.parent_id,
           CONCAT(t.parentPath, '/', t.tempcat_id), t.lvl + 1
    FROM NewsLetterSystem_TemplateCategory c
    JOIN t ON c.parent_id = t.tempcat_id
  )
  SELECT t.tempcat_id, t.category_name, t.parent_id, t.parentPath
  FROM t
  ORDER BY t.lvl, t.category_name, t.tempcat_id;
END$$

-- ---------------------------------------------------------------------------------------------
-- TemplateFileDB (src/Spread/Data/TemplateFileDB.vb)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_AddFile(OUT FileID int, IN TemplateID int,
  IN FileName varchar(260), IN `Date` datetime)
BEGIN
  INSERT INTO NewsLetterSystem_TemplateFile (template_id, file_name, date_added)
  VALUES (TemplateID, FileName, COALESCE(`Date`, NOW()));
  SET FileID = LAST_INSERT_ID();
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_GetFile()
BEGIN
  SELECT f.file_id, f.template_id, f.file_name, f.date_added
  FROM NewsLetterSystem_TemplateFile f
  ORDER BY f.file_id;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_GetFileInSingleTemplate(IN TemplateID int)
BEGIN
  SELECT f.file_id, f.template_id, f.file_name, f.date_added
  FROM NewsLetterSystem_TemplateFile f
  WHERE f.template_id = TemplateID
  ORDER BY f.file_name;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_GetSingleFile(IN FileID int)
BEGIN
  SELECT f.file_id, f.template_id, f.file_name, f.date_added
  FROM NewsLetterSystem_TemplateFile f
  WHERE f.file_id = FileID;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_GetSingleFileByName(IN FileName varchar(260))
BEGIN
  SELECT f.file_id, f.template_id, f.file_name, f.date_added
  FROM NewsLetterSystem_TemplateFile f
  WHERE f.file_name = FileName
  ORDER BY f.file_id;
END$$

CREATE PROCEDURE NewsLetterSystem_TemplateFileDB_DeleteFile(IN FileID int)
BEGIN
  DELETE f FROM NewsLetterSystem_TemplateFile f WHERE f.file_id = FileID;
END$$

-- ---------------------------------------------------------------------------------------------
-- TrackingDB (src/Spread/Data/TrackingDB.vb)
-- ---------------------------------------------------------------------------------------------

-- Per campaign of the user: sent/failed mails, distinct opens and clicks, bounces, last send.
CREATE PROCEDURE NewsLetterSystem_TrackingDB_GetCampaign(IN UserID int)
BEGIN
  SELECT ec.campaign_id, ec.campaign_name, ec.status_id, cst.status, ec.schedule,
         (SELECT MAX(l.sending_status_time) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id) AS sent_date,
         (SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id AND l.status_id = 1) AS total_sent,
         (SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id AND l.status_id <> 1) AS total_failed,
         (SELECT COUNT(DISTINCT o.subscriber_id) FROM NewsLetterSystem_OpenTracking o
          WHERE o.campaign_id = ec.campaign_id) AS total_opened,
         (SELECT COUNT(DISTINCT k.subscriber_id) FROM NewsLetterSystem_URLTracking ut
          JOIN NewsLetterSystem_URLClick k ON k.link_id = ut.link_id
          WHERE ut.campaign_id = ec.campaign_id) AS total_clicked,
         (SELECT COUNT(DISTINCT b.subscriber_id) FROM newslettersystem_bounce b
          WHERE b.campaign_id = ec.campaign_id) AS total_bounced
  FROM NewsLetterSystem_EmailCampaign ec
  LEFT JOIN NewsLetterSystem_CampaignStatus cst ON cst.status_id = ec.status_id
  WHERE ec.user_id = UserID AND ec.status_id <> 0
  ORDER BY ec.campaign_id;
END$$

-- Tracked links of a campaign with click counts.
CREATE PROCEDURE NewsLetterSystem_TrackingDB_GetURLTracking(IN CampaignID int)
BEGIN
  SELECT ut.link_id, ut.campaign_id, ut.url,
         COUNT(k.click_id) AS total_clicks,
         COUNT(DISTINCT k.subscriber_id) AS unique_clicks,
         MAX(k.click_time) AS last_click
  FROM NewsLetterSystem_URLTracking ut
  LEFT JOIN NewsLetterSystem_URLClick k ON k.link_id = ut.link_id
  WHERE ut.campaign_id = CampaignID
  GROUP BY ut.link_id, ut.campaign_id, ut.url
  ORDER BY ut.link_id;
END$$

-- Subscribers who clicked a link (status_id = subscriber status; sending_status_time = last click;
-- user_id = the subscriber's owner).
CREATE PROCEDURE NewsLetterSystem_TrackingDB_GetURLSubTracking(IN LinkID int)
BEGIN
  SELECT s.subscriber_id, s.subscriber_email, s.status_id, s.user_id,
         MAX(k.click_time) AS sending_status_time, COUNT(*) AS clicks
  FROM NewsLetterSystem_URLClick k
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = k.subscriber_id
  WHERE k.link_id = LinkID
  GROUP BY s.subscriber_id, s.subscriber_email, s.status_id, s.user_id
  ORDER BY s.subscriber_id;
END$$

-- Subscribers who opened the campaign (sending_status_time = first open).
CREATE PROCEDURE NewsLetterSystem_TrackingDB_GetOpenTracking(IN CampaignID int)
BEGIN
  SELECT s.subscriber_id, s.subscriber_email, s.status_id,
         MIN(o.email_opening_time) AS sending_status_time, COUNT(*) AS opens
  FROM NewsLetterSystem_OpenTracking o
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = o.subscriber_id
  WHERE o.campaign_id = CampaignID
  GROUP BY s.subscriber_id, s.subscriber_email, s.status_id
  ORDER BY s.subscriber_id;
END$$

-- Sent log of the campaign (status_id = subscriber status; sent_status_id 1 sent / -1 error).
CREATE PROCEDURE NewsLetterSystem_TrackingDB_GetSentTracking(IN CampaignID int)
BEGIN
  SELECT l.subscriber_id, s.subscriber_email, s.status_id, l.sending_status_time,
         l.status_id AS sent_status_id, l.category_id
  FROM NewsLetterSystem_CampaignCategorySubscriber l
  JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = l.subscriber_id
  WHERE l.campaign_id = CampaignID
  ORDER BY l.id;
END$$

-- For the tracking site's click page: records one click on url of the campaign.
CREATE PROCEDURE NewsLetterSystem_TrackingDB_AddURLClick(IN campaign_id int, IN subscriber_id int, IN url varchar(2000))
BEGIN
  DECLARE v_link int DEFAULT (SELECT MIN(ut.link_id) FROM NewsLetterSystem_URLTracking ut
                              WHERE ut.campaign_id = campaign_id AND ut.url = url);
  IF v_link IS NULL THEN
    INSERT INTO NewsLetterSystem_URLTracking (campaign_id, url) VALUES (campaign_id, url);
    SET v_link = LAST_INSERT_ID();
  END IF;
  INSERT INTO NewsLetterSystem_URLClick (link_id, subscriber_id, click_time) VALUES (v_link, subscriber_id, NOW());
END$$

-- ---------------------------------------------------------------------------------------------
-- ReportDB (src/Spread/Data/ReportDB.vb)
-- ---------------------------------------------------------------------------------------------

-- Rebuilds the sent report of one campaign (campaign_id NULL = all campaigns).
CREATE PROCEDURE Spread_Report_BuildSent(IN campaign_id int)
BEGIN
  DECLARE v_cid int DEFAULT campaign_id;
  REPLACE INTO Spread_Report_Sent (campaign_id, user_id, email, campaign_name, status_id, schedule,
    sent_date, total_sent, total_failed, total_opened, total_clicked, total_bounced, total_spam,
    total_unsubscribed, built_date)
  SELECT ec.campaign_id, ec.user_id, u.Email, ec.campaign_name, ec.status_id, ec.schedule,
         (SELECT MAX(l.sending_status_time) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id),
         (SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id AND l.status_id = 1),
         (SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber l
          WHERE l.campaign_id = ec.campaign_id AND l.status_id <> 1),
         (SELECT COUNT(DISTINCT o.subscriber_id) FROM NewsLetterSystem_OpenTracking o
          WHERE o.campaign_id = ec.campaign_id),
         (SELECT COUNT(DISTINCT k.subscriber_id) FROM NewsLetterSystem_URLTracking ut
          JOIN NewsLetterSystem_URLClick k ON k.link_id = ut.link_id
          WHERE ut.campaign_id = ec.campaign_id),
         (SELECT COUNT(DISTINCT b.subscriber_id) FROM newslettersystem_bounce b
          WHERE b.campaign_id = ec.campaign_id),
         (SELECT COUNT(*) FROM Spread_Spam sp WHERE sp.campaign_id = ec.campaign_id),
         (SELECT COUNT(*) FROM Spread_Unsubscribe un WHERE un.campaign_id = ec.campaign_id),
         NOW()
  FROM NewsLetterSystem_EmailCampaign ec
  LEFT JOIN Users u ON u.UserID = ec.user_id
  WHERE v_cid IS NULL OR ec.campaign_id = v_cid;
END$$

CREATE PROCEDURE Spread_Report_BuildAllSent()
BEGIN
  CALL Spread_Report_BuildSent(NULL);
END$$

-- A repeat (same subscriber and campaign) fails on the PRIMARY KEY (caller returns 0).
CREATE PROCEDURE Spread_Report_InsertSpam(IN campaign_id int, IN subscriber_id int)
BEGIN
  INSERT INTO Spread_Spam (subscriber_id, campaign_id, report_date)
  VALUES (subscriber_id, COALESCE(campaign_id, -1), NOW());
END$$

CREATE PROCEDURE Spread_Report_InsertUnsubscribe(IN campaign_id int, IN subscriber_id int, IN `type` varchar(50))
BEGIN
  INSERT INTO Spread_Unsubscribe (subscriber_id, campaign_id, type, unsubscribe_date)
  VALUES (subscriber_id, COALESCE(campaign_id, -1), `type`, NOW());
END$$

-- One row per subscriber with that address (of the campaign's owner when campaign_id >= 0);
-- the same message UID again fails on the PRIMARY KEY (caller returns 0).
CREATE PROCEDURE Spread_Report_InsertBounce(IN UID varchar(100), IN subscriber_email varchar(250),
  IN delivery_status varchar(5), IN diagnostic_code varchar(1000), IN chkdate datetime,
  IN campaign_id int)
BEGIN
  DECLARE v_cid int DEFAULT COALESCE(campaign_id, -1);
  DECLARE v_owner int DEFAULT (SELECT ec.user_id FROM NewsLetterSystem_EmailCampaign ec WHERE ec.campaign_id = v_cid);
  INSERT INTO newslettersystem_bounce (uid, subscriber_id, subscriber_email, delivery_status,
    diagnostic_code, chkdate, campaign_id)
  SELECT UID, s.subscriber_id, s.subscriber_email, delivery_status, diagnostic_code, chkdate, v_cid
  FROM NewsLetterSystem_Subscriber s
  WHERE s.subscriber_email = TRIM(subscriber_email)
    AND (v_owner IS NULL OR s.user_id = v_owner);
END$$

-- Mails sent successfully by the user's campaigns (UserId -1 = all users).
CREATE PROCEDURE Spread_Report_TotalSent(IN UserId int)
BEGIN
  SELECT COUNT(*) AS total_sent
  FROM NewsLetterSystem_CampaignCategorySubscriber l
  JOIN NewsLetterSystem_EmailCampaign ec ON ec.campaign_id = l.campaign_id
  WHERE l.status_id = 1 AND (UserId IS NULL OR UserId = -1 OR ec.user_id = UserId);
END$$

-- ---------------------------------------------------------------------------------------------
-- ServerDB: SMTP servers by host, or by group (-1 = all)
-- ---------------------------------------------------------------------------------------------

CREATE PROCEDURE Spread_Server_getServer(IN Host_address varchar(100), IN GroupNo int)
BEGIN
  SELECT sv.server_id, sv.Host_addr, sv.Login_name, sv.Pwd, sv.Port, sv.SMTP_Auth, sv.ServerGroup
  FROM Spread_Server sv
  WHERE (Host_address IS NULL OR sv.Host_addr = Host_address)
    AND (GroupNo IS NULL OR GroupNo = -1 OR sv.ServerGroup = GroupNo)
  ORDER BY sv.ServerGroup, sv.server_id;
END$$

DELIMITER ;

-- ---------------------------------------------------------------------------------------------
-- Seed data
-- ---------------------------------------------------------------------------------------------

INSERT INTO NewsLetterSystem_Status (status_id, status) VALUES
(0, 'Deleted'), (1, 'Active'), (2, 'Expired'), (3, 'Unsubscribed'), (4, 'Trial'),
(5, 'Invisible'), (6, 'Hold'), (7, 'Permanently Deleted'), (8, 'Unconfirmed'),
(9, 'Undeliverable'), (10, 'Spam Reporter');

INSERT INTO NewsLetterSystem_CampaignStatus (status_id, status) VALUES
(0, 'Deleted'), (1, 'Sent'), (2, 'Draft'), (3, 'Pause'), (4, 'Sending'), (5, 'Waiting');

-- Role ids are fixed: the engine's appSetting "Admins" holds the Admins RoleID (1); the sites'
-- appSetting "Spreader_role" names the spreader role ("Spreaders").
INSERT INTO Roles (RoleID, RoleName) VALUES (1, 'Admins'), (2, 'Spreaders');

-- Administrator: admin@spread.local / admin. Password = SpreadSecurity.Encrypt("admin"):
-- MD5 of the UTF-16LE bytes, written as BitConverter.ToString ("XX-XX-...").
INSERT INTO Users (UserID, Name, Email, Password, status_id, date_registered, web_address)
VALUES (1, 'Admin', 'admin@spread.local', '19-A2-85-41-44-B6-3A-8F-76-17-A6-F2-25-01-9B-12', 1, NOW(), '');
INSERT INTO UserRoles (UserID, RoleID) VALUES (1, 1);
INSERT INTO NewsLetterSystem_UserOption (user_id, double_opt_in, language) VALUES (1, 0, NULL);

-- SMTP server group 0: the local test SMTP server.
INSERT INTO Spread_Server (Host_addr, Login_name, Pwd, Port, SMTP_Auth, ServerGroup)
VALUES ('127.0.0.1', '', '', 2525, 0, 0);

INSERT INTO NewsLetterSystem_Country (country_id, country) VALUES
(1,'Afghanistan'), (2,'Aland Islands'), (3,'Albania'), (4,'Algeria'), (5,'American Samoa'),
(6,'Andorra'), (7,'Angola'), (8,'Anguilla'), (9,'Antarctica'), (10,'Antigua and Barbuda'),
(11,'Argentina'), (12,'Armenia'), (13,'Aruba'), (14,'Australia'), (15,'Austria'),
(16,'Azerbaijan'), (17,'Bahamas'), (18,'Bahrain'), (19,'Bangladesh'), (20,'Barbados'),
(21,'Belarus'), (22,'Belgium'), (23,'Belize'), (24,'Benin'), (25,'Bermuda'), (26,'Bhutan'),
(27,'Bolivia'), (28,'Bonaire, Sint Eustatius and Saba'), (29,'Bosnia and Herzegovina'),
(30,'Botswana'), (31,'Bouvet Island'), (32,'Brazil'), (33,'British Indian Ocean Territory'),
(34,'Brunei Darussalam'), (35,'Bulgaria'), (36,'Burkina Faso'), (37,'Burundi'), (38,'Cabo Verde'),
(39,'Cambodia'), (40,'Cameroon'), (41,'Canada'), (42,'Cayman Islands'),
(43,'Central African Republic'), (44,'Chad'), (45,'Chile'), (46,'China'), (47,'Christmas Island'),
(48,'Cocos (Keeling) Islands'), (49,'Colombia'), (50,'Comoros'), (51,'Congo'),
(52,'Congo, Democratic Republic of the'), (53,'Cook Islands'), (54,'Costa Rica'),
(55,'Cote d''Ivoire'), (56,'Croatia'), (57,'Cuba'), (58,'Curacao'), (59,'Cyprus'),
(60,'Czech Republic'), (61,'Denmark'), (62,'Djibouti'), (63,'Dominica'), (64,'Dominican Republic'),
(65,'Ecuador'), (66,'Egypt'), (67,'El Salvador'), (68,'Equatorial Guinea'), (69,'Eritrea'),
(70,'Estonia'), (71,'Eswatini'), (72,'Ethiopia'), (73,'Falkland Islands (Malvinas)'),
(74,'Faroe Islands'), (75,'Fiji'), (76,'Finland'), (77,'France'), (78,'French Guiana'),
(79,'French Polynesia'), (80,'French Southern Territories'), (81,'Gabon'), (82,'Gambia'),
(83,'Georgia'), (84,'Germany'), (85,'Ghana'), (86,'Gibraltar'), (87,'Greece'), (88,'Greenland'),
(89,'Grenada'), (90,'Guadeloupe'), (91,'Guam'), (92,'Guatemala'), (93,'Guernsey'), (94,'Guinea'),
(95,'Guinea-Bissau'), (96,'Guyana'), (97,'Haiti'), (98,'Heard Island and McDonald Islands'),
(99,'Holy See'), (100,'Honduras'), (101,'Hong Kong'), (102,'Hungary'), (103,'Iceland'),
(104,'India'), (105,'Indonesia'), (106,'Iran'), (107,'Iraq'), (108,'Ireland'), (109,'Isle of Man'),
(110,'Israel'), (111,'Italy'), (112,'Jamaica'), (113,'Japan'), (114,'Jersey'), (115,'Jordan'),
(116,'Kazakhstan'), (117,'Kenya'), (118,'Kiribati'),
(119,'Korea, Democratic People''s Republic of'), (120,'Korea, Republic of'), (121,'Kuwait'),
(122,'Kyrgyzstan'), (123,'Lao People''s Democratic Republic'), (124,'Latvia'), (125,'Lebanon'),
(126,'Lesotho'), (127,'Liberia'), (128,'Libya'), (129,'Liechtenstein'), (130,'Lithuania'),
(131,'Luxembourg'), (132,'Macao'), (133,'Madagascar'), (134,'Malawi'), (135,'Malaysia'),
(136,'Maldives'), (137,'Mali'), (138,'Malta'), (139,'Marshall Islands'), (140,'Martinique'),
(141,'Mauritania'), (142,'Mauritius'), (143,'Mayotte'), (144,'Mexico'), (145,'Micronesia'),
(146,'Moldova'), (147,'Monaco'), (148,'Mongolia'), (149,'Montenegro'), (150,'Montserrat'),
(151,'Morocco'), (152,'Mozambique'), (153,'Myanmar'), (154,'Namibia'), (155,'Nauru'),
(156,'Nepal'), (157,'Netherlands'), (158,'New Caledonia'), (159,'New Zealand'), (160,'Nicaragua'),
(161,'Niger'), (162,'Nigeria'), (163,'Niue'), (164,'Norfolk Island'), (165,'North Macedonia'),
(166,'Northern Mariana Islands'), (167,'Norway'), (168,'Oman'), (169,'Pakistan'), (170,'Palau'),
(171,'Palestine'), (172,'Panama'), (173,'Papua New Guinea'), (174,'Paraguay'), (175,'Peru'),
(176,'Philippines'), (177,'Pitcairn'), (178,'Poland'), (179,'Portugal'), (180,'Puerto Rico'),
(181,'Qatar'), (182,'Reunion'), (183,'Romania'), (184,'Russian Federation'), (185,'Rwanda'),
(186,'Saint Barthelemy'), (187,'Saint Helena, Ascension and Tristan da Cunha'),
(188,'Saint Kitts and Nevis'), (189,'Saint Lucia'), (190,'Saint Martin'),
(191,'Saint Pierre and Miquelon'), (192,'Saint Vincent and the Grenadines'), (193,'Samoa'),
(194,'San Marino'), (195,'Sao Tome and Principe'), (196,'Saudi Arabia'), (197,'Senegal'),
(198,'Serbia'), (199,'Seychelles'), (200,'Sierra Leone'), (201,'Singapore'), (202,'Sint Maarten'),
(203,'Slovakia'), (204,'Slovenia'), (205,'Solomon Islands'), (206,'Somalia'), (207,'South Africa'),
(208,'South Georgia and the South Sandwich Islands'), (209,'South Sudan'), (210,'Spain'),
(211,'Sri Lanka'), (212,'Sudan'), (213,'Suriname'), (214,'Svalbard and Jan Mayen'), (215,'Sweden'),
(216,'Switzerland'), (217,'Syrian Arab Republic'), (218,'Taiwan'), (219,'Tajikistan'),
(220,'Tanzania'), (221,'Thailand'), (222,'Timor-Leste'), (223,'Togo'), (224,'Tokelau'),
(225,'Tonga'), (226,'Trinidad and Tobago'), (227,'Tunisia'), (228,'Turkey'), (229,'Turkmenistan'),
(230,'Turks and Caicos Islands'), (231,'Tuvalu'), (232,'Uganda'), (233,'Ukraine'),
(234,'United Arab Emirates'), (235,'United Kingdom'), (236,'United States'),
(237,'United States Minor Outlying Islands'), (238,'Uruguay'), (239,'Uzbekistan'), (240,'Vanuatu'),
(241,'Venezuela'), (242,'Viet Nam'), (243,'Virgin Islands, British'), (244,'Virgin Islands, U.S.'),
(245,'Wallis and Futuna'), (246,'Western Sahara'), (247,'Yemen'), (248,'Zambia'), (249,'Zimbabwe');
