-- The tables and the view that the data layer reads and writes. Plain T-SQL.
CREATE TABLE actMain (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL,
    acmKidNum nvarchar(20), acmWordNum nvarchar(50), acmMarkDate nvarchar(10), acmMoney float,
    acmPayName nvarchar(100), acmMemo nvarchar(200), acmSubMemo nvarchar(200), acmMarkUserNo nvarchar(50),
    PRIMARY KEY (acmYear, acmNo, acmNo1));

CREATE TABLE actVisa (
    acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL,
    acvNo1 int NOT NULL DEFAULT 0, acmNo2 int NOT NULL DEFAULT 0, acvNo2 int NOT NULL DEFAULT 0,
    acvMoney float, acvPrePayFlag nvarchar(1), acvPrePayMemo nvarchar(100), acvBgtYear int, acvBgtMonth int,
    acvAccKind nvarchar(20), AccKindName nvarchar(50), acvBgtSourceCode nvarchar(20), orgName nvarchar(50),
    acvBgtDepCode nvarchar(20), acvBgtDepName nvarchar(50), acvBizCode nvarchar(20), BizName nvarchar(50),
    acvOutlayYear int, acvPlanCode nvarchar(20), PlanName nvarchar(50), acvOutlayCode nvarchar(20), OulName nvarchar(50),
    inspect int NOT NULL DEFAULT 0,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2));

CREATE TABLE actPay (
    acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNo int, acpPayNoPrv int, acpPayYear1 int, acpPayNo1 int,
    acpMoney float, acpGroupNo nvarchar(20), acpMarkDate nvarchar(10), acpMarkUserNo nvarchar(50),
    acpMemo nvarchar(200), acpSubMemo nvarchar(200), acpPayName nvarchar(100), actBuyKind nvarchar(10),
    acpProdVisaKind nvarchar(1), acpEtcPayment nvarchar(1), acmAutoPrePayFlag nvarchar(1),
    acpPayMonth int, acpPayDay int, acmDate nvarchar(10), acpModifyUser nvarchar(50), acpModifyDTime nvarchar(20));

CREATE TABLE actPay1 (
    acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNo int, acpPayNoPrv int, acpPayYear1 int, acpPayNo1 int,
    acpMoney float, acpGroupNo nvarchar(20), acpMarkDate nvarchar(10), acpMarkUserNo nvarchar(50),
    acpMemo nvarchar(200), acpSubMemo nvarchar(200), acpPayName nvarchar(100), actBuyKind nvarchar(10),
    acpProdVisaKind nvarchar(1), acpEtcPayment nvarchar(1), acmAutoPrePayFlag nvarchar(1),
    acpPayMonth int, acpPayDay int, acmDate nvarchar(10), acpModifyUser nvarchar(50), acpModifyDTime nvarchar(20));

CREATE VIEW actPayMix AS SELECT * FROM actPay UNION ALL SELECT * FROM actPay1;

CREATE TABLE actPayVisa (
    acmYear int, acmNo int, acvNo int, acmNo1 int, acvNo1 int, acmNo2 int, acvNo2 int, acmNoPrv int,
    acpPayYear1 int, acpPayNoPrv int, acvMixPayGrpNo int, acpPayYear int, acpPayNo int, acvSubNo int, acpPayNo1 int, acvSubNo1 int,
    acvAccKind nvarchar(20), AccKindName nvarchar(50), acvBgtSourceCode nvarchar(20), orgName nvarchar(50),
    acvBgtDepCode nvarchar(20), acvBgtDepName nvarchar(50), acvBizCode nvarchar(20), BizName nvarchar(50),
    acvOutlayYear int, acvPlanCode nvarchar(20), PlanName nvarchar(50), acvOutlayCode nvarchar(20), OulName nvarchar(50),
    acvMoney float, inspect int, acvDesc nvarchar(200), acvExchNo nvarchar(30), acvExchNo1 nvarchar(30),
    acvTranID nvarchar(30), acvTranBNo nvarchar(30), acvTranDTime nvarchar(30), acvTranUser nvarchar(50),
    FK_VisaNo int, FK_DetailNo int, acvAdjustMoney float, acvRePayNo nvarchar(10), acvFinalKind nvarchar(1),
    acvFinalDate nvarchar(30), acvPrepayFlag nvarchar(1));

CREATE TABLE actPayVisa1 (
    acmYear int, acmNo int, acvNo int, acmNo1 int, acvNo1 int, acmNo2 int, acvNo2 int, acmNoPrv int,
    acpPayYear1 int, acpPayNoPrv int, acvMixPayGrpNo int, acpPayYear int, acpPayNo int, acvSubNo int, acpPayNo1 int, acvSubNo1 int,
    acvAccKind nvarchar(20), AccKindName nvarchar(50), acvBgtSourceCode nvarchar(20), orgName nvarchar(50),
    acvBgtDepCode nvarchar(20), acvBgtDepName nvarchar(50), acvBizCode nvarchar(20), BizName nvarchar(50),
    acvOutlayYear int, acvPlanCode nvarchar(20), PlanName nvarchar(50), acvOutlayCode nvarchar(20), OulName nvarchar(50),
    acvMoney float, inspect int, acvDesc nvarchar(200), acvExchNo nvarchar(30), acvExchNo1 nvarchar(30),
    acvTranID nvarchar(30), acvTranBNo nvarchar(30), acvTranDTime nvarchar(30), acvTranUser nvarchar(50),
    FK_VisaNo int, FK_DetailNo int, acvAdjustMoney float, acvRePayNo nvarchar(10), acvFinalKind nvarchar(1),
    acvFinalDate nvarchar(30), acvPrepayFlag nvarchar(1));

CREATE TABLE actPayAttPaidFrom (
    acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNo int, acpPayNo1 int, acpPayNoPrv int,
    acpOption int, acpWho nvarchar(50), acpWho2 nvarchar(50), acpWho3 nvarchar(50));

CREATE TABLE relActTrlData (
    acmYear int, acmNo int, acmNo1 int, acpPayYear int, acpPayNo int, acpPayNoPrv int, trlAbsenceNo nvarchar(30));

CREATE TABLE codDepPlanOutlay (
    codCodeVer int, codDepCode nvarchar(20), codPlanCode nvarchar(20), oulOutlayCode nvarchar(20), oulOutlayName nvarchar(50));

CREATE TABLE codLocalAuditName (calCode int PRIMARY KEY, calName nvarchar(50));
