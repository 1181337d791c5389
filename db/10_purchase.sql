-- The purchase tables and the procedures that the business layer reads.
USE HighrisePurchase;

CREATE TABLE Company (
    Company_Id INT PRIMARY KEY,
    CName VARCHAR(200) NOT NULL,
    CAddress VARCHAR(500) NOT NULL DEFAULT ''
);

CREATE TABLE Project (
    Projno INT PRIMARY KEY,
    Projnm VARCHAR(200) NOT NULL,
    Address VARCHAR(500) NOT NULL DEFAULT '',
    Company_Id INT NOT NULL
);

CREATE TABLE supplier (
    suppno INT PRIMARY KEY,
    suppname VARCHAR(200) NOT NULL
);

CREATE TABLE Material_Lib (
    Material_Id INT PRIMARY KEY,
    Material_Name VARCHAR(200) NOT NULL,
    MCat1_Id INT NOT NULL DEFAULT 0,
    MCat2_Id INT NOT NULL DEFAULT 0
);

CREATE TABLE PO_Header (
    PO_No INT PRIMARY KEY,
    PO_Date DATE NOT NULL,
    Project_Id INT NOT NULL,
    Supp_No INT NOT NULL,
    PO_Type INT NOT NULL DEFAULT 1,
    Form_C TINYINT NOT NULL DEFAULT 0,
    PO_Status INT NOT NULL DEFAULT 0 -- 0 open, 1 closed, 2 cancelled
);

CREATE TABLE PO_Detail (
    PODetail_Id INT PRIMARY KEY,
    PO_No INT NOT NULL,
    Mat_No INT NOT NULL,
    Qty DECIMAL(18, 3) NOT NULL,
    Net_Rate DECIMAL(18, 2) NOT NULL,
    CF DECIMAL(18, 3) NOT NULL DEFAULT 1,
    PODetail_Status INT NOT NULL DEFAULT 1, -- 1 pending, 2 complete
    Delivery_Date DATE NULL
);

-- The tax headings printed on a purchase order.
CREATE TABLE PO_Tax_Heading (
    PO_No INT PRIMARY KEY,
    tax_name1 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name2 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name3 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name4 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name5 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name6 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name7 VARCHAR(100) NOT NULL DEFAULT '',
    tax_name8 VARCHAR(100) NOT NULL DEFAULT ''
);

-- Advance vouchers (PV_Type 0 advance to supplier, 1 recovery, 2 to transporter).
CREATE TABLE Purchase_Voucher (
    PV_Id INT PRIMARY KEY,
    PV_No INT NOT NULL,
    PV_Date DATE NOT NULL,
    PO_No INT NOT NULL,
    Amount DECIMAL(18, 2) NOT NULL,
    Transport_Included TINYINT NOT NULL DEFAULT 0,
    Transport DECIMAL(18, 2) NOT NULL DEFAULT 0,
    PV_Type INT NOT NULL DEFAULT 0,
    PV_Status INT NOT NULL DEFAULT 0,
    is_Approved TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE GRN (
    GRN_Id INT PRIMARY KEY,
    GRN_Date DATE NOT NULL,
    ProjNo INT NOT NULL,
    Mat_No INT NOT NULL,
    SuppOrStoreNo INT NOT NULL,
    GRN_Type INT NOT NULL DEFAULT 1,
    GRN_Status INT NOT NULL DEFAULT 0,
    Challan_No VARCHAR(50) NOT NULL DEFAULT '',
    PO_No INT NOT NULL DEFAULT 0,
    PODetail_Id INT NOT NULL DEFAULT 0,
    Bill_Id INT NOT NULL DEFAULT 0,
    Qty DECIMAL(18, 3) NOT NULL,
    Rate DECIMAL(18, 2) NOT NULL,
    rejected_Qty DECIMAL(18, 3) NOT NULL DEFAULT 0,
    retained_Qty DECIMAL(18, 3) NOT NULL DEFAULT 0,
    Receiving_Store INT NOT NULL DEFAULT 0
);

CREATE TABLE Quotation_Comparison (
    QuotComp_Id INT PRIMARY KEY,
    QuotComp_Date DATE NOT NULL,
    Project_Id INT NOT NULL
);

CREATE TABLE Quotation_Comparison_Detail (
    QuotCompDetail_Id INT PRIMARY KEY,
    QuotComp_Id INT NOT NULL,
    Material_Id INT NOT NULL,
    Supp_No INT NOT NULL,
    Rate DECIMAL(18, 2) NOT NULL,
    Qty DECIMAL(18, 3) NOT NULL
);

DELIMITER //

-- Parameters keep the names the business layer gives them; columns are always named with their table's alias.
CREATE PROCEDURE SP_GetCompanyDetailsPOWise(IN PO_No INT)
BEGIN
    SELECT c.CName, c.CAddress, p.Projnm, p.Address
    FROM PO_Header h
    JOIN Project p ON p.Projno = h.Project_Id
    JOIN Company c ON c.Company_Id = p.Company_Id
    WHERE h.PO_No = PO_No;
END //

CREATE PROCEDURE SP_GetTaxHeaderDetails(IN PO_No INT)
BEGIN
    SELECT t.tax_name1, t.tax_name2, t.tax_name3, t.tax_name4, t.tax_name5, t.tax_name6, t.tax_name7, t.tax_name8
    FROM PO_Tax_Heading t
    WHERE t.PO_No = PO_No;
END //

-- 0: the comparison, 1: the suppliers compared, 2: the compared rates.
CREATE PROCEDURE SP_GetQuotCompForPrint(IN QuotComp_Id INT)
BEGIN
    SELECT q.QuotComp_Id, q.QuotComp_Date, p.Projnm
    FROM Quotation_Comparison q
    JOIN Project p ON p.Projno = q.Project_Id
    WHERE q.QuotComp_Id = QuotComp_Id;

    SELECT DISTINCT s.suppno, s.suppname
    FROM Quotation_Comparison_Detail d
    JOIN supplier s ON s.suppno = d.Supp_No
    WHERE d.QuotComp_Id = QuotComp_Id
    ORDER BY s.suppname;

    SELECT m.Material_Name, s.suppname, d.Rate, d.Qty, d.Rate * d.Qty AS Amount
    FROM Quotation_Comparison_Detail d
    JOIN Material_Lib m ON m.Material_Id = d.Material_Id
    JOIN supplier s ON s.suppno = d.Supp_No
    WHERE d.QuotComp_Id = QuotComp_Id
    ORDER BY m.Material_Name, d.Rate;
END //

-- 0: the order's lines, 1: the advance paid before this voucher, 2: the amount received (GRN),
-- 3: the order's advance vouchers, 4: this voucher.
CREATE PROCEDURE SP_GetVoucherAmmountsDetail(IN PV_Id INT)
BEGIN
    DECLARE v_PO_No INT;
    SELECT v.PO_No INTO v_PO_No FROM Purchase_Voucher v WHERE v.PV_Id = PV_Id;

    SELECT d.Qty, d.Net_Rate, d.CF FROM PO_Detail d WHERE d.PO_No = v_PO_No;

    SELECT COALESCE(SUM(v.Amount), 0) AS ADVANCE
    FROM Purchase_Voucher v
    WHERE v.PO_No = v_PO_No AND v.PV_Id <> PV_Id AND v.PV_Type = 0 AND v.PV_Status <> 1;

    SELECT COALESCE(SUM(g.Qty * g.Rate), 0) AS GRNAMT
    FROM GRN g
    WHERE g.PO_No = v_PO_No AND g.GRN_Status <> 2;

    SELECT v.Amount, v.Transport_Included, v.Transport
    FROM Purchase_Voucher v
    WHERE v.PO_No = v_PO_No AND v.PV_Status <> 1;

    SELECT v.Amount, v.PV_No FROM Purchase_Voucher v WHERE v.PV_Id = PV_Id;
END //

DELIMITER ;
