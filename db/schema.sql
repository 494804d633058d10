-- DLL_Inventory's tables on MariaDB (database tcma, utf8mb4), with the lookup rows the jobs read.

CREATE TABLE location (
  location_id INT PRIMARY KEY,
  location_name VARCHAR(100) NOT NULL
);
INSERT INTO location (location_id, location_name) VALUES (1, '總店'), (2, '分店');

CREATE TABLE inv_status (
  invStatus_type VARCHAR(20) NOT NULL,
  invStatus_id INT NOT NULL,
  invStatus_name_tc VARCHAR(50) NOT NULL,
  invStatus_name_sc VARCHAR(50) NOT NULL,
  invStatus_name_en VARCHAR(50) NOT NULL,
  PRIMARY KEY (invStatus_type, invStatus_id)
);
INSERT INTO inv_status
SELECT t.type, s.id, s.tc, s.sc, s.en FROM
  (SELECT 'po' AS type UNION SELECT 'stkIn' UNION SELECT 'stkAdj' UNION SELECT 'stkShift' UNION SELECT 'stkTake') t,
  (SELECT 2 AS id, '待處理' AS tc, '待处理' AS sc, 'Pending' AS en
   UNION SELECT 3, '已確認', '已确认', 'Confirmed'
   UNION SELECT 8, '已完成', '已完成', 'Completed'
   UNION SELECT 9, '已取消', '已取消', 'Voided') s;

CREATE TABLE herb (
  herb_id VARCHAR(20) PRIMARY KEY,
  herb_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  herb_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  herb_name_en_lt VARCHAR(100) NOT NULL DEFAULT '',
  herb_name_en_py VARCHAR(100) NOT NULL DEFAULT '',
  herb_pinyin VARCHAR(100) NOT NULL DEFAULT '',
  herb_stk_no VARCHAR(30) NOT NULL DEFAULT '',
  herb_barcode VARCHAR(50) NOT NULL DEFAULT '',
  herb_brand_tc VARCHAR(50) NOT NULL DEFAULT '',
  herb_brand_sc VARCHAR(50) NOT NULL DEFAULT '',
  herb_brand_en VARCHAR(50) NOT NULL DEFAULT '',
  herb_type INT NOT NULL DEFAULT 1,
  herb_combo INT NOT NULL DEFAULT 0,
  herb_pres_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  herb_pres_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  herb_pres_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  herb_stk_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  herb_stk_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  herb_stk_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  herb_weight DECIMAL(12,2) NOT NULL DEFAULT 1,
  herb_ratio DECIMAL(12,2) NOT NULL DEFAULT 1,
  herb_min_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  herb_max_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  herb_last_cost DECIMAL(12,2) NOT NULL DEFAULT 0,
  herb_cost DECIMAL(12,2) NOT NULL DEFAULT 0,
  herb_status INT NOT NULL DEFAULT 1,
  func_id INT NOT NULL DEFAULT 0
);

-- The herb functions a herb's func_id names (the stock-take sheet's function filter).
CREATE TABLE herb_function (
  func_id INT PRIMARY KEY,
  func_name_tc VARCHAR(50) NOT NULL DEFAULT '',
  func_name_sc VARCHAR(50) NOT NULL DEFAULT '',
  func_name_en VARCHAR(50) NOT NULL DEFAULT ''
);

-- Each location's stock of each herb.
CREATE TABLE current_stock (
  location_id INT NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  currentStk_herb_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (location_id, herb_id)
);

-- A herb's cost in one month.
CREATE TABLE herb_cost (
  herb_id VARCHAR(20) NOT NULL,
  herbCost_year INT NOT NULL,
  herbCost_month INT NOT NULL,
  herb_cost DECIMAL(12,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (herb_id, herbCost_year, herbCost_month)
);

CREATE TABLE general_setting (
  genSet_name VARCHAR(60) PRIMARY KEY,
  genSet_val VARCHAR(100) NOT NULL DEFAULT ''
);
INSERT INTO general_setting (genSet_name, genSet_val) VALUES
  ('inv_autocal_granule_minstk', '100'), ('inv_autocal_herbal_minstk', '100'),
  ('inv_autocal_granule_month', '1'), ('inv_autocal_herbal_month', '1'),
  ('inv_suggest_qty_granule_avg_month', '3'), ('inv_suggest_qty_herbal_avg_month', '3'),
  ('inv_suggest_qty_granule_avg_addition', '0'), ('inv_suggest_qty_herbal_avg_addition', '0');

-- Dispensing, as the usage history reads it.
CREATE TABLE registration (
  reg_id VARCHAR(20) PRIMARY KEY,
  reg_start_time DATETIME NOT NULL
);

CREATE TABLE dispense (
  dispense_id VARCHAR(20) NOT NULL,
  dispense_no INT NOT NULL DEFAULT 1,
  reg_id VARCHAR(20) NOT NULL,
  dispense_location_id INT NOT NULL,
  PRIMARY KEY (dispense_id, dispense_no)
);

CREATE TABLE dispense_detail (
  dispense_id VARCHAR(20) NOT NULL,
  dispense_no INT NOT NULL DEFAULT 1,
  herb_id VARCHAR(20) NOT NULL,
  dispenseDtl_pres_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  dispenseDtl_dispense_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  dispenseDtl_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  dispenseDtl_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  dispenseDtl_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  dispenseDtl_status_tc VARCHAR(20) NOT NULL DEFAULT ''
);

-- The five record tables.
CREATE TABLE purchase_order (
  po_id VARCHAR(30) PRIMARY KEY,
  po_dt DATETIME NOT NULL,
  invStatus_id INT NOT NULL DEFAULT 2,
  location_id INT NOT NULL,
  po_progress_status TINYINT(1) NOT NULL DEFAULT 0,
  po_staff_id VARCHAR(30) NOT NULL DEFAULT '',
  po_staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  po_staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  po_staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  po_confirm_staff_tc VARCHAR(100) NOT NULL DEFAULT '',
  po_confirm_staff_sc VARCHAR(100) NOT NULL DEFAULT '',
  po_confirm_staff_en VARCHAR(100) NOT NULL DEFAULT '',
  po_confirm_dt DATETIME,
  po_disc DECIMAL(12,2) NOT NULL DEFAULT 0,
  po_remark VARCHAR(255) NOT NULL DEFAULT '',
  po_total_cost DECIMAL(12,2) NOT NULL DEFAULT 0
);

-- The lines of an order: the herb as it was, the ordered and the confirmed quantity with their
-- units, the cost and sub-cost, and this location's stock and the suggested quantity then.
CREATE TABLE purchase_order_detail (
  poDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  po_id VARCHAR(30) NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  poDtl_herb_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  poDtl_herb_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  poDtl_herb_name_en_lt VARCHAR(100) NOT NULL DEFAULT '',
  poDtl_herb_name_en_py VARCHAR(100) NOT NULL DEFAULT '',
  poDtl_herb_brand_tc VARCHAR(50) NOT NULL DEFAULT '',
  poDtl_herb_brand_sc VARCHAR(50) NOT NULL DEFAULT '',
  poDtl_herb_brand_en VARCHAR(50) NOT NULL DEFAULT '',
  poDtl_herb_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  poDtl_herb_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_herb_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_herb_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_confirm_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  poDtl_confirm_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_confirm_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_confirm_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  poDtl_cost DECIMAL(12,2) NOT NULL DEFAULT 0,
  poDtl_sub_cost DECIMAL(12,2) NOT NULL DEFAULT 0,
  poDtl_current_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  poDtl_suggest_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  KEY (po_id)
);

-- A stock-in comes from a purchase order (po_id), from a stock shift (stkShift_id, with the
-- shift's location as clsStkShift hands it on) or from neither.
CREATE TABLE stock_in (
  stkIn_id VARCHAR(30) PRIMARY KEY,
  stkIn_dt DATETIME NOT NULL,
  invStatus_id INT NOT NULL DEFAULT 2,
  location_id INT NOT NULL,
  stkIn_progress_status TINYINT(1) NOT NULL DEFAULT 0,
  stkIn_staff_id VARCHAR(30) NOT NULL DEFAULT '',
  stkIn_staff_name_tc VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_staff_name_sc VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_staff_name_en VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_confirm_staff_tc VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_confirm_staff_sc VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_confirm_staff_en VARCHAR(50) NOT NULL DEFAULT '',
  stkIn_confirm_dt DATETIME,
  stkIn_remark VARCHAR(255) NOT NULL DEFAULT '',
  po_id VARCHAR(30),
  stkShift_id VARCHAR(30),
  stkShift_location_id INT,
  stkShift_location_name VARCHAR(100)
);

-- The lines of a stock-in; stkInDtl_po_qty is the ordered (or shifted) quantity, NULL on lines
-- that have none.
CREATE TABLE stock_in_detail (
  stkInDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  stkIn_id VARCHAR(30) NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  stkInDtl_herb_name_tc VARCHAR(100),
  stkInDtl_herb_name_sc VARCHAR(100),
  stkInDtl_herb_name_en_lt VARCHAR(100),
  stkInDtl_herb_name_en_py VARCHAR(100),
  stkInDtl_herb_brand_tc VARCHAR(50),
  stkInDtl_herb_brand_sc VARCHAR(50),
  stkInDtl_herb_brand_en VARCHAR(50),
  stkInDtl_po_qty DECIMAL(12,2),
  stkInDtl_po_unit_tc VARCHAR(20),
  stkInDtl_po_unit_sc VARCHAR(20),
  stkInDtl_po_unit_en VARCHAR(20),
  stkInDtl_herb_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkInDtl_herb_unit_tc VARCHAR(20),
  stkInDtl_herb_unit_sc VARCHAR(20),
  stkInDtl_herb_unit_en VARCHAR(20),
  stkInDtl_confirm_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkInDtl_confirm_unit_tc VARCHAR(20),
  stkInDtl_confirm_unit_sc VARCHAR(20),
  stkInDtl_confirm_unit_en VARCHAR(20),
  stkInDtl_current_stk DECIMAL(12,2),
  stkInDtl_cost DECIMAL(12,2),
  stkInDtl_sub_cost DECIMAL(12,2),
  stkInDtl_batch_no VARCHAR(50),
  stkInDtl_expiry_date DATE,
  stkInDtl_weight DECIMAL(12,2),
  stkInDtl_ratio DECIMAL(12,2),
  stkInDtl_bottle_id VARCHAR(50),
  stkInDtl_country VARCHAR(50),
  stkInDtl_version VARCHAR(50),
  stkInDtl_barcode VARCHAR(100),
  KEY (stkIn_id)
);

CREATE TABLE stock_adjust (
  stkAdj_id VARCHAR(30) PRIMARY KEY,
  stkAdj_dt DATETIME NOT NULL,
  invStatus_id INT NOT NULL DEFAULT 2,
  location_id INT NOT NULL,
  stkAdj_progress_status TINYINT(1) NOT NULL DEFAULT 0,
  stkAdj_staff_id VARCHAR(30) NOT NULL DEFAULT '',
  stkAdj_staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkAdj_staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkAdj_staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  stkAdj_confirm_staff_tc VARCHAR(100),
  stkAdj_confirm_staff_sc VARCHAR(100),
  stkAdj_confirm_staff_en VARCHAR(100),
  stkAdj_confirm_dt DATETIME,
  stkAdj_remark TEXT,
  stkAdj_create_staff VARCHAR(100) NOT NULL DEFAULT '',
  stkAdj_void_staff VARCHAR(100)
);

-- The lines of an adjustment: the herb as it was, this location's stock then, the adjustment
-- entered, the confirmed adjustment and the stock after it, each with its unit, and the reason.
CREATE TABLE stock_adjust_detail (
  stkAdjDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  stkAdj_id VARCHAR(30) NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  stkAdjDtl_herb_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkAdjDtl_herb_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkAdjDtl_herb_name_en_lt VARCHAR(100) NOT NULL DEFAULT '',
  stkAdjDtl_herb_name_en_py VARCHAR(100) NOT NULL DEFAULT '',
  stkAdjDtl_herb_brand_tc VARCHAR(50) NOT NULL DEFAULT '',
  stkAdjDtl_herb_brand_sc VARCHAR(50) NOT NULL DEFAULT '',
  stkAdjDtl_herb_brand_en VARCHAR(50) NOT NULL DEFAULT '',
  stkAdjDtl_current_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkAdjDtl_current_stk_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_current_stk_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_current_stk_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_herb_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkAdjDtl_herb_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_herb_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_herb_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_confirm_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkAdjDtl_confirm_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_confirm_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_confirm_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_adj_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkAdjDtl_adj_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_adj_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_adj_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkAdjDtl_reason VARCHAR(200),
  stkAdjDtl_update_staff VARCHAR(100) NOT NULL DEFAULT ''
);

-- A stock shift leaves this location (location_id) for another (stkShift_location_id / _name).
CREATE TABLE stock_shift (
  stkShift_id VARCHAR(30) PRIMARY KEY,
  stkShift_dt DATETIME NOT NULL,
  invStatus_id INT NOT NULL DEFAULT 2,
  location_id INT NOT NULL,
  stkShift_progress_status TINYINT(1) NOT NULL DEFAULT 0,
  stkShift_staff_id VARCHAR(30) NOT NULL DEFAULT '',
  stkShift_staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_confirm_staff_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_confirm_staff_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_confirm_staff_en VARCHAR(100) NOT NULL DEFAULT '',
  stkShift_confirm_dt DATETIME,
  stkShift_remark VARCHAR(255) NOT NULL DEFAULT '',
  stkShift_location_id INT,
  stkShift_location_name VARCHAR(100) NOT NULL DEFAULT ''
);

-- The lines of a shift, in the herb's stock units: the stock when saved, the quantity to shift,
-- the confirmed quantity and the stock left after it, with the scanned batch, expiry and so on.
CREATE TABLE stock_shift_detail (
  stkShiftDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  stkShift_id VARCHAR(30) NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  stkShiftDtl_herb_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkShiftDtl_herb_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkShiftDtl_herb_name_en_lt VARCHAR(100) NOT NULL DEFAULT '',
  stkShiftDtl_herb_name_en_py VARCHAR(100) NOT NULL DEFAULT '',
  stkShiftDtl_herb_brand_tc VARCHAR(50) NOT NULL DEFAULT '',
  stkShiftDtl_herb_brand_sc VARCHAR(50) NOT NULL DEFAULT '',
  stkShiftDtl_herb_brand_en VARCHAR(50) NOT NULL DEFAULT '',
  stkShiftDtl_current_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkShiftDtl_current_stk_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_current_stk_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_current_stk_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_herb_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkShiftDtl_herb_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_herb_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_herb_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_confirm_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkShiftDtl_confirm_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_confirm_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_confirm_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_shift_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkShiftDtl_shift_unit_tc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_shift_unit_sc VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_shift_unit_en VARCHAR(20) NOT NULL DEFAULT '',
  stkShiftDtl_batch_no VARCHAR(50),
  stkShiftDtl_expiry_date DATE,
  stkShiftDtl_weight DECIMAL(12,2),
  stkShiftDtl_ratio DECIMAL(12,2),
  stkShiftDtl_bottle_id VARCHAR(50),
  stkShiftDtl_country VARCHAR(50),
  stkShiftDtl_version VARCHAR(50),
  stkShiftDtl_barcode VARCHAR(100),
  KEY (stkShift_id)
);

CREATE TABLE stock_take (
  stkTake_id VARCHAR(30) PRIMARY KEY,
  stkTake_dt DATETIME NOT NULL,
  invStatus_id INT NOT NULL DEFAULT 2,
  location_id INT NOT NULL,
  stkTake_progress_status TINYINT(1) NOT NULL DEFAULT 0,
  stkTake_staff_id VARCHAR(30) NOT NULL DEFAULT '',
  stkTake_staff_name_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_staff_name_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_staff_name_en VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_confirm_staff_tc VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_confirm_staff_sc VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_confirm_staff_en VARCHAR(100) NOT NULL DEFAULT '',
  stkTake_confirm_dt DATETIME NULL,
  stkTake_remark VARCHAR(255) NOT NULL DEFAULT ''
);

-- A stock take's lines: the stock when the sheet was made, the count and the confirmed count
-- (NULL until a reviewer sets one: the count stands for it).
CREATE TABLE stock_take_detail (
  stkTakeDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  stkTake_id VARCHAR(30) NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  stkTakeDtl_current_stk DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkTakeDtl_herb_qty DECIMAL(12,2) NOT NULL DEFAULT 0,
  stkTakeDtl_confirm_qty DECIMAL(12,2) NULL
);
