-- Sample rows to try the page with (years 115 and 104); loaded after src/App_Data/schema.sql, and again by the tests.
TRUNCATE ActMain, actMain1, actMain2, ActPay, ActPay1, ActPayVisa, ActPayVisa1, ActPayVisaGBA, ActPayVisa1GBA, GBA2_ActTran, codPlanCode, codOutlayCode, codDepartName;
INSERT INTO codDepartName VALUES ('D01', '會計室'), ('D02', '總務處');
INSERT INTO codPlanCode VALUES (115, 'P100', '一般行政'), (115, 'P200', '業務計畫'), (104, 'P100', '一般行政');
INSERT INTO codOutlayCode VALUES (115, 'O11', '人事費'), (115, 'O21', '業務費'), (104, 'O21', '業務費');
INSERT INTO GBA2_ActTran VALUES (115, '', '', NULL, '', '', '', '1101', '01', 'D', '1'), (104, '', '', NULL, '', '', '', '1101', '01', 'D', '1');
INSERT INTO ActMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmWorkUserNo, acmBgtUnitNo, acmBgtKind, acmPayName, acmMarkDate, acmMemo) VALUES
 (115, 1, 'A115001', 'D01', 'U01', 'D01', '0', '王小明', '2026/01/05', '辦公用品'),
 (115, 2, 'A115002', 'D02', 'U02', 'D02', '0', '李大華', '2026/02/10', '差旅費'),
 (115, 3, 'A115003', 'D01', 'U01', 'D01', '0', '陳美玲', '2026/03/15', '委外服務'),
 (104, 1, 'A104001', 'D01', 'U01', 'D01', '0', '張志強', '2015/05/05', '印刷費');
INSERT INTO ActPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpGroupNo, acpMemo, acpPayCnt, acpProdVisaKind, acpMarkDate, acpPassDate) VALUES
 (115, 1, 115, 1, 1, 10, 'G01', '文具', 1, '0', '2026/01/10', '2026/01/12'),
 (115, 1, 115, 2, 1, 20, 'G01', '碳粉', 1, '0', '2026/01/20', '2026/01/22'),
 (115, 2, 115, 3, 2, 12, NULL, '高鐵票', 1, '0', '2026/02/12', '2026/02/14'),
 (115, 2, 115, 4, 2, 20, NULL, '住宿費', 1, '0', '2026/02/20', '2026/02/22'),
 (115, 3, 115, 5, 3, 16, NULL, '第一期', 1, '0', '2026/03/16', '2026/03/18'),
 (115, 3, 115, 6, 3, 25, NULL, '第二期', 1, '0', '2026/03/25', '2026/03/27'),
 (115, 3, 115, 7, 4, 2, NULL, '第三期', 1, '0', '2026/04/02', '2026/04/04'),
 (104, 1, 104, 1, 5, 10, NULL, '海報', 1, '0', '2015/05/10', '2015/05/12');
INSERT INTO ActPayVisa (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPrePayFlag, acvOutlayYear,
  acvBgtSourceCode, acvAccKind, acvPlanCode, acvOutlayCode, acvBizCode, acvMemo, acvMoney, acvTranID, acvExchNo, acvWTranID, acvWExchNo, acvWExchMakeDate, acvWExchPassDate) VALUES
 (115, 1, 0, 0, 1, 0, 0, 115, 1, 1, '0', 115, '1', '1', 'P100', 'O21', 'B1', NULL, 1000, 'T1', 'W115001', 'T1', 'W115001', '115/01/11', '115/01/12'),
 (115, 1, 0, 0, 2, 0, 0, 115, 2, 1, '0', 115, '1', '1', 'P100', 'O21', 'B1', NULL, 2000, NULL, NULL, NULL, NULL, NULL, NULL),
 (115, 2, 0, 0, 1, 0, 0, 115, 3, 1, '0', 115, '1', '1', 'P200', 'O11', 'B2', NULL, 3000, 'T3', 'W115003', 'T3', 'W115003', '2026/02/13', '115/02/14'),
 (115, 2, 0, 0, 2, 0, 0, 115, 4, 1, '0', 115, '1', '1', 'P200', 'O21', 'B2', NULL, 4000, NULL, NULL, NULL, NULL, NULL, NULL),
 (115, 3, 0, 0, 1, 0, 0, 115, 5, 1, '0', 115, '1', '1', 'P100', 'O21', 'B1', NULL, 5000, NULL, NULL, NULL, NULL, NULL, NULL),
 (115, 3, 0, 0, 2, 0, 0, 115, 6, 1, '0', 115, '1', '1', 'P100', 'O11', 'B1', NULL, 6000, NULL, NULL, NULL, NULL, NULL, NULL),
 (115, 3, 0, 0, 3, 0, 0, 115, 7, 1, '0', 115, '1', '1', 'P200', 'O21', 'B2', NULL, 7000, NULL, NULL, 'T7', 'W115007', '115/04/03', '115/04/04'),
 (104, 1, 0, 0, 1, 0, 0, 104, 1, 1, '0', 104, '1', '1', 'P100', 'O21', 'B1', NULL, 1500, 'E1', 'E104001', 'T104', 'W104001', '104/05/11', '104/05/12');
INSERT INTO ActPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayMonth, acpPayDay, acpGroupNo, acpMemo, acpMarkDate, acpPassDate) VALUES
 (115, 1, 115, 1, 1, 115, 2, 1, 'G01', '文具轉正', '2026/02/01', '2026/02/02'),
 (115, 2, 115, 3, 1, 115, 3, 1, NULL, '高鐵票轉正', '2026/03/01', '2026/03/02');
INSERT INTO ActPayVisa1 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvOutlayYear,
  acvPlanCode, acvOutlayCode, acvMemo, acvMoney, acvAdjustMoney, acvTranID, acvExchNo, acvWTranID, acvWTranID1, acvWExchNo, acvWExchNo1, acvWExchMakeDate, acvWExchPassDate) VALUES
 (115, 1, 0, 0, 1, 0, 0, 115, 1, 1, 1, 1, 115, 'P100', 'O21', '文具轉正', 800, 200, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
 (115, 2, 0, 0, 1, 0, 0, 115, 3, 1, 1, 1, 115, 'P200', 'O11', '高鐵票轉正', 3000, 0, 'T13', 'W115013', 'T13', NULL, 'W115013', NULL, '115/03/01', '115/03/02');
