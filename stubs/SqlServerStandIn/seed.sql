-- Seed rows for runs on this machine: the FTP logons point at the loopback FTP server of the
-- README and at folders under /tmp/ftpchecker; tblMapping pairs each BHF field (by its place in
-- the file, from 1) with the column that a new practice gets it in.
USE priteBexEDI
GO
INSERT INTO tblFTPDetails VALUES
    ('BHF', 'DATABASESERVER', 'ftp://127.0.0.1:2121', 'ftpchecker', 'ftpchecker', '/BHF/', '/tmp/ftpchecker/BHF/', '/tmp/ftpchecker/BHF/Logs/', '/tmp/ftpchecker/BHF/Backup/', 0),
    ('Mem', 'DATABASESERVER', 'ftp://127.0.0.1:2121', 'ftpchecker', 'ftpchecker', '/Members/', '/tmp/ftpchecker/Members/', '/tmp/ftpchecker/Members/', '', 1),
    ('Ortho', 'DATABASESERVER', 'ftp://127.0.0.1:2121', 'ftpchecker', 'ftpchecker', '/Ortho/', '/tmp/ftpchecker/Ortho/', '/tmp/ftpchecker/Ortho/', '', 0);
INSERT INTO tblLogInfo VALUES ('BHF-DailyImport', '2026-01-01');
GO
USE db_priteBex_Prod
GO
INSERT INTO tblMapping VALUES
    (1, 'tblMHCP', 'intBHFID', 'DB_ID'),
    (2, 'tblMHCP', 'nGrpPracNo', 'Practice_No'),
    (3, 'tblMHCP', 'nPracNo', 'Personal_PracticeNo'),
    (4, 'tblMHCP', 'nPartnerNo', 'Partner_No'),
    (5, 'tblMHCP', 'nSAMDONo', 'Council_No'),
    (6, 'tblMHCP', 'fk_Values_Dicipline', 'Provider_Dicipline'),
    (7, 'tblMHCP', 'tPracSubDicipline', 'Provider_Sub_Dicipline'),
    (8, 'tblMHCP', 'tGrpPracDicipline', 'Practice_Dicipline'),
    (9, 'tblMHCP', 'tGrpPracSubDicipline', 'Practice_Sub_Dicipline'),
    (10, 'tblMHCP', 'tPracType', 'Practice_Type'),
    (11, 'tblMHCP', 'tTitle', 'Title'),
    (12, 'tblMHCP', 'tInitials', 'Initials'),
    (13, 'tblMHCP', 'tFirstName', 'First_Name'),
    (14, 'tblMHCP', 'tSurname', 'Surname'),
    (15, 'tblMHCP', 'tPracticeName', 'Practice_Name'),
    (16, 'tblMHCP', 'tTradingName', 'Trading Name'),
    (17, 'tblMHCP', 'tID', 'ID_No'),
    (18, 'tblMHCP', 'tIDType', 'Number_Type'),
    (19, 'tblMHCP', 'tCountry', 'Reg_Country_code'),
    (20, 'tblMHCP', 'dRegStartDate', 'Registration_Date'),
    (21, 'tblMHCP', 'dteRegEffDate', 'Date_Effective'),
    (22, 'tblAddress', 'tPhAd1', 'Phys_Addr1'),
    (23, 'tblAddress', 'tPhAd2', 'Phys_Addr2'),
    (24, 'tblAddress', 'tPhAd3', 'Phys_Addr3'),
    (25, 'tblAddress', 'tPhAd4', 'Phys_Town'),
    (26, 'tblAddress', 'tPhyProvince', 'Physical_Province_Code'),
    (27, 'tblAddress', 'tPhyCountry', 'Phys_countryCode'),
    (28, 'tblAddress', 'tPosAd1', 'Post_Addr1'),
    (29, 'tblAddress', 'tPosAd2', 'Post_Addr2'),
    (30, 'tblAddress', 'tPosAd3', 'Post_Addr3'),
    (31, 'tblAddress', 'tPosAd4', 'Post_Town'),
    (32, 'tblAddress', 'tPosCode', 'Post_Code'),
    (33, 'tblAddress', 'tPosProvince', 'Postal_Province_Code'),
    (34, 'tblAddress', 'tPosCountry', 'Pos_CountryCode'),
    (35, 'tblAddress', 'tTelNo', 'Tel_No'),
    (36, 'tblAddress', 'tFaxNo', 'Fax_Number'),
    (37, 'tblAddress', 'tEmail', 'E_Mail_Adr'),
    (38, 'tblAddress', 'tEMGTelNo', 'Emergency_Tel_No'),
    (39, 'tblMHCP', 'tPayMethod', 'Pay_Method'),
    (40, 'tblMHCP', 'tBank', 'Bank_Code'),
    (41, 'tblMHCP', 'tBnkBranch', 'Bank_Branch'),
    (42, 'tblMHCP', 'tBnkBranchCode', 'Bank_Branch_code'),
    (43, 'tblMHCP', 'tBnkAccNo', 'Bank_Account_No'),
    (44, 'tblMHCP', 'tBnkAccType', 'Account_Type'),
    (45, 'tblMHCP', 'tVATNo', 'VAT_No'),
    (46, 'tblMHCP', 'nNumPartners', 'Num_Partners'),
    (47, 'tblMHCP', 'blnIsCo', 'Inc_Co'),
    (48, 'tblMHCP', 'tCoRegNo', 'Co_REg_No'),
    (49, 'tblMHCP', 'blnDispensing', 'Dispensing'),
    (50, 'tblMHCP', 'dteDispensing', 'Dispensing Date'),
    (51, 'tblMHCP', 'blnEDI', 'EDI_User'),
    (52, 'tblMHCP', 'txtEDIVAN', 'EDI_VAN'),
    (53, 'tblMHCP', 'dteLastUpdate', 'Last_Update'),
    (54, 'tblMHCP', 'tStatus', 'Active_Flag'),
    (55, 'tblMHCP', 'txtLastAction', 'Last_Action'),
    (56, 'tblMHCP', 'tPrevStatus', 'Prev_Status');
GO
