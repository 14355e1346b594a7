-- Tables behind the Graphical Assessment page (MariaDB).
CREATE TABLE HospitalSettings (
  WebImagePath VARCHAR(250) NOT NULL,  -- http address that publishes the image FTP store's root
  FtpImagePath VARCHAR(250) NOT NULL,  -- ftp://host:port of that store
  FtpUserName VARCHAR(50) NOT NULL,
  FtpPassword VARCHAR(50) NOT NULL
);

CREATE TABLE Doctor (
  DoCode VARCHAR(20) PRIMARY KEY,
  DoName VARCHAR(100) NOT NULL,
  Dp_code VARCHAR(20) NOT NULL
);

-- Images a doctor may draw on: a department's templates (patFile 'N', in /OPerImages)
-- and a patient's own images (patFile 'Y', in /<PT_NO>/<Phy_DESC>).
CREATE TABLE OperationImage (
  OIN_SLNO INT PRIMARY KEY,
  OIC_DESC VARCHAR(200) NOT NULL,
  OIC_FILENAME VARCHAR(200) NOT NULL,
  patFile CHAR(1) NOT NULL DEFAULT 'N',
  Dp_code VARCHAR(20) NULL,
  PT_NO VARCHAR(20) NULL,
  Phy_DESC VARCHAR(100) NULL
);

-- The FTP store that keeps a patient's files.
CREATE TABLE PatientFileStore (
  PT_NO VARCHAR(20) PRIMARY KEY,
  SFC_FTPPATH VARCHAR(250) NULL,
  SFC_FTPPATHUSNAME VARCHAR(50) NULL,
  SFC_FTPPATHPWD VARCHAR(50) NULL
);

-- Drawings saved for a patient's visit (VisitNo) or admission (IPNo) by a doctor, one per image drawn on.
CREATE TABLE PatientImage (
  PT_NO VARCHAR(20) NOT NULL,
  VisitNo VARCHAR(20) NOT NULL DEFAULT '',
  IPNo VARCHAR(20) NOT NULL DEFAULT '',
  DoCode VARCHAR(20) NOT NULL,
  OIN_SLNO INT NOT NULL,
  FILENAME VARCHAR(200) NOT NULL CHECK (FILENAME <> ''),
  DESCRIPTION VARCHAR(1000) NOT NULL DEFAULT '',
  Phy_DESC VARCHAR(100) NOT NULL,
  FileSize VARCHAR(20) NOT NULL DEFAULT '0',
  FileType VARCHAR(20) NOT NULL DEFAULT 'Image',
  SavedOn TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (PT_NO, VisitNo, IPNo, DoCode, OIN_SLNO)
);
