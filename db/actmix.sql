-- Schema and sample data of the foreign-travel payment page (PostgreSQL; the SQL Server stand-in hands T-SQL to it).
CREATE SCHEMA dbo;
CREATE TABLE basDep (depNo varchar(10) PRIMARY KEY, depName varchar(40), depSDate date, depEDate date);
CREATE TABLE actMain (acmYear int, acmNo int, acmWordNum varchar(20), acmTopWordNum varchar(20), acmSourWordNum varchar(20),
  acmKidNum varchar(10), acmActKind varchar(10), acmDate date, acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20),
  acmBgtUnitNo varchar(10), acmTeaCode varchar(10), acmUnitPassFlag char(1), acmMemo varchar(200), acmMoney numeric(12,0),
  acmPayMoney numeric(12,0) DEFAULT 0, acmFinalFlag char(1), acmFinalDTime varchar(30), PRIMARY KEY (acmYear, acmNo));
CREATE TABLE actMain1 (acmYear int, acmNo int, acmNo1 int, acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20),
  acmMemo varchar(200), acmMoney numeric(12,0), acmPayMoney numeric(12,0) DEFAULT 0, PRIMARY KEY (acmYear, acmNo, acmNo1));
CREATE TABLE actMain1Ass (acmYear int, acmNo int, acmNo1 int, assWorkUnitNo varchar(10), assWorkUserNo varchar(20));
CREATE TABLE actPayMix (acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNoPrv int, acpPayNo int,
  acpPayName varchar(60), acpMoney numeric(12,0), acpPassFlag char(1) DEFAULT '0', acpPassDate date, acpPassUser varchar(20),
  acpPassDTime varchar(30), acpReadyFlag char(1) DEFAULT '0', PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv));
CREATE TABLE actPayVisaMix (acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNoPrv int, apvNo int,
  apvSubject varchar(60), apvMoney numeric(12,0));
CREATE TABLE actPayTrl (acmYear int, acmNo int, acmNo1 int, acmTrlNo int, acpTrlNo int, acpPayYear int, acpPayNoPrv int,
  acpTrlDepName varchar(40), acpTrlEmpName varchar(40), acpTrlEmpCode varchar(20), acpTrlRankLevelName varchar(40),
  acpTrlRankName varchar(40), acpTrlMemo varchar(200), acpTrlDateMemo varchar(100), acpTrlMoney numeric(12,0));
CREATE TABLE actPayDtlTrl (acmYear int, acmNo int, acmNo1 int, acmTrlNo int, acpTrlNo int, acpPayYear int, acpPayNoPrv int,
  acdNo int, acdTrlDate date, acdTrlAddrS varchar(60), acdTrlAddrE varchar(60), acdTrlMoney numeric(12,0));
CREATE TABLE relActTrlData (acmYear int, acmNo int, acmNo1 int, acpPayYear int, acmTrlNo int, acpPayNoPrv int, absenceNo varchar(20));
CREATE TABLE actPlanApproval (acmYear int, acmNo int, acmNo1 int, apaCopyFlag char(1));
-- the attendance system's travel records
CREATE TABLE CDCATD ("請假單號" varchar(20), "部門名稱" varchar(40), "員工姓名" varchar(40), "員工代碼" varchar(20),
  "職等名稱" varchar(40), "職稱名稱" varchar(40), "出差事由" varchar(200), "出差天數備註" varchar(100),
  "出差起始日" date, "出差結束日" date, "出差起點" varchar(60), "出差訖點" varchar(60));
-- '1' when the record has payments and all of them are approved, else '0'
CREATE FUNCTION dbo.fn_GetSortPassFlagByMixPay(int, int, int, varchar) RETURNS varchar LANGUAGE sql AS
$$ SELECT CASE WHEN count(*) > 0 AND count(*) = count(CASE WHEN acpPassFlag = '1' THEN 1 END) THEN '1' ELSE '0' END
   FROM actPayMix WHERE acmYear = $1 AND acmNo = $2 AND acmNo1 = $3 $$;

INSERT INTO basDep VALUES ('D01', '國際事務處', '2020-01-01', NULL), ('D02', '研究發展處', '2020-01-01', NULL),
  ('D03', '已裁撤單位', '2020-01-01', '2021-12-31');
-- A0001..A0012: unit D01, December; A0013..A0016: unit D02, December; A0017..A0020: unit D01, October and November
INSERT INTO actMain SELECT 115, n, 'A' || lpad(n::text, 4, '0'), NULL, NULL, 'T2', NULL,
  CASE WHEN n <= 16 THEN date '2026-12-01' + n ELSE make_date(2026, 10 + n % 2, 5) END,
  CASE WHEN n BETWEEN 13 AND 16 THEN 'D02' ELSE 'D01' END, 'u01', CASE WHEN n BETWEEN 13 AND 16 THEN 'D02' ELSE 'D01' END,
  'T01', CASE WHEN n = 12 THEN '0' ELSE '1' END, '出國考察 ' || n, 50000, 0, '0', NULL FROM generate_series(1, 20) n;
UPDATE actMain SET acmPayMoney = 12000 WHERE acmNo = 1;
UPDATE actMain SET acmPayMoney = 8000 WHERE acmNo = 2;
INSERT INTO actMain1 VALUES (115, 3, 1, 'D01', 'u01', '出國考察 3 之 1', 30000, 0);
INSERT INTO actPlanApproval VALUES (115, 5, 0, '0');
INSERT INTO actPayMix VALUES (115, 1, 0, 115, 1, 1, '長榮航空', 12000, '1', '2026-12-05', 'acc01', '2026/12/05 10:00:00', '1'),
  (115, 2, 0, 115, 1, 2, '華航旅行社', 8000, '0', NULL, NULL, NULL, '0');
INSERT INTO actPayVisaMix VALUES (115, 1, 0, 115, 1, 1, '國外旅費', 12000), (115, 2, 0, 115, 1, 1, '國外旅費', 8000);
INSERT INTO actPayTrl VALUES (115, 1, 0, 0, 1, 115, 1, '國際事務處', '王小明', 'E001', '九職等', '專員', '東京研討會', '三天', 12000),
  (115, 2, 0, 0, 2, 115, 1, '國際事務處', '李大華', 'E002', '八職等', '組員', '首爾參訪', '兩天', 8000);
INSERT INTO actPayDtlTrl VALUES (115, 1, 0, 0, 1, 115, 1, 1, '2026-12-02', '台北', '東京', 6000),
  (115, 1, 0, 0, 1, 115, 1, 2, '2026-12-03', '東京', '台北', 6000),
  (115, 2, 0, 0, 2, 115, 1, 1, '2026-12-04', '台北', '首爾', 8000);
INSERT INTO relActTrlData VALUES (115, 1, 0, 115, 0, 1, 'L0900');
INSERT INTO CDCATD VALUES
  ('L0900', '國際事務處', '王小明', 'E001', '九職等', '專員', '東京研討會', '三天', '2026-12-02', '2026-12-03', '台北', '東京'),
  ('L1001', '國際事務處', '陳美玲', 'E003', '七職等', '科員', '大阪交流', '三天', '2026-12-10', '2026-12-12', '台北', '大阪'),
  ('L1002', '研究發展處', '林志強', 'E004', '十職等', '組長', '香港會議', '一天', '2026-12-20', NULL, '台北', '香港');
