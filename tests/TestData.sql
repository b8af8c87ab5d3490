-- The tests' data. Year 115: the filters; 114: a past year with no data; 113: paging and the
-- row links (amount 500); 112: saving group numbers; 111: payments sharing a number, and a report 7
-- answer keyed by the previous case number.
INSERT INTO codDepartment (depNo, depName) VALUES ('A01', N'甲機關'), ('A02', N'乙機關');
INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES (115, 'P01', N'計畫一'), (115, 'P02', N'計畫二');
INSERT INTO codOutlayCode (codCodeVer, plnPlanCode, oulOutlayCode, oulOutlayName) VALUES
    (115, 'P01', '02510100', N'工程費'), (115, 'P01', '04010000', N'補助費'), (115, 'P02', '02510200', N'設備費'), (115, 'P02', '03000000', N'其他');
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmBgtUnitNo, acmWorkUnitNo) VALUES
    (115, 1, 'W001', 'Normal', 'A01', 'A01'), (115, 2, 'W002', 'Normal', 'A02', 'A02'), (115, 3, 'W003', 'Normal', 'A01', 'A01'),
    (115, 4, 'W004', 'Normal', 'A01', 'A01'), (113, 1, 'W301', 'Other', 'A01', 'A01'), (113, 2, 'W302', 'Normal', 'A01', 'A01'),
    (113, 3, 'W303', 'Normal', 'A01', 'A01'), (113, 4, 'W304', 'Normal', 'A01', 'A01'), (113, 5, 'W305', 'Normal', 'A01', 'A01'),
    (113, 6, 'W306', 'Normal', 'A01', 'A01'), (112, 1, 'W201', 'Normal', 'A01', 'A01'), (112, 2, 'W202', 'Normal', 'A01', 'A01'),
    (112, 3, 'W203', 'Normal', 'A01', 'A01'), (112, 4, 'W204', 'Normal', 'A01', 'A01'), (111, 1, 'W101', 'Normal', 'A01', 'A01'),
    (111, 2, 'W102', 'Normal', 'A01', 'A01');
UPDATE actMain SET acmTopWordNum = 'T204' WHERE acmYear = 112 AND acmNo = 4;
INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayName, acpBgtUnitNo) VALUES
    (115, 1, 0, 115, 1, N'受款人甲', 'A01'), (115, 1, 0, 115, 2, '', 'A01'), (115, 2, 0, 115, 1, N'受款人乙', 'A02'), (115, 4, 0, 115, 1, N'受款人丁', 'A01'),
    (112, 4, 0, 112, 1, N'受款人戊', 'A01'), (111, 1, 0, 111, 1, N'受款人甲', 'A01'), (111, 1, 1, 111, 1, N'受款人乙', 'A01'),
    (111, 1, 0, 110, 1, N'受款人丙', 'A01'), (111, 2, 0, 111, 1, N'受款人丁', 'A01');
INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvOutlayYear, acvPlanCode,
    acvOutlayCode, acvMoney, acvExchNo, acvDate) VALUES
    (115, 1, 0, 0, 0, 0, 0, 115, 1, 0, 115, 'P01', '02510100', 1200, 'X01', '2026-03-01'),
    (115, 1, 0, 0, 0, 0, 0, 115, 2, 0, 115, 'P01', '02510100', 300, 'X02', '2026-03-02'),
    (115, 2, 0, 0, 0, 0, 0, 115, 1, 0, 115, 'P02', '02510200', 450, 'X03', '2026-03-03'),
    (115, 3, 0, 0, 0, 0, 0, 0, 0, 0, 115, 'P01', '04010000', 700, 'X04', '2026-03-04'),
    (115, 4, 0, 0, 0, 0, 0, 115, 1, 0, 115, 'P01', '04010000', 800, 'X05', '2026-03-05'),
    (115, 5, 0, 0, 0, 0, 0, 115, 1, 0, 115, 'P02', '03000000', 900, 'X06', '2026-03-06'),
    (113, 1, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 500, 'Y01', '2024-05-01'),
    (113, 2, 0, 0, 0, 0, 0, 113, 1, 0, 113, 'P01', '02510100', 500, 'Y02', '2024-05-01'),
    (113, 3, 0, 0, 0, 0, 0, 113, 1, 0, 113, 'P01', '02510100', 500, 'Y03', '2024-05-01'),
    (113, 4, 0, 1, 0, 1, 0, 0, 0, 0, 113, 'P01', '02510100', 500, 'Y04', '2024-05-01'),
    (113, 5, 0, 1, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 500, 'Y05', '2024-05-01'),
    (113, 6, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 500, 'Y06', '2024-05-01'),
    (113, 11, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y11', '2024-05-01'),
    (113, 12, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y12', '2024-05-01'),
    (113, 13, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y13', '2024-05-01'),
    (113, 14, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y14', '2024-05-01'),
    (113, 15, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y15', '2024-05-01'),
    (113, 16, 0, 0, 0, 0, 0, 0, 0, 0, 113, 'P01', '02510100', 100, 'Y16', '2024-05-01'),
    (112, 1, 0, 0, 0, 0, 0, 0, 0, 0, 112, 'P01', '02510100', 100, 'Z01', '2023-05-01'),
    (112, 2, 0, 0, 0, 0, 0, 0, 0, 0, 112, 'P01', '02510100', 200, 'Z02', '2023-05-01'),
    (112, 2, 1, 0, 0, 0, 0, 0, 0, 0, 112, 'P01', '02510100', 210, 'Z03', '2023-05-01'),
    (112, 3, 0, 0, 0, 0, 0, 0, 0, 0, 112, 'P01', '02510100', 300, 'Z04', '2023-05-01'),
    (112, 4, 0, 0, 0, 0, 0, 112, 1, 0, 112, 'P01', '02510100', 400, 'Z05', '2023-05-01'),
    (111, 1, 0, 0, 0, 0, 0, 111, 1, 0, 111, 'P01', '02510100', 100, 'V01', '2022-05-01'),
    (111, 1, 0, 1, 0, 0, 0, 111, 1, 0, 111, 'P01', '02510100', 200, 'V02', '2022-05-01'),
    (111, 1, 0, 0, 0, 0, 0, 110, 1, 0, 111, 'P01', '02510100', 300, 'V03', '2022-05-01');
INSERT INTO actPayVisa (acmYear, acmNo, acmNoPrv, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvOutlayYear,
    acvPlanCode, acvOutlayCode, acvMoney, acvExchNo, acvDate) VALUES
    (111, 3, 2, 0, 0, 0, 0, 0, 111, 1, 0, 111, 'P01', '04010000', 400, 'V04', '2022-05-01');
INSERT INTO actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
    acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney, acvExchNo) VALUES
    (113, 2, 0, 0, 0, 0, 0, 113, 1, 0, 1, 0, 113, 'P01', '02510100', 500, 'Y02');
INSERT INTO Report6 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
    gov_y, report_n, proc_s, check_y) VALUES
    (115, 1, 0, 0, 0, 0, 0, 115, 1, 0, 0, 0, 'Y', 'Y', 'Y', 'Y'), (115, 2, 0, 0, 0, 0, 0, 115, 1, 0, 0, 0, 'Y', 'Y', 'Y', NULL);
INSERT INTO Report7 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
    subsidy_y, finish_n, bgt_y, check_n, acmMemo) VALUES
    (115, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 'Y', 'Y', 'Y', 'Y', N'報表七說明');
INSERT INTO Report7 (acmYear, acmNo, acmNoPrv, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
    subsidy_y, finish_n, bgt_y, check_n, acmMemo) VALUES
    (111, 3, 2, 0, 0, 0, 0, 0, 111, 1, 0, 0, 0, 'Y', 'Y', 'Y', 'Y', N'前案說明');
