-- BelbeTor schema for MariaDB. Flags compared as text by the code (is_return) are plain TINYINT.
CREATE TABLE IF NOT EXISTS users (
  user_id INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(100) NOT NULL,
  pin VARCHAR(20) NOT NULL UNIQUE,
  role VARCHAR(20) NOT NULL DEFAULT 'CASHIER',
  can_delete_transactions TINYINT NOT NULL DEFAULT 0,
  can_edit_purchases TINYINT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS activity_log (
  log_id INT AUTO_INCREMENT PRIMARY KEY,
  user_id INT,
  action VARCHAR(100),
  details TEXT,
  log_time DATETIME
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS customers (
  cust_id INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(150) NOT NULL,
  phone VARCHAR(30),
  address VARCHAR(255),
  trn VARCHAR(30),
  current_balance DECIMAL(14,2) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS customer_ledger (
  ledger_id INT AUTO_INCREMENT PRIMARY KEY,
  cust_id INT NOT NULL,
  txn_date DATETIME,
  txn_type VARCHAR(30),
  reference_no VARCHAR(50),
  description VARCHAR(255),
  debit DECIMAL(14,2) NOT NULL DEFAULT 0,
  credit DECIMAL(14,2) NOT NULL DEFAULT 0,
  balance DECIMAL(14,2) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS products (
  prod_id INT AUTO_INCREMENT PRIMARY KEY,
  item_code VARCHAR(50),
  item_name VARCHAR(150) NOT NULL,
  barcode VARCHAR(50),
  stock_qty DECIMAL(14,3) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS product_packaging (
  pack_id INT AUTO_INCREMENT PRIMARY KEY,
  prod_id INT NOT NULL,
  pack_name VARCHAR(50) NOT NULL,
  qty_multiplier DECIMAL(14,3) NOT NULL DEFAULT 1
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS sales_header (
  invoice_id INT AUTO_INCREMENT PRIMARY KEY,
  invoice_no VARCHAR(50) NOT NULL UNIQUE,
  invoice_date DATETIME NOT NULL,
  cust_id INT NOT NULL DEFAULT 0,
  user_id INT,
  payment_type VARCHAR(20),
  total_amount_excl_vat DECIMAL(14,2) NOT NULL DEFAULT 0,
  total_vat_amount DECIMAL(14,2) NOT NULL DEFAULT 0,
  grand_total DECIMAL(14,2) NOT NULL DEFAULT 0,
  round_off DECIMAL(14,2),
  remarks VARCHAR(255),
  source VARCHAR(20),
  is_return TINYINT NOT NULL DEFAULT 0,
  return_ref VARCHAR(50)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS sales_details (
  detail_id INT AUTO_INCREMENT PRIMARY KEY,
  invoice_id INT NOT NULL,
  prod_id INT NOT NULL,
  unit_name VARCHAR(50),
  arabic_name VARCHAR(150),
  qty DECIMAL(14,3) NOT NULL DEFAULT 0,
  rate DECIMAL(14,2) NOT NULL DEFAULT 0,
  vat_amt DECIMAL(14,2) NOT NULL DEFAULT 0,
  total_amt DECIMAL(14,2) NOT NULL DEFAULT 0,
  cost_price DECIMAL(14,4) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS suppliers (
  supp_id INT AUTO_INCREMENT PRIMARY KEY,
  company_name VARCHAR(150) NOT NULL,
  balance DECIMAL(14,2) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS supplier_ledger (
  ledger_id INT AUTO_INCREMENT PRIMARY KEY,
  supp_id INT NOT NULL,
  txn_date DATETIME,
  description VARCHAR(255),
  debit DECIMAL(14,2) NOT NULL DEFAULT 0,
  credit DECIMAL(14,2) NOT NULL DEFAULT 0,
  balance DECIMAL(14,2) NOT NULL DEFAULT 0,
  purchase_id INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS purchase_header (
  purchase_id INT AUTO_INCREMENT PRIMARY KEY,
  supp_inv_no VARCHAR(50),
  txn_date DATETIME NOT NULL,
  supp_id INT,
  user_id INT,
  payment_type VARCHAR(20),
  total_amount_excl_vat DECIMAL(14,2) NOT NULL DEFAULT 0,
  total_vat_amount DECIMAL(14,2) NOT NULL DEFAULT 0,
  grand_total DECIMAL(14,2) NOT NULL DEFAULT 0,
  is_return TINYINT NOT NULL DEFAULT 0,
  return_ref VARCHAR(50),
  status VARCHAR(20),
  remarks VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS purchase_details (
  detail_id INT AUTO_INCREMENT PRIMARY KEY,
  purchase_id INT NOT NULL,
  prod_id INT NOT NULL,
  qty DECIMAL(14,3) NOT NULL DEFAULT 0,
  cost_price DECIMAL(14,4) NOT NULL DEFAULT 0,
  vat_amt DECIMAL(14,2) NOT NULL DEFAULT 0,
  total_amt DECIMAL(14,2) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

-- The one ADMIN user; its PIN is given in the README.
INSERT IGNORE INTO users (name, pin, role, can_delete_transactions, can_edit_purchases) VALUES ('Admin', '1234', 'ADMIN', 1, 1);
