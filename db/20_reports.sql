-- The export procedures of the report page (ReportResult 2 Excel, 3 PDF) and the purchase tables they read
-- beside those of 10_purchase.sql. Can be run again on its own: its tables are made anew.
USE HighrisePurchase;

-- Requisitions (Is_Requisition 1) and requirements (0); a line may be ordered on a PO.
CREATE OR REPLACE TABLE Requisition (
    Req_Id INT PRIMARY KEY,
    Req_No VARCHAR(30) NOT NULL,
    Req_Date DATE NOT NULL,
    Project_Id INT NOT NULL,
    Status VARCHAR(20) NOT NULL DEFAULT 'Pending',
    Extra_Req TINYINT NOT NULL DEFAULT 0,
    Is_Requisition TINYINT NOT NULL DEFAULT 1
);

CREATE OR REPLACE TABLE Requisition_Detail (
    ReqDetail_Id INT PRIMARY KEY,
    Req_Id INT NOT NULL,
    Material_Id INT NOT NULL,
    Qty DECIMAL(18, 3) NOT NULL,
    PO_No INT NOT NULL DEFAULT 0
);

-- Supplier bills (Approved_Status 1 pending, 2 approved); GRN.Bill_Id gives their materials.
CREATE OR REPLACE TABLE Purchase_Bill (
    Bill_Id INT PRIMARY KEY,
    Bill_No VARCHAR(30) NOT NULL,
    Bill_Date DATE NOT NULL,
    Project_Id INT NOT NULL,
    Supp_No INT NOT NULL,
    PO_No INT NOT NULL DEFAULT 0,
    Bill_Type INT NOT NULL DEFAULT 1,
    Form_C TINYINT NOT NULL DEFAULT 0,
    Approved_Status INT NOT NULL DEFAULT 1,
    Amount DECIMAL(18, 2) NOT NULL
);

CREATE OR REPLACE TABLE Supplier_Payment (
    Payment_Id INT PRIMARY KEY,
    Payment_Date DATE NOT NULL,
    Bill_Id INT NOT NULL,
    Amount DECIMAL(18, 2) NOT NULL,
    Cheque_No VARCHAR(30) NOT NULL DEFAULT ''
);

CREATE OR REPLACE TABLE Rate_Master (
    RateMaster_Id INT PRIMARY KEY,
    Rate_Date DATE NOT NULL,
    Material_Id INT NOT NULL,
    Supp_No INT NOT NULL,
    Rate DECIMAL(18, 2) NOT NULL
);

USE HighriseReports;

-- Order lines with what was received against them (cancelled GRNs, status 2, left out).
CREATE OR REPLACE VIEW ExpRpt_POLine AS
SELECT h.PO_No, h.PO_Date, h.Project_Id, p.Projnm, h.Supp_No, s.suppname, h.PO_Type,
       h.Form_C, h.PO_Status,
       d.PODetail_Id, d.Mat_No, m.Material_Name, m.MCat1_Id, m.MCat2_Id, d.Qty, d.Net_Rate, ROUND(d.Qty * d.Net_Rate, 2) AS Amount,
       d.Delivery_Date, d.PODetail_Status, COALESCE(g.Received_Qty, 0) AS Received_Qty,
       COALESCE(g.Rejected_Qty, 0) AS Rejected_Qty, g.First_GRN_Date
FROM HighrisePurchase.PO_Header h
JOIN HighrisePurchase.PO_Detail d ON d.PO_No = h.PO_No
JOIN HighrisePurchase.Project p ON p.Projno = h.Project_Id
JOIN HighrisePurchase.supplier s ON s.suppno = h.Supp_No
JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = d.Mat_No
LEFT JOIN (SELECT r.PODetail_Id, SUM(r.Qty) AS Received_Qty, SUM(r.rejected_Qty) AS Rejected_Qty, MIN(r.GRN_Date) AS First_GRN_Date
           FROM HighrisePurchase.GRN r WHERE r.GRN_Status <> 2 GROUP BY r.PODetail_Id) g ON g.PODetail_Id = d.PODetail_Id;

-- Requisition lines with their order's supplier and what was received of the material on that order.
CREATE OR REPLACE VIEW ExpRpt_ReqLine AS
SELECT r.Req_Id, r.Req_No, r.Req_Date, r.Project_Id, p.Projnm, r.Status, r.Extra_Req, r.Is_Requisition,
       d.ReqDetail_Id, d.Material_Id, m.Material_Name, m.MCat1_Id, m.MCat2_Id, d.Qty, d.PO_No, h.Supp_No,
       COALESCE(s.suppname, '') AS suppname,
       COALESCE((SELECT SUM(g.Qty) FROM HighrisePurchase.GRN g
                 WHERE g.PO_No = d.PO_No AND g.Mat_No = d.Material_Id AND g.GRN_Status <> 2), 0) AS Received_Qty
FROM HighrisePurchase.Requisition r
JOIN HighrisePurchase.Requisition_Detail d ON d.Req_Id = r.Req_Id
JOIN HighrisePurchase.Project p ON p.Projno = r.Project_Id
JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = d.Material_Id
LEFT JOIN HighrisePurchase.PO_Header h ON h.PO_No = d.PO_No
LEFT JOIN HighrisePurchase.supplier s ON s.suppno = h.Supp_No;

CREATE OR REPLACE VIEW ExpRpt_Bill AS
SELECT b.Bill_Id, b.Bill_No, b.Bill_Date, b.Project_Id, p.Projnm, b.Supp_No, s.suppname, b.PO_No, b.Bill_Type, b.Form_C,
       b.Approved_Status, b.Amount,
       COALESCE((SELECT SUM(y.Amount) FROM HighrisePurchase.Supplier_Payment y WHERE y.Bill_Id = b.Bill_Id), 0) AS Paid_Amount,
       (SELECT MAX(y.Payment_Date) FROM HighrisePurchase.Supplier_Payment y WHERE y.Bill_Id = b.Bill_Id) AS Last_Payment_Date
FROM HighrisePurchase.Purchase_Bill b
JOIN HighrisePurchase.Project p ON p.Projno = b.Project_Id
JOIN HighrisePurchase.supplier s ON s.suppno = b.Supp_No;

DELIMITER //

-- A filter as the page passes it: NULL, '' or 0 for any, else one value or a comma-separated list.
CREATE OR REPLACE FUNCTION FN_PUR_ExpRpt_Match(Filter TEXT, Value VARCHAR(100)) RETURNS TINYINT DETERMINISTIC
    RETURN COALESCE(TRIM(Filter), '') IN ('', '0') OR COALESCE(FIND_IN_SET(Value, REPLACE(Filter, ' ', '')), 0) > 0 //

-- A date range as the page passes it: a bound before 1900 (the page's empty date, 0001-01-01) is open.
CREATE OR REPLACE FUNCTION FN_PUR_ExpRpt_InDates(Day DATE, FromDate DATE, ToDate DATE) RETURNS TINYINT DETERMINISTIC
    RETURN Day IS NOT NULL AND (COALESCE(FromDate, '0001-01-01') < '1900-01-01' OR Day >= FromDate)
        AND (COALESCE(ToDate, '0001-01-01') < '1900-01-01' OR Day <= ToDate) //

-- Each export fills the temporary table ExpRpt_Rows (`Sr No` numbering its rows in report order) and calls this
-- for its three result sets: 0 the totals and file name, 1 the page asked for, 2 that page's rows.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_Page(IN PageIndex INT, IN ReportFileName VARCHAR(100))
BEGIN
    DECLARE v_PageSize INT DEFAULT 1000; -- rows in one Excel file or PDF
    DECLARE v_Rows INT;
    DECLARE v_Page INT DEFAULT GREATEST(COALESCE(PageIndex, 1), 1);
    SELECT COUNT(*) INTO v_Rows FROM ExpRpt_Rows;
    SELECT CEILING(v_Rows / v_PageSize) AS Total_Pages, v_Rows AS TotalRows, '' AS LogoFilePath, ReportFileName AS ReportFileName;
    SELECT v_Page AS PageIndex, v_PageSize AS PageSize;
    SELECT * FROM ExpRpt_Rows r
    WHERE r.`Sr No` > (v_Page - 1) * v_PageSize AND r.`Sr No` <= v_Page * v_PageSize
    ORDER BY r.`Sr No`;
    DROP TEMPORARY TABLE ExpRpt_Rows;
END //

-- Shared filters: each fills the temporary table ExpRpt_Lines with the filtered rows of a view.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_POLines(IN ProjNos TEXT, IN SuppNo TEXT, IN MCat1 INT, IN MCat2 INT, IN MatNo INT,
                                                  IN FromDate DATE, IN ToDate DATE)
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE ExpRpt_Lines
    SELECT l.* FROM ExpRpt_POLine l
    WHERE FN_PUR_ExpRpt_Match(ProjNos, l.Project_Id) AND FN_PUR_ExpRpt_Match(SuppNo, l.Supp_No)
      AND FN_PUR_ExpRpt_Match(MCat1, l.MCat1_Id) AND FN_PUR_ExpRpt_Match(MCat2, l.MCat2_Id)
      AND FN_PUR_ExpRpt_Match(MatNo, l.Mat_No) AND FN_PUR_ExpRpt_InDates(l.PO_Date, FromDate, ToDate);
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ReqLines(IN ProjNos TEXT, IN MatCatId INT, IN MatId INT, IN PONo TEXT, IN SuppId TEXT,
                                                   IN Status TEXT, IN ExtraReq INT, IN IsRequisition TINYINT,
                                                   IN FromDate DATE, IN ToDate DATE)
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE ExpRpt_Lines
    SELECT l.* FROM ExpRpt_ReqLine l
    WHERE FN_PUR_ExpRpt_Match(ProjNos, l.Project_Id) AND FN_PUR_ExpRpt_Match(MatCatId, l.MCat1_Id)
      AND FN_PUR_ExpRpt_Match(MatId, l.Material_Id) AND FN_PUR_ExpRpt_Match(PONo, l.PO_No)
      AND FN_PUR_ExpRpt_Match(SuppId, l.Supp_No) AND FN_PUR_ExpRpt_Match(Status, l.Status)
      AND FN_PUR_ExpRpt_Match(ExtraReq, l.Extra_Req) AND l.Is_Requisition = IsRequisition
      AND FN_PUR_ExpRpt_InDates(l.Req_Date, FromDate, ToDate);
END //

-- OptType: 0 all bills, 1 bills against an order, 2 bills without one.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_Bills(IN ProjNos TEXT, IN SuppNo TEXT, IN BillType INT, IN FormC INT,
                                                IN ApprovedStatus INT, IN BillId INT, IN PONo INT, IN OptType INT,
                                                IN FromDate DATE, IN ToDate DATE)
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE ExpRpt_Lines
    SELECT l.* FROM ExpRpt_Bill l
    WHERE FN_PUR_ExpRpt_Match(ProjNos, l.Project_Id) AND FN_PUR_ExpRpt_Match(SuppNo, l.Supp_No)
      AND FN_PUR_ExpRpt_Match(BillType, l.Bill_Type) AND FN_PUR_ExpRpt_Match(FormC, l.Form_C)
      AND FN_PUR_ExpRpt_Match(ApprovedStatus, l.Approved_Status) AND FN_PUR_ExpRpt_Match(BillId, l.Bill_Id)
      AND FN_PUR_ExpRpt_Match(PONo, l.PO_No)
      AND (COALESCE(OptType, 0) = 0 OR (OptType = 1 AND l.PO_No <> 0) OR (OptType = 2 AND l.PO_No = 0))
      AND FN_PUR_ExpRpt_InDates(l.Bill_Date, FromDate, ToDate);
END //

-- Requisition Browse (printType 1, 2), RequisitionBrowseDetail. TreeId, RoleId, UserId: the user's menu context, not filters.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ReqBrowseSumm(IN PageIndex INT, IN ProjNoList TEXT, IN MatCatId INT, IN MatId INT,
    IN Status VARCHAR(100), IN ExtraRequisition INT, IN IsRequisitionORRequirement TINYINT, IN FromReqnDate DATE,
    IN ToReqnDate DATE, IN TreeId VARCHAR(100), IN RoleId VARCHAR(100), IN UserId VARCHAR(100))
BEGIN
    CALL SP_PUR_ExpRpt_ReqLines(ProjNoList, MatCatId, MatId, '', '', Status, ExtraRequisition, IsRequisitionORRequirement, FromReqnDate, ToReqnDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Req_No AS `Req No`, l.Req_Date AS `Req Date`, l.Projnm AS Project, COUNT(*) AS Items, SUM(l.Qty) AS `Total Qty`, l.Status AS Status
    FROM ExpRpt_Lines l GROUP BY l.Req_Id, l.Req_No, l.Req_Date, l.Projnm, l.Status ORDER BY l.Req_Date, l.Req_No;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'RequisitionSummary_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ReqBrowseDetail(IN PageIndex INT, IN ProjNoList TEXT, IN MatCatId INT, IN MatId INT,
    IN Status VARCHAR(100), IN ExtraRequisition INT, IN IsRequisitionORRequirement TINYINT, IN FromReqnDate DATE,
    IN ToReqnDate DATE, IN TreeId VARCHAR(100), IN RoleId VARCHAR(100), IN UserId VARCHAR(100))
BEGIN
    CALL SP_PUR_ExpRpt_ReqLines(ProjNoList, MatCatId, MatId, '', '', Status, ExtraRequisition, IsRequisitionORRequirement, FromReqnDate, ToReqnDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Req_No AS `Req No`, l.Req_Date AS `Req Date`, l.Projnm AS Project, l.Material_Name AS Material, l.Qty AS Qty, l.Status AS Status
    FROM ExpRpt_Lines l ORDER BY l.Req_Date, l.Req_No, l.ReqDetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'RequisitionDetail_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ReqDetailBrowse(IN PageIndex INT, IN ProjNoList TEXT, IN MatCatId INT, IN MatId INT,
    IN PONo VARCHAR(100), IN SuppId VARCHAR(100), IN Status VARCHAR(100), IN ExtraRequisition INT, IN FromReqnDate DATE,
    IN ToReqnDate DATE, IN IsRequisitionORRequirement TINYINT)
BEGIN
    CALL SP_PUR_ExpRpt_ReqLines(ProjNoList, MatCatId, MatId, PONo, SuppId, Status, ExtraRequisition, IsRequisitionORRequirement, FromReqnDate, ToReqnDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Req_No AS `Req No`, l.Req_Date AS `Req Date`, l.Projnm AS Project, l.Material_Name AS Material, l.Qty AS `Req Qty`,
           l.PO_No AS `PO No`, l.suppname AS Supplier, l.Received_Qty AS `Received Qty`, l.Status AS Status
    FROM ExpRpt_Lines l ORDER BY l.Req_Date, l.Req_No, l.ReqDetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'RequisitionTracking_');
END //

-- Material Browse: the billed materials (GRN lines of a bill). Tree_Id: menu context.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_MatBillBrowse(IN PageIndex INT, IN ProjNos TEXT, IN FromDate DATE, IN ToDate DATE,
    IN Supp_Id VARCHAR(100), IN Mat_No INT, IN BillId INT, IN Tree_Id VARCHAR(100))
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNos, Supp_Id, 0, 0, 0, BillId, 0, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Bill_No AS `Bill No`, l.Bill_Date AS `Bill Date`, l.Projnm AS Project, l.suppname AS Supplier, m.Material_Name AS Material,
           g.Qty AS Qty, g.Rate AS Rate, ROUND(g.Qty * g.Rate, 2) AS Amount
    FROM ExpRpt_Lines l
    JOIN HighrisePurchase.GRN g ON g.Bill_Id = l.Bill_Id AND g.GRN_Status <> 2
    JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = g.Mat_No
    WHERE FN_PUR_ExpRpt_Match(Mat_No, g.Mat_No)
    ORDER BY l.Bill_Date, l.Bill_No, g.GRN_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'MaterialBill_');
END //

-- PurchaseBillBrowse, SummId 0: the bills; other: totals by supplier.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_PBillBrowse(IN PageIndex INT, IN ProjNo TEXT, IN BillType INT, IN FormC INT,
    IN SuppNo VARCHAR(100), IN ApprovedStatus INT, IN PurchaseBillId INT, IN PO_No INT, IN OptType INT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNo, SuppNo, BillType, FormC, ApprovedStatus, PurchaseBillId, PO_No, OptType, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Bill_No AS `Bill No`, l.Bill_Date AS `Bill Date`, l.Projnm AS Project, l.suppname AS Supplier, l.PO_No AS `PO No`,
           l.Amount AS Amount, IF(l.Approved_Status = 2, 'Approved', 'Pending') AS Status
    FROM ExpRpt_Lines l ORDER BY l.Bill_Date, l.Bill_No;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PurchaseBill_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_PBillBrowseSumm(IN PageIndex INT, IN ProjNo TEXT, IN BillType INT, IN FormC INT,
    IN SuppNo VARCHAR(100), IN ApprovedStatus INT, IN PurchaseBillId INT, IN PO_No INT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNo, SuppNo, BillType, FormC, ApprovedStatus, PurchaseBillId, PO_No, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, COUNT(*) AS Bills, SUM(l.Amount) AS Amount
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PurchaseBillSummary_');
END //

-- SupplierReport 1, 2, 4, 5. GUID, UserName, HostName: the caller's context, not filters.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ShortSuppPOWise(IN PageIndex INT, IN GUID VARCHAR(100), IN UserName VARCHAR(100),
    IN HostName VARCHAR(100), IN Supplier_No VARCHAR(100), IN MCat1_id INT, IN MCat2_id INT, IN Material_No INT,
    IN ProjectNo TEXT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjectNo, Supplier_No, MCat1_id, MCat2_id, Material_No, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.PO_No AS `PO No`, l.PO_Date AS `PO Date`, l.Projnm AS Project, l.suppname AS Supplier, l.Material_Name AS Material,
           l.Qty AS `Ordered Qty`, l.Received_Qty AS `Received Qty`, l.Qty - l.Received_Qty AS `Short Qty`
    FROM ExpRpt_Lines l WHERE l.Qty > l.Received_Qty ORDER BY l.PO_Date, l.PO_No, l.PODetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'ShortSupplyPOWise_');
END //

-- Nqty 1: only lines still short.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_ShortSuppReqWise(IN PageIndex INT, IN GUID VARCHAR(100), IN UserName VARCHAR(100),
    IN HostName VARCHAR(100), IN Supplier_No VARCHAR(100), IN MCat1_id INT, IN MCat2_id INT, IN Material_No INT,
    IN ProjectNo TEXT, IN FromDate DATE, IN ToDate DATE, IN Nqty INT)
BEGIN
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Req_No AS `Req No`, l.Req_Date AS `Req Date`, l.Projnm AS Project, l.suppname AS Supplier, l.Material_Name AS Material,
           l.Qty AS `Req Qty`, l.Received_Qty AS `Received Qty`, l.Qty - l.Received_Qty AS `Short Qty`
    FROM ExpRpt_ReqLine l
    WHERE FN_PUR_ExpRpt_Match(ProjectNo, l.Project_Id) AND FN_PUR_ExpRpt_Match(Supplier_No, l.Supp_No)
      AND FN_PUR_ExpRpt_Match(MCat1_id, l.MCat1_Id) AND FN_PUR_ExpRpt_Match(MCat2_id, l.MCat2_Id)
      AND FN_PUR_ExpRpt_Match(Material_No, l.Material_Id) AND FN_PUR_ExpRpt_InDates(l.Req_Date, FromDate, ToDate)
      AND (COALESCE(Nqty, 0) = 0 OR l.Qty > l.Received_Qty)
    ORDER BY l.Req_Date, l.Req_No, l.ReqDetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'ShortSupplyReqWise_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SuppSumm(IN PageIndex INT, IN GUID VARCHAR(100), IN UserName VARCHAR(100),
    IN HostName VARCHAR(100), IN Supplier_No VARCHAR(100), IN MCat1_id INT, IN MCat2_id INT, IN Material_No INT,
    IN ProjectNo TEXT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjectNo, Supplier_No, MCat1_id, MCat2_id, Material_No, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, COUNT(DISTINCT l.PO_No) AS Orders, SUM(l.Amount) AS `Order Value`,
           ROUND(SUM(l.Received_Qty * l.Net_Rate), 2) AS `Received Value`
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SupplierSummary_');
END //

-- Rating: the share of the ordered quantity received and not rejected.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SuppRating(IN PageIndex INT, IN GUID VARCHAR(100), IN UserName VARCHAR(100),
    IN HostName VARCHAR(100), IN Supplier_No VARCHAR(100), IN MCat1_id INT, IN MCat2_id INT, IN Material_No INT,
    IN ProjectNo TEXT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjectNo, Supplier_No, MCat1_id, MCat2_id, Material_No, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, SUM(l.Qty) AS `Ordered Qty`, SUM(l.Received_Qty) AS `Received Qty`,
           SUM(l.Rejected_Qty) AS `Rejected Qty`, ROUND(100 * (SUM(l.Received_Qty) - SUM(l.Rejected_Qty)) / SUM(l.Qty), 2) AS `Rating %`
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SupplierRating_');
END //

-- SupplierReport 6, 7, 8, 9 (the page names the first date FormDate in 6 and 8).
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_POACancelled(IN PageIndex INT, IN ProjNos TEXT, IN Material_No INT, IN SuppNo VARCHAR(100),
    IN Status INT, IN FormDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjNos, SuppNo, 0, 0, Material_No, FormDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.PO_No AS `PO No`, l.PO_Date AS `PO Date`, l.Projnm AS Project, l.suppname AS Supplier, l.Material_Name AS Material,
           l.Qty AS Qty, l.Net_Rate AS Rate, l.Amount AS Amount
    FROM ExpRpt_Lines l WHERE l.PO_Status = Status ORDER BY l.PO_Date, l.PO_No, l.PODetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'POCancelled_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_POARateAnalysis(IN PageIndex INT, IN ProjNos TEXT, IN MCat1_Id INT, IN Material_No INT,
    IN SuppNo VARCHAR(100), IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjNos, SuppNo, MCat1_Id, 0, Material_No, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Material_Name AS Material, l.suppname AS Supplier, COUNT(DISTINCT l.PO_No) AS Orders, SUM(l.Qty) AS Qty,
           MIN(l.Net_Rate) AS `Min Rate`, MAX(l.Net_Rate) AS `Max Rate`, ROUND(AVG(l.Net_Rate), 2) AS `Avg Rate`
    FROM ExpRpt_Lines l GROUP BY l.Mat_No, l.Material_Name, l.Supp_No, l.suppname ORDER BY l.Material_Name, l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PORateAnalysis_');
END //

-- Lead time: days from the order to its first receipt.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_POALTAnalysis(IN PageIndex INT, IN ProjNos TEXT, IN Material_No INT, IN SuppNo VARCHAR(100),
    IN FormDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjNos, SuppNo, 0, 0, Material_No, FormDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.PO_No AS `PO No`, l.PO_Date AS `PO Date`, l.suppname AS Supplier, l.Material_Name AS Material,
           l.First_GRN_Date AS `First Receipt`, DATEDIFF(l.First_GRN_Date, l.PO_Date) AS `Lead Days`
    FROM ExpRpt_Lines l WHERE l.First_GRN_Date IS NOT NULL ORDER BY l.PO_Date, l.PO_No, l.PODetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'POLeadTime_');
END //

-- Suppliers whose order value from FromDate to ToDate is between FromAmount and ToAmount (0: no upper bound).
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SupplierWiseTransactionReport(IN PageIndex INT, IN ProjectId TEXT, IN FromAmount BIGINT,
    IN ToAmount BIGINT, IN FromDate DATE, IN ToDate DATE, IN SupplierId INT)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjectId, SupplierId, 0, 0, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, COUNT(DISTINCT l.PO_No) AS Orders, SUM(l.Amount) AS `Order Value`,
           ROUND(SUM(l.Received_Qty * l.Net_Rate), 2) AS `Received Value`
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname
    HAVING SUM(l.Amount) >= COALESCE(FromAmount, 0) AND (COALESCE(ToAmount, 0) = 0 OR SUM(l.Amount) <= ToAmount)
    ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SupplierTransactions_');
END //

-- PaymentDetails, RadioBtnId 0, 1, 2: bills of the dates, by supplier, with their payments, with the days to payment.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_PayDetailsSumm(IN PageIndex INT, IN ProjNos TEXT, IN SuppNo VARCHAR(100),
    IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNos, SuppNo, 0, 0, 0, 0, 0, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, COUNT(*) AS Bills, SUM(l.Amount) AS `Bill Amount`, SUM(l.Paid_Amount) AS Paid,
           SUM(l.Amount - l.Paid_Amount) AS Balance
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PaymentSummary_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_PayDetailsDet(IN PageIndex INT, IN ProjNos TEXT, IN SuppNo VARCHAR(100),
    IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNos, SuppNo, 0, 0, 0, 0, 0, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Bill_No AS `Bill No`, l.Bill_Date AS `Bill Date`, l.suppname AS Supplier, l.Amount AS `Bill Amount`,
           y.Payment_Date AS `Paid On`, y.Cheque_No AS `Cheque No`, y.Amount AS Paid
    FROM ExpRpt_Lines l JOIN HighrisePurchase.Supplier_Payment y ON y.Bill_Id = l.Bill_Id
    ORDER BY l.Bill_Date, l.Bill_No, y.Payment_Date, y.Payment_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PaymentDetails_');
END //

CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_DateTracking(IN PageIndex INT, IN ProjNos TEXT, IN SuppNo VARCHAR(100),
    IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_Bills(ProjNos, SuppNo, 0, 0, 0, 0, 0, 0, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.Bill_No AS `Bill No`, l.Bill_Date AS `Bill Date`, l.suppname AS Supplier, l.Amount AS Amount,
           l.Last_Payment_Date AS `Last Paid On`, DATEDIFF(l.Last_Payment_Date, l.Bill_Date) AS `Days To Pay`
    FROM ExpRpt_Lines l ORDER BY l.Bill_Date, l.Bill_No;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PaymentDateTracking_');
END //

-- Ratemaster. Guid: the caller's context.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_RateMaster(IN PageIndex INT, IN RateMasterId INT, IN FromDate DATE, IN ToDate DATE,
    IN Guid VARCHAR(100))
BEGIN
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT r.RateMaster_Id AS `Rate Id`, r.Rate_Date AS `Rate Date`, m.Material_Name AS Material, s.suppname AS Supplier, r.Rate AS Rate
    FROM HighrisePurchase.Rate_Master r
    JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = r.Material_Id
    JOIN HighrisePurchase.supplier s ON s.suppno = r.Supp_No
    WHERE FN_PUR_ExpRpt_Match(RateMasterId, r.RateMaster_Id) AND FN_PUR_ExpRpt_InDates(r.Rate_Date, FromDate, ToDate)
    ORDER BY r.Rate_Date, m.Material_Name, r.RateMaster_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'RateMaster_');
END //

-- SupplierPoReports 1, 2, 3. Share: of the order value of all suppliers shown.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SuppwisePOPlacePer(IN PageIndex INT, IN ProjNos TEXT, IN Supp_Id VARCHAR(100),
    IN MatCatId INT, IN MatId INT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjNos, Supp_Id, MatCatId, 0, MatId, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.suppname AS Supplier, COUNT(DISTINCT l.PO_No) AS Orders, SUM(l.Amount) AS `Order Value`,
           ROUND(100 * SUM(l.Amount) / SUM(SUM(l.Amount)) OVER (), 2) AS `Share %`
    FROM ExpRpt_Lines l GROUP BY l.Supp_No, l.suppname ORDER BY l.suppname;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SupplierPOShare_');
END //

-- Lines received after their delivery date, or not yet received and overdue.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SuppDelay(IN PageIndex INT, IN ProjNos TEXT, IN Supp_Id VARCHAR(100),
    IN MatCatId INT, IN MatId INT, IN FromDate DATE, IN ToDate DATE)
BEGIN
    CALL SP_PUR_ExpRpt_POLines(ProjNos, Supp_Id, MatCatId, 0, MatId, FromDate, ToDate);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.PO_No AS `PO No`, l.suppname AS Supplier, l.Material_Name AS Material, l.Delivery_Date AS `Due On`,
           l.First_GRN_Date AS `Received On`, DATEDIFF(COALESCE(l.First_GRN_Date, CURDATE()), l.Delivery_Date) AS `Delay Days`
    FROM ExpRpt_Lines l WHERE DATEDIFF(COALESCE(l.First_GRN_Date, CURDATE()), l.Delivery_Date) > 0
    ORDER BY l.PO_Date, l.PO_No, l.PODetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SupplierDelay_');
END //

-- Received quantity by project and material. User_Name, Host_Name: the caller's context; the page always asks the summary.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_MatReceipt(IN PageIndex INT, IN ProjNos TEXT, IN MatCatId INT, IN MatId INT,
    IN User_Name VARCHAR(100), IN Host_Name VARCHAR(100), IN IsSummary TINYINT)
BEGIN
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT p.Projnm AS Project, m.Material_Name AS Material, COUNT(*) AS Receipts, SUM(g.Qty) AS `Received Qty`,
           ROUND(SUM(g.Qty * g.Rate), 2) AS Amount
    FROM HighrisePurchase.GRN g
    JOIN HighrisePurchase.Project p ON p.Projno = g.ProjNo
    JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = g.Mat_No
    WHERE g.GRN_Status <> 2 AND FN_PUR_ExpRpt_Match(ProjNos, g.ProjNo) AND FN_PUR_ExpRpt_Match(MatCatId, m.MCat1_Id)
      AND FN_PUR_ExpRpt_Match(MatId, g.Mat_No)
    GROUP BY g.ProjNo, p.Projnm, g.Mat_No, m.Material_Name ORDER BY p.Projnm, m.Material_Name;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'MaterialReceipt_');
END //

-- SelectSupplier: the compared rates. TreeId: menu context.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_SelectSupplier(IN PageIndex INT, IN Material_Id INT, IN Requisition_Date_From DATE,
    IN Requisition_Date_To DATE, IN Project_Id TEXT, IN TreeId VARCHAR(100), IN QuotCompId INT)
BEGIN
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT q.QuotComp_Id AS `Comparison No`, q.QuotComp_Date AS `Comparison Date`, p.Projnm AS Project, m.Material_Name AS Material,
           s.suppname AS Supplier, d.Rate AS Rate, d.Qty AS Qty, ROUND(d.Rate * d.Qty, 2) AS Amount
    FROM HighrisePurchase.Quotation_Comparison q
    JOIN HighrisePurchase.Quotation_Comparison_Detail d ON d.QuotComp_Id = q.QuotComp_Id
    JOIN HighrisePurchase.Project p ON p.Projno = q.Project_Id
    JOIN HighrisePurchase.Material_Lib m ON m.Material_Id = d.Material_Id
    JOIN HighrisePurchase.supplier s ON s.suppno = d.Supp_No
    WHERE FN_PUR_ExpRpt_Match(Material_Id, d.Material_Id) AND FN_PUR_ExpRpt_Match(Project_Id, q.Project_Id)
      AND FN_PUR_ExpRpt_Match(QuotCompId, q.QuotComp_Id)
      AND FN_PUR_ExpRpt_InDates(q.QuotComp_Date, Requisition_Date_From, Requisition_Date_To)
    ORDER BY q.QuotComp_Id, m.Material_Name, d.Rate, d.QuotCompDetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'SelectSupplier_');
END //

-- RaisePurchaseOrder: the order lines. Tree_Id: menu context.
CREATE OR REPLACE PROCEDURE SP_PUR_ExpRpt_POBrowse(IN PageIndex INT, IN Project_Id TEXT, IN Supplier_Id VARCHAR(100),
    IN PO_No VARCHAR(100), IN Po_DateFrom DATE, IN Po_DateTo DATE, IN POType_Id INT, IN MCat_Id1 INT, IN Mat_No INT,
    IN Form_C INT, IN podetail_status INT, IN Tree_Id VARCHAR(100))
BEGIN
    CALL SP_PUR_ExpRpt_POLines(Project_Id, Supplier_Id, MCat_Id1, 0, Mat_No, Po_DateFrom, Po_DateTo);
    CREATE TEMPORARY TABLE ExpRpt_Rows (`Sr No` INT AUTO_INCREMENT PRIMARY KEY)
    SELECT l.PO_No AS `PO No`, l.PO_Date AS `PO Date`, l.Projnm AS Project, l.suppname AS Supplier, l.Material_Name AS Material,
           l.Qty AS Qty, l.Net_Rate AS Rate, l.Amount AS Amount
    FROM ExpRpt_Lines l
    WHERE FN_PUR_ExpRpt_Match(PO_No, l.PO_No) AND FN_PUR_ExpRpt_Match(POType_Id, l.PO_Type)
      AND FN_PUR_ExpRpt_Match(Form_C, l.Form_C) AND FN_PUR_ExpRpt_Match(podetail_status, l.PODetail_Status)
    ORDER BY l.PO_Date, l.PO_No, l.PODetail_Id;
    CALL SP_PUR_ExpRpt_Page(PageIndex, 'PurchaseOrders_');
END //

DELIMITER ;
