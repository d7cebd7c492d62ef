-- The program's two databases. tmpBHF holds the BHF practice file's fields in file order:
-- SqlBulkCopy fills it by ordinal, and a 1 at position i of Change_Code(Revised) flags the
-- column at ordinal i, whose tblMapping.intBHFSeqNO is i + 1.
CREATE DATABASE priteBexEDI
GO
USE priteBexEDI
GO
CREATE TABLE tblFTPDetails (
    Type nvarchar(10), System nvarchar(50), URL nvarchar(255), LogonName nvarchar(50), LogonPassword nvarchar(50),
    Directory nvarchar(255), SaveFolder nvarchar(255), LogFolder nvarchar(255), BackupFolder nvarchar(255), RemoveFiles bit);
CREATE TABLE tblLogInfo (txtType nvarchar(50), dteLastDate datetime);
GO
CREATE DATABASE db_priteBex_Prod
GO
USE db_priteBex_Prod
GO
CREATE TABLE tmpBHF (
    DB_ID nvarchar(10), Practice_No nvarchar(10), Personal_PracticeNo nvarchar(10), Partner_No nvarchar(10), Council_No nvarchar(10),
    Provider_Dicipline nvarchar(5), Provider_Sub_Dicipline nvarchar(5), Practice_Dicipline nvarchar(5), Practice_Sub_Dicipline nvarchar(5),
    Practice_Type nvarchar(5), Title nvarchar(10), Initials nvarchar(10), First_Name nvarchar(50), Surname nvarchar(50), Practice_Name nvarchar(100),
    [Trading Name] nvarchar(100), ID_No nvarchar(20), Number_Type nvarchar(5), Reg_Country_code nvarchar(5), Registration_Date nvarchar(8),
    Date_Effective nvarchar(8), Phys_Addr1 nvarchar(50), Phys_Addr2 nvarchar(50), Phys_Addr3 nvarchar(50), Phys_Town nvarchar(50),
    Physical_Province_Code nvarchar(5), Phys_countryCode nvarchar(5), Post_Addr1 nvarchar(50), Post_Addr2 nvarchar(50), Post_Addr3 nvarchar(50),
    Post_Town nvarchar(50), Post_Code nvarchar(10), Postal_Province_Code nvarchar(5), Pos_CountryCode nvarchar(5), Tel_No nvarchar(20),
    Fax_Number nvarchar(20), E_Mail_Adr nvarchar(100), Emergency_Tel_No nvarchar(20), Pay_Method nvarchar(5), Bank_Code nvarchar(10),
    Bank_Branch nvarchar(50), Bank_Branch_code nvarchar(10), Bank_Account_No nvarchar(20), Account_Type nvarchar(5), VAT_No nvarchar(20),
    Num_Partners nvarchar(5), Inc_Co nvarchar(1), Co_REg_No nvarchar(20), Dispensing nvarchar(1), [Dispensing Date] nvarchar(8),
    EDI_User nvarchar(1), EDI_VAN nvarchar(20), Last_Update nvarchar(8), Active_Flag char(1), Last_Action char(1), Prev_Status char(1),
    [Change_Code(Revised)] nvarchar(60))
GO
CREATE VIEW lstBHF AS SELECT * FROM tmpBHF
GO
CREATE TABLE tblMapping (intBHFSeqNO int, txtTable nvarchar(20), txtColumn nvarchar(50), txtBHFField nvarchar(50));
CREATE TABLE tblAddress (
    id int IDENTITY(1,1) PRIMARY KEY, tType nvarchar(10), tPhAd1 nvarchar(50), tPhAd2 nvarchar(50), tPhAd3 nvarchar(50), tPhAd4 nvarchar(50),
    tPhPosCode nvarchar(10), tPosAd1 nvarchar(50), tPosAd2 nvarchar(50), tPosAd3 nvarchar(50), tPosAd4 nvarchar(50), tPosCode nvarchar(10),
    tTelNo nvarchar(20), tFaxNo nvarchar(20), tCelNo nvarchar(20), tEmail nvarchar(100), tEMGTelNo nvarchar(20), tPosCountry nvarchar(5),
    tPosProvince nvarchar(5), tPhyCountry nvarchar(5), tPhyProvince nvarchar(5));
CREATE TABLE tblMHCP (
    id int IDENTITY(1,1) PRIMARY KEY, nGrpPracNo int, nPracNo int, nPartnerNo int, nSAMDONo int, fk_Values_Dicipline int,
    tTitle nvarchar(10), tInitials nvarchar(10), tPracticeName nvarchar(100), tSurname nvarchar(50), tLanguage nvarchar(20),
    tID nvarchar(20), tIDType nvarchar(5), tCountry nvarchar(5), tProvince nvarchar(5), tPlanCode nvarchar(10), tPayMethod nvarchar(5),
    tBank nvarchar(10), tBnkAccName nvarchar(50), tBnkBranch nvarchar(50), tBnkBranchCode nvarchar(10), tBnkAccNo nvarchar(20), tBnkAccType nvarchar(5),
    dRegStartDate datetime, dRegEndDate datetime, dSusStartDate datetime, dSusEndDate datetime, tStatus nvarchar(5), tLUPUser nvarchar(100),
    tLUPDate nvarchar(10), FK_AddressID int, tVATNo nvarchar(20), tGrpPracDicipline nvarchar(5), tGrpPracSubDicipline nvarchar(5),
    tPracSubDicipline nvarchar(5), tPracType nvarchar(5), nNumPartners int, tFirstName nvarchar(50), blnIsCo bit, tTradingName nvarchar(100),
    tCoRegNo nvarchar(20), blnDispensing bit, dteDispensing datetime, dteRegEffDate datetime, dteLastUpdate datetime, txtLastAction nvarchar(5),
    blnEDI bit, txtEDIVAN nvarchar(20), intBHFID int, tPrevStatus nvarchar(5))
GO
