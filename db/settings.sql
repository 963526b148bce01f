-- The supplier FTP settings that the page reads. These point at the FTP server that run.sh
-- starts on this machine; for a supplier's server, put its host:port, user, password and folder here.
INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyTextValue)
VALUES (3, 17, 1, 'edi,s=127.0.0.1:2121,u=edi,p=edi-ftp,f=po');
INSERT INTO productregion (regionid, ip_connection, ftpusername, ftppassword)
VALUES (1, '127.0.0.1:2121', 'edi', 'edi-ftp');
