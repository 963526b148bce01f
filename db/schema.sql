CREATE TABLE purchasedocument_log (
  id INT AUTO_INCREMENT PRIMARY KEY,
  supplier_id INT NOT NULL,
  document_number VARCHAR(50) NOT NULL,
  file_head VARCHAR(255) NOT NULL,
  file_details VARCHAR(255) NOT NULL DEFAULT '',
  file_folder VARCHAR(255) NOT NULL,
  log_date DATE NOT NULL,
  log_status INT NOT NULL DEFAULT 0,
  log_updatedate DATETIME NOT NULL,
  log_error TEXT NULL
);

CREATE TABLE productregion (
  regionid INT PRIMARY KEY,
  ip_connection VARCHAR(255) NULL,
  ftpusername VARCHAR(100) NULL,
  ftppassword VARCHAR(100) NULL
);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID INT NOT NULL,
  PropertyID INT NOT NULL,
  KeyID INT NOT NULL,
  PropertyTextValue VARCHAR(255) NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);
