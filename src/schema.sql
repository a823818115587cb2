-- Tables that DLLAzure reads: the key settings, and the key column of each table that sGetPrimaryKey names.
CREATE TABLE key_setting (key_name VARCHAR(50) PRIMARY KEY, key_header VARCHAR(20), key_dt_format VARCHAR(20), key_zero INT, key_next_no INT);
CREATE TABLE patient (pat_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE registration (reg_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE consultation (consult_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE payment (pay_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE purchase_order (po_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE stock_in (stkIn_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE stock_take (stkTake_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE stock_adjust (stkAdj_id VARCHAR(50) PRIMARY KEY);
CREATE TABLE stock_shift (stkShift_id VARCHAR(50) PRIMARY KEY);
