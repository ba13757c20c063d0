-- ninja_configuration
CREATE TABLE IF NOT EXISTS ninja_configuration (
  GUID varchar(32) NOT NULL DEFAULT '',
  AprTemplatePath varchar(255) NOT NULL DEFAULT '',
  DownloadFileName varchar(255) NOT NULL DEFAULT '',
  UseCryptedParams tinyint(1) NOT NULL DEFAULT 0,
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_configuration_forms
CREATE TABLE IF NOT EXISTS ninja_configuration_forms (
  GUID varchar(32) NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_consts
CREATE TABLE IF NOT EXISTS ninja_consts (
  GUID varchar(32) NOT NULL DEFAULT '',
  SettingType int NOT NULL DEFAULT 0,
  settingValue mediumtext NOT NULL DEFAULT '',
  settingData longblob NULL,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_agents
CREATE TABLE IF NOT EXISTS ninja_agents (
  GUID varchar(32) NOT NULL DEFAULT '',
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_schemes
CREATE TABLE IF NOT EXISTS ninja_schemes (
  GUID varchar(32) NOT NULL DEFAULT '',
  Description varchar(255) NOT NULL DEFAULT '',
  phoneId varchar(255) NOT NULL DEFAULT '',
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  IsBrand tinyint(1) NOT NULL DEFAULT 0,
  ValidUntil datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  pollIndex int NOT NULL DEFAULT 0,
  priorPoll tinyint(1) NOT NULL DEFAULT 0,
  pollTimer int NOT NULL DEFAULT 0,
  maxLicences int NOT NULL DEFAULT 0,
  disablePoll tinyint(1) NOT NULL DEFAULT 0,
  ACSActive tinyint(1) NOT NULL DEFAULT 0,
  ACSServer varchar(255) NOT NULL DEFAULT '',
  forceDisplayName tinyint(1) NOT NULL DEFAULT 0,
  forceUsername tinyint(1) NOT NULL DEFAULT 0,
  forceAuthUsername tinyint(1) NOT NULL DEFAULT 0,
  forcePassword tinyint(1) NOT NULL DEFAULT 0,
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_params
CREATE TABLE IF NOT EXISTS ninja_params (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  paramsType int NOT NULL DEFAULT 0,
  messageType int NOT NULL DEFAULT 0,
  LCID varchar(255) NOT NULL DEFAULT '',
  params mediumtext NOT NULL DEFAULT '',
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_files
CREATE TABLE IF NOT EXISTS ninja_files (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  FileName varchar(255) NOT NULL DEFAULT '',
  FileSize int NOT NULL DEFAULT 0,
  FileBytes longblob NULL,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_groups
CREATE TABLE IF NOT EXISTS ninja_groups (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  pollIndex int NOT NULL DEFAULT 0,
  priorPoll tinyint(1) NOT NULL DEFAULT 0,
  params mediumtext NOT NULL DEFAULT '',
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_accounts
CREATE TABLE IF NOT EXISTS ninja_accounts (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  GroupGUID varchar(32) NOT NULL DEFAULT '',
  Description varchar(255) NOT NULL DEFAULT '',
  IntUsername varchar(255) NOT NULL DEFAULT '',
  IntPassword varchar(255) NOT NULL DEFAULT '',
  CostUnit varchar(255) NOT NULL DEFAULT '',
  PcInfo varchar(255) NOT NULL DEFAULT '',
  pollIndex int NOT NULL DEFAULT 0,
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_accountcredentials
CREATE TABLE IF NOT EXISTS ninja_accountcredentials (
  GUID varchar(32) NOT NULL DEFAULT (REPLACE(UUID(),'-','')),
  AccountGUID varchar(32) NOT NULL DEFAULT '',
  CredentialsIndex int NOT NULL DEFAULT 0,
  DisplayName varchar(255) NOT NULL DEFAULT '',
  Username varchar(255) NOT NULL DEFAULT '',
  AuthUsername varchar(255) NOT NULL DEFAULT '',
  Password varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_contact_groups
CREATE TABLE IF NOT EXISTS ninja_contact_groups (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_contacts
CREATE TABLE IF NOT EXISTS ninja_contacts (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_messages
CREATE TABLE IF NOT EXISTS ninja_messages (
  GUID varchar(32) NOT NULL DEFAULT '',
  messageType int NOT NULL DEFAULT 0,
  LCID varchar(255) NOT NULL DEFAULT '',
  messageXML mediumtext NOT NULL DEFAULT '',
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_messages_editor
CREATE TABLE IF NOT EXISTS ninja_messages_editor (
  GUID varchar(32) NOT NULL DEFAULT '',
  Message mediumtext NOT NULL DEFAULT '',
  Width int NOT NULL DEFAULT 0,
  Height int NOT NULL DEFAULT 0,
  Modal tinyint(1) NOT NULL DEFAULT 0,
  FadeInMs int NOT NULL DEFAULT 0,
  FormBorder tinyint(1) NOT NULL DEFAULT 0,
  Position int NOT NULL DEFAULT 0,
  TopMost tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_poll_action
CREATE TABLE IF NOT EXISTS ninja_poll_action (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  GroupGUID varchar(32) NOT NULL DEFAULT '',
  AccountGUID varchar(32) NOT NULL DEFAULT '',
  PollActionID varchar(255) NOT NULL DEFAULT '',
  PollDateLimit datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_poll_message
CREATE TABLE IF NOT EXISTS ninja_poll_message (
  GUID varchar(32) NOT NULL DEFAULT '',
  MessageEditorGUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  GroupGUID varchar(32) NOT NULL DEFAULT '',
  AccountGUID varchar(32) NOT NULL DEFAULT '',
  PollMessageID varchar(255) NOT NULL DEFAULT '',
  MessageDateLimit datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_polls
CREATE TABLE IF NOT EXISTS ninja_polls (
  LICID varchar(255) NOT NULL DEFAULT '',
  LCID int NOT NULL DEFAULT 0,
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  AccountGUID varchar(32) NOT NULL DEFAULT '',
  PollDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UNIQUE KEY LICID_SchemeGUID (LICID, SchemeGUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_polls_incoming
CREATE TABLE IF NOT EXISTS ninja_polls_incoming (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  LICID varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_logs
CREATE TABLE IF NOT EXISTS ninja_logs (
  GUID varchar(32) NOT NULL DEFAULT '',
  schemeGUID varchar(32) NOT NULL DEFAULT '',
  accountGUID varchar(32) NOT NULL DEFAULT '',
  reqLCID varchar(255) NOT NULL DEFAULT '',
  reqLIC varchar(255) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  VersionID varchar(255) NOT NULL DEFAULT '',
  WindowsUser varchar(255) NOT NULL DEFAULT '',
  LocalIP varchar(255) NOT NULL DEFAULT '',
  reqDisplayName varchar(255) NOT NULL DEFAULT '',
  reqUsername varchar(255) NOT NULL DEFAULT '',
  reqAuthUsername varchar(255) NOT NULL DEFAULT '',
  reqPassword varchar(255) NOT NULL DEFAULT '',
  reqIntUsername varchar(255) NOT NULL DEFAULT '',
  reqIntPassword varchar(255) NOT NULL DEFAULT '',
  errorIndex int NOT NULL DEFAULT 0,
  responseParams mediumtext NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_logs_poll_force_demo
CREATE TABLE IF NOT EXISTS ninja_logs_poll_force_demo (
  GUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  LICID varchar(255) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  ParentTagStr varchar(255) NOT NULL DEFAULT '',
  Reason int NOT NULL DEFAULT 0,
  SyncSuccessful tinyint(1) NOT NULL DEFAULT 0,
  Request text NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_backups
CREATE TABLE IF NOT EXISTS ninja_backups (
  GUID varchar(32) NOT NULL DEFAULT '',
  DataLength int NOT NULL DEFAULT 0,
  CntTables int NOT NULL DEFAULT 0,
  CntRows int NOT NULL DEFAULT 0,
  CntErrors int NOT NULL DEFAULT 0,
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
  GUID varchar(32) NOT NULL DEFAULT '',
  CustomerGUID varchar(255) NOT NULL DEFAULT '',
  ShopCustomerGUID varchar(255) NOT NULL DEFAULT '',
  ShopInvoiceGUID varchar(255) NOT NULL DEFAULT '',
  ShopArticleGUID varchar(255) NOT NULL DEFAULT '',
  CustomerNumber varchar(255) NOT NULL DEFAULT '',
  CustomerNumber2 varchar(255) NOT NULL DEFAULT '',
  InvoiceNumber varchar(255) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  BrandID int NOT NULL DEFAULT 0,
  RequestedOn datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  LicenseCounter int NOT NULL DEFAULT 0,
  Factor double NOT NULL DEFAULT 0,
  IsActive tinyint(1) NOT NULL DEFAULT 0,
  IsTestKey tinyint(1) NOT NULL DEFAULT 0,
  LicenseDate datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  ValidUntil datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  Firstname varchar(255) NOT NULL DEFAULT '',
  Lastname varchar(255) NOT NULL DEFAULT '',
  Company varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ChangedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_phoneids
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids (
  GUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  PhoneId varchar(255) NOT NULL DEFAULT '',
  PhoneStatus int NOT NULL DEFAULT 0,
  SoftwareVersion varchar(255) NOT NULL DEFAULT '',
  LocalIP varchar(255) NOT NULL DEFAULT '',
  WinUser varchar(255) NOT NULL DEFAULT '',
  LastVersionUpdate datetime NOT NULL DEFAULT '1899-12-31 00:00:00',
  PreviousPhoneId varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_params
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_params (
  GUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  Name varchar(255) NOT NULL DEFAULT '',
  Value varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_logs
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_logs (
  GUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  PhoneId varchar(255) NOT NULL DEFAULT '',
  SoftwareVersion varchar(255) NOT NULL DEFAULT '',
  PhoneStatus int NOT NULL DEFAULT 0,
  Reason int NOT NULL DEFAULT 0,
  ReasonString varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_phoneids_logs
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids_logs (
  GUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  PhoneId varchar(255) NOT NULL DEFAULT '',
  PhoneStatus int NOT NULL DEFAULT 0,
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_errorlogs
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_errorlogs (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  CustomerNumber varchar(255) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  PhoneId varchar(255) NOT NULL DEFAULT '',
  MD5 varchar(255) NOT NULL DEFAULT '',
  BrandID int NOT NULL DEFAULT 0,
  ErrorType int NOT NULL DEFAULT 0,
  ErrorString varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_codes_yodalogs
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_yodalogs (
  GUID varchar(32) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  LICID varchar(255) NOT NULL DEFAULT '',
  PreviousLICID varchar(255) NOT NULL DEFAULT '',
  ValidationDone tinyint(1) NOT NULL DEFAULT 0,
  PhoneStatus int NOT NULL DEFAULT 0,
  ValidateStatus int NOT NULL DEFAULT 0,
  UnregReason int NOT NULL DEFAULT 0,
  StrDecrypted tinyint(1) NOT NULL DEFAULT 0,
  VersionID varchar(255) NOT NULL DEFAULT '',
  LocalIP varchar(255) NOT NULL DEFAULT '',
  WinUser varchar(255) NOT NULL DEFAULT '',
  User varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_request_customers
CREATE TABLE IF NOT EXISTS ninja_keys_license_request_customers (
  GUID varchar(32) NOT NULL DEFAULT '',
  IsActive tinyint(1) NOT NULL DEFAULT 0,
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_request_license
CREATE TABLE IF NOT EXISTS ninja_keys_license_request_license (
  GUID varchar(32) NOT NULL DEFAULT '',
  CustomerGUID varchar(255) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  Salt varchar(255) NOT NULL DEFAULT '',
  BrandID int NOT NULL DEFAULT 0,
  InvoiceNumber varchar(255) NOT NULL DEFAULT '',
  CustomerNumber varchar(255) NOT NULL DEFAULT '',
  Quantity int NOT NULL DEFAULT 0,
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ninja_keys_license_request_license_h
CREATE TABLE IF NOT EXISTS ninja_keys_license_request_license_h (
  GUID varchar(32) NOT NULL DEFAULT '',
  CustomerGUID varchar(255) NOT NULL DEFAULT '',
  SchemeGUID varchar(32) NOT NULL DEFAULT '',
  RequestType int NOT NULL DEFAULT 0,
  InvoiceNumber varchar(255) NOT NULL DEFAULT '',
  CustomerNumber varchar(255) NOT NULL DEFAULT '',
  Quantity int NOT NULL DEFAULT 0,
  LicenseKey varchar(255) NOT NULL DEFAULT '',
  CreatedDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ak_credentials
CREATE TABLE IF NOT EXISTS ak_credentials (
  strTicket varchar(255) NOT NULL DEFAULT '',
  strSIPUser varchar(255) NOT NULL DEFAULT '',
  strSIPPassword varchar(255) NOT NULL DEFAULT '',
  strSIPDisplayName varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (strTicket)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- web_phone_api_users
CREATE TABLE IF NOT EXISTS web_phone_api_users (
  GUID varchar(32) NOT NULL DEFAULT '',
  isActive tinyint(1) NOT NULL DEFAULT 0,
  firstname varchar(255) NOT NULL DEFAULT '',
  lastname varchar(255) NOT NULL DEFAULT '',
  email varchar(255) NOT NULL DEFAULT '',
  username varchar(255) NOT NULL DEFAULT '',
  password varchar(255) NOT NULL DEFAULT '',
  settings mediumtext NOT NULL DEFAULT '',
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- web_phone_api_user_logs
CREATE TABLE IF NOT EXISTS web_phone_api_user_logs (
  GUID varchar(32) NOT NULL DEFAULT '',
  UserGUID varchar(32) NOT NULL DEFAULT '',
  LoginDate datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (GUID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
