-- Test data, working year 113 (2024). Figures worked out by hand in the tests.
INSERT INTO codDepartName (dptCode, dptName) VALUES ('D01', N'會計室'), ('D02', N'總務處')
GO
INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCreateDate, plnStopFlag, plnStopDate) VALUES
 (113, '01', N'一般行政', 1, '2024/01/01', NULL, NULL),
 (113, '0101', N'行政管理', 2, '2024/01/01', NULL, NULL),
 (113, '02', N'教育推廣', 1, '2024/01/01', NULL, NULL),
 (113, '03', N'停辦計畫', 1, '2024/01/01', 'Y', '2024/02/01'),
 (113, '04', N'未來計畫', 1, '2099/01/01', NULL, NULL),
 (112, '05', N'舊計畫', 1, '2023/01/01', NULL, NULL),
 (112, '0501', N'舊子計畫', 2, '2023/01/01', NULL, NULL)
GO
INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES
 (113, '21', N'業務費', 1), (113, '2101', N'辦公費', 2), (113, '31', N'設備費', 1), (112, '21', N'業務費', 1)
GO
INSERT INTO actBudget (acmYear, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acmBgtKind, abgMoney, abgAdjustMoney1, abgAdjustMoney2) VALUES
 (113, 'D01', 113, '0101', '2101', '1', '0', 1000, 100, -50),
 (113, 'D01', 113, '02', '31', '2', '0', 5000, 0, 0),
 (113, 'D02', 113, '01', '21', '1', '0', 2000, 0, 0),
 (113, 'D01', 112, '05', '21', '1', '1', 800, 0, 0)
GO
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo, acmBgtKind, acmPassFlag, acmPassDate, acmDate, acmMonth, acmDay, acmMarkDate, acmMemo) VALUES
 (113, 1, N'教字001', 'D01', 'D01', N'王小明', '0', '1', '2024-03-01', '2024-02-01', 2, 1, '2024-02-01', N'購置辦公設備'),
 (113, 2, N'教字002', 'D01', 'D01', N'李大華', '0', '0', NULL, '2024-06-15', 6, 15, '2024-06-15', N'文具採購'),
 (113, 3, N'總字003', 'D02', 'D02', N'陳小美', '0', '1', '2024-03-05', '2024-03-01', 3, 1, '2024-03-01', N'總務雜支'),
 (113, 4, N'教字004', 'D01', 'D01', N'王小明', '1', '1', '2024-01-20', NULL, 1, NULL, '2024-01-10', N'以前年度保留款')
GO
INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvBgtDepCode, acvPlanCode, acvOutlayCode, acvAccKind, acvMoney) VALUES
 (113, 1, 1, 113, 'D01', '0101', '2101', '1', 600),
 (113, 1, 2, 113, 'D01', '02', '31', '2', 3000),
 (113, 2, 1, 113, 'D01', '0101', '2101', '1', 200),
 (113, 3, 1, 113, 'D02', '01', '21', '1', 500),
 (113, 4, 1, 112, 'D01', '0501', '21', '1', 300)
GO
INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmDate, acmMonth, acmDay) VALUES (113, 1, 1, '2024-04-01', 4, 1)
GO
INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvAccKind, acvAdjustMoney) VALUES (113, 1, 1, 1, 1, '1', 50)
GO
INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmDate, acmMonth, acmDay, acmPayName, acmProdCaseName, acmProdCaseNum, acmProdCaseVDate, acmMemo) VALUES
 (113, 1, 1, 1, '2024-04-10', 4, 10, N'大同公司', N'辦公設備案', 'C-001', '2024-04-12', N'決標')
GO
INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvAccKind, acvMoney, acvAdjustMoney) VALUES (113, 1, 2, 1, 1, 1, 1, '2', 2500, 100)
GO
INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpPassDate, acmDate, acpPayMonth, acpPayDay) VALUES (113, 1, 113, 1, '1', '2024-05-01', '2024-04-20', 4, 20)
GO
INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney, acvAdjustMoney) VALUES
 (113, 1, 1, 113, 1, 113, '0101', '2101', '1', '0', 500, 20)
GO
INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag, acpPassDate, acmDate, acpPayMonth, acpPayDay) VALUES (113, 1, 113, 1, 1, '0', NULL, '2024-05-10', 5, 10)
GO
INSERT INTO actPayVisa1 (acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acpPayNo1, acvAccKind, acvMoney, acvAdjustMoney) VALUES (113, 1, 1, 113, 1, 1, '1', 100, 10)
GO
