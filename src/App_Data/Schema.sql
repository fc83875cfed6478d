-- The tables of the wider system that the payee import reads and writes (T-SQL).
-- vw_TrlData is a view there (employee and department codes); here it is a plain table.
CREATE TABLE basPayName (
    payCode varchar(20) NULL, payKind varchar(1) NULL, payID varchar(20) NULL, payName nvarchar(50) NULL,
    payEMail varchar(100) NULL, payAddress nvarchar(200) NULL, dptCode varchar(20) NULL,
    payCreateDTime datetime NULL, payCreateUser nvarchar(50) NULL, payModifyDTime datetime NULL, payModifyUser nvarchar(50) NULL);
CREATE TABLE basPayBank (
    payCode varchar(20) NULL, paydBankNo varchar(10) NULL, paydBankSubNo varchar(20) NULL, paydDepositorNo varchar(30) NULL,
    paydBankName nvarchar(50) NULL, paydDepositor nvarchar(50) NULL, paydDepOfID varchar(20) NULL,
    paydCreateDTime datetime NULL, paydCreateUser nvarchar(50) NULL, paydModifyDTime datetime NULL, paydModifyUser nvarchar(50) NULL);
CREATE TABLE codBankPostName (bnksBankSubNo varchar(20) NULL, bnksBankSubName nvarchar(50) NULL);
CREATE TABLE codExchangeDepCode (excDepCode varchar(20) NULL, actDepCode varchar(20) NULL);
CREATE TABLE vw_TrlData (員工代碼 varchar(20) NULL, 部門代碼 varchar(20) NULL);
