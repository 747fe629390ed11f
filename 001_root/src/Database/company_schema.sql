-- Company database schema (MySQL dialect; MariaDB 10.11 runs it as it is).
-- One database per company (User_Connection.Database). Every table and column that the jobs of
-- the VB library (root) and of the app read or write through the command server, plus the
-- tables that the server keeps for its own company-level work (document numbers, building
-- requirements, housing request log). Column names are lower case, as the clients read rows.
-- Types: ids INT; money DECIMAL(18,2); shares and rates DECIMAL(18,6); flags TINYINT(1);
-- JSON bodies LONGTEXT. Safe to run again: every table is CREATE TABLE IF NOT EXISTS.

CREATE TABLE IF NOT EXISTS managed_objects (
  id INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NULL,
  address VARCHAR(255) NULL,
  number VARCHAR(50) NULL,
  city VARCHAR(100) NULL,
  country VARCHAR(100) NULL,
  floors INT NULL,
  construction_year INT NULL,
  last_renovation_year INT NULL,
  last_renovation_scope TEXT NULL,
  building_usage_type VARCHAR(50) NULL,
  mutual_relations_contract_number VARCHAR(100) NULL,
  mutual_relations_contract_date DATE NULL,
  mutual_relations_document_reference VARCHAR(255) NULL,
  management_mode VARCHAR(50) NULL,
  management_contract_number VARCHAR(100) NULL,
  management_contract_date DATE NULL,
  management_contract_end_date DATE NULL,
  manager_register_reference VARCHAR(255) NULL,
  municipal_register_status VARCHAR(50) NULL,
  municipal_submission_date DATE NULL,
  municipal_register_reference VARCHAR(255) NULL,
  contact_person VARCHAR(255) NULL,
  phone VARCHAR(100) NULL,
  email VARCHAR(255) NULL,
  fund DECIMAL(18,2) NOT NULL DEFAULT 0,
  regular_fund DECIMAL(18,2) NOT NULL DEFAULT 0,
  reserve_fund DECIMAL(18,2) NOT NULL DEFAULT 0,
  status VARCHAR(30) NULL,
  archived_user_id INT NULL,
  archived_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_entrances (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  code VARCHAR(30) NULL,
  name VARCHAR(255) NULL,
  address_suffix VARCHAR(100) NULL,
  sort_order INT NOT NULL DEFAULT 0,
  is_main TINYINT(1) NOT NULL DEFAULT 0,
  note TEXT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL,
  KEY ix_entrances_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_floors (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  entrance_id INT NULL,
  floor_number INT NOT NULL DEFAULT 0,
  is_ground_floor TINYINT(1) NOT NULL DEFAULT 0,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL,
  KEY ix_floors_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_units (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  entrance_id INT NULL,
  floor_id INT NULL,
  entrance VARCHAR(30) NULL,
  floor VARCHAR(30) NULL,
  unit_number VARCHAR(50) NULL,
  unit_type VARCHAR(50) NULL,
  legal_part_kind VARCHAR(30) NOT NULL DEFAULT 'special',
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  area_m2 DECIMAL(12,2) NULL,
  floor_area_square_meters DECIMAL(12,2) NULL,
  ownership_share DECIMAL(18,6) NULL,
  missing_to_whole DECIMAL(18,2) NULL,
  ownership_share_method VARCHAR(50) NULL,
  ownership_share_locked TINYINT(1) NOT NULL DEFAULT 0,
  ownership_share_source VARCHAR(255) NULL,
  usage_status VARCHAR(50) NULL,
  parent_unit_id INT NULL,
  position_from_left INT NULL,
  title_deed_number VARCHAR(100) NULL,
  cadastral_municipality VARCHAR(100) NULL,
  cadastral_parcel VARCHAR(100) NULL,
  compliance_status VARCHAR(30) NULL,
  verification_source VARCHAR(255) NULL,
  verified_by VARCHAR(255) NULL,
  verified_time DATETIME NULL,
  subtype_code VARCHAR(50) NULL,
  note TEXT NULL,
  KEY ix_units_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_unit_parties (
  id INT AUTO_INCREMENT PRIMARY KEY,
  unit_id INT NOT NULL,
  role VARCHAR(50) NOT NULL DEFAULT 'owner',
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  is_primary TINYINT(1) NOT NULL DEFAULT 0,
  valid_from DATE NULL,
  valid_to DATE NULL,
  name VARCHAR(255) NULL,
  surname VARCHAR(255) NULL,
  company_name VARCHAR(255) NULL,
  display_name VARCHAR(255) NULL,
  party_type VARCHAR(30) NULL,
  personal_id VARCHAR(50) NULL,
  tax_number VARCHAR(50) NULL,
  share_percent DECIMAL(18,6) NULL,
  legacy_resident_id INT NULL,
  phone VARCHAR(100) NULL,
  email VARCHAR(255) NULL,
  municipal_submission_status VARCHAR(50) NULL,
  municipal_submission_date DATE NULL,
  municipal_submission_reference VARCHAR(255) NULL,
  evidence_reference VARCHAR(255) NULL,
  evidence_date DATE NULL,
  address VARCHAR(255) NULL,
  represented_owner_party_id INT NULL,
  is_sole_party_without_landlord TINYINT(1) NOT NULL DEFAULT 0,
  personal_data_basis VARCHAR(100) NULL,
  personal_data_notice_date DATE NULL,
  KEY ix_parties_unit (unit_id)
);

CREATE TABLE IF NOT EXISTS managed_object_unit_invoice_holders (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  entrance_id INT NULL,
  unit_id INT NOT NULL,
  party_id INT NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  valid_from DATE NULL,
  valid_to DATE NULL,
  share_numerator DECIMAL(18,6) NULL,
  share_denominator DECIMAL(18,6) NULL,
  KEY ix_holders_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_unit_leases (
  id INT AUTO_INCREMENT PRIMARY KEY,
  unit_id INT NOT NULL,
  tenant_party_id INT NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  start_date DATE NULL,
  end_date DATE NULL,
  contract_number VARCHAR(100) NULL,
  document_reference VARCHAR(255) NULL,
  municipal_submission_status VARCHAR(50) NULL,
  municipal_submission_date DATE NULL,
  municipal_submission_reference VARCHAR(255) NULL,
  note TEXT NULL
);

CREATE TABLE IF NOT EXISTS managed_object_unit_details (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  unit_id INT NOT NULL,
  details_json LONGTEXT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  archived TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS managed_object_unit_beneficiaries (
  id INT AUTO_INCREMENT PRIMARY KEY,
  common_part_unit_id INT NOT NULL,
  beneficiary_unit_id INT NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  archived TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS managed_object_unit_audit (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NULL,
  unit_id INT NULL,
  action VARCHAR(50) NULL,
  snapshot_json LONGTEXT NULL,
  user_id INT NULL,
  user_name VARCHAR(255) NULL,
  created_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_governance (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  kind VARCHAR(50) NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'draft',
  version INT NOT NULL DEFAULT 1,
  body_json LONGTEXT NULL,
  updated_user_id INT NULL,
  updated_user_name VARCHAR(255) NULL,
  updated_time DATETIME NULL,
  KEY ix_governance_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_governance_history (
  id INT AUTO_INCREMENT PRIMARY KEY,
  record_id INT NOT NULL,
  object_id INT NOT NULL,
  version INT NOT NULL,
  status VARCHAR(30) NULL,
  body_json LONGTEXT NULL,
  user_id INT NULL,
  user_name VARCHAR(255) NULL,
  created_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_bank_accounts (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  bank VARCHAR(255) NULL,
  account VARCHAR(100) NULL,
  iban VARCHAR(100) NULL,
  swift VARCHAR(50) NULL,
  purpose VARCHAR(50) NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'ok',
  valid_from DATE NULL,
  valid_to DATE NULL,
  is_foreign TINYINT(1) NOT NULL DEFAULT 0,
  note TEXT NULL,
  updated_user_id INT NULL,
  updated_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_suppliers (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  supplier_type VARCHAR(30) NULL,
  name VARCHAR(255) NULL,
  tax_number VARCHAR(50) NULL,
  address VARCHAR(255) NULL,
  contact_person VARCHAR(255) NULL,
  phone VARCHAR(100) NULL,
  email VARCHAR(255) NULL,
  bank_account VARCHAR(100) NULL,
  note TEXT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL,
  archived_user_id INT NULL, archived_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_articles (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  code VARCHAR(100) NULL,
  supplier_code VARCHAR(100) NULL,
  name VARCHAR(255) NULL,
  barcode VARCHAR(100) NULL,
  unit VARCHAR(30) NULL,
  purchase_price DECIMAL(18,2) NULL,
  tax_percent DECIMAL(18,6) NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_incoming_documents (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  supplier_id INT NULL,
  document_kind VARCHAR(30) NOT NULL DEFAULT 'expense',
  document_number VARCHAR(100) NULL,
  document_date DATE NULL,
  due_date DATE NULL,
  service_period_from DATE NULL,
  service_period_to DATE NULL,
  standard_item_id INT NULL,
  total_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  tax_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  currency VARCHAR(10) NOT NULL DEFAULT 'MKD',
  description TEXT NULL,
  attachment_reference VARCHAR(255) NULL,
  payment_status VARCHAR(30) NOT NULL DEFAULT 'unpaid',
  status VARCHAR(30) NOT NULL DEFAULT 'draft',
  registration_key VARCHAR(64) NULL,
  source_document_id VARCHAR(64) NULL,
  structured_json LONGTEXT NULL,
  version INT NOT NULL DEFAULT 1,
  entrance_id INT NOT NULL DEFAULT 0,
  included_entrance_ids LONGTEXT NULL,
  actual_charge DECIMAL(18,2) NULL,
  billing_one_off TINYINT(1) NOT NULL DEFAULT 0,
  billing_legacy_expense TINYINT(1) NOT NULL DEFAULT 0,
  replaces_document_id INT NULL,
  correction_reason TEXT NULL,
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL,
  archived_user_id INT NULL, archived_time DATETIME NULL,
  UNIQUE KEY ux_incoming_registration (registration_key),
  KEY ix_incoming_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_incoming_document_items (
  id INT AUTO_INCREMENT PRIMARY KEY,
  document_id INT NOT NULL,
  object_id INT NOT NULL,
  article_id INT NULL,
  standard_item_id INT NULL,
  name VARCHAR(255) NULL,
  quantity DECIMAL(18,4) NOT NULL DEFAULT 0,
  unit VARCHAR(30) NULL,
  unit_price DECIMAL(18,2) NOT NULL DEFAULT 0,
  tax_percent DECIMAL(18,6) NOT NULL DEFAULT 0,
  note TEXT NULL,
  entry_batch_key VARCHAR(64) NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  archived_user_id INT NULL, archived_time DATETIME NULL,
  created_user_id INT NULL, created_time DATETIME NULL,
  updated_user_id INT NULL, updated_time DATETIME NULL,
  KEY ix_incoming_items_document (document_id)
);

CREATE TABLE IF NOT EXISTS managed_object_incoming_document_payments (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  document_id INT NOT NULL,
  payment_date DATE NULL,
  amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  payment_reference VARCHAR(255) NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active'
);

CREATE TABLE IF NOT EXISTS managed_object_payments (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NULL,
  date DATE NULL,
  object_id INT NULL,
  invoice_number INT NULL,
  resident_id INT NULL,
  bank_statement_id INT NULL,
  bank_statement_date DATE NULL,
  amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  fund_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  regular_fund_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  reserve_fund_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  manager_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  other_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  payment_reference VARCHAR(255) NULL,
  note TEXT NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  systime DATETIME NULL,
  KEY ix_payments_uid (uid),
  KEY ix_payments_object (object_id)
);

CREATE TABLE IF NOT EXISTS managed_object_fund_payouts (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  date DATE NULL,
  document_number VARCHAR(100) NULL,
  purpose TEXT NULL,
  fund_kind VARCHAR(30) NOT NULL DEFAULT 'regular',
  amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  note TEXT NULL,
  source_document_id INT NULL,
  decision_id INT NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  user_id INT NULL,
  user_name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS managed_object_invoice_audit (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NULL,
  invoice_uid INT NULL,
  action VARCHAR(30) NULL,
  reason TEXT NULL,
  snapshot_json LONGTEXT NULL,
  user_id INT NULL,
  user_name VARCHAR(255) NULL,
  created_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_invoice_drafts (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  invoice VARCHAR(100) NULL,
  source_document_id INT NULL,
  document_type VARCHAR(100) NULL,
  body_json LONGTEXT NULL,
  created_user_id INT NULL,
  created_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS managed_object_material_catalog (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NULL,
  name VARCHAR(255) NULL,
  unit VARCHAR(30) NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'active'
);

CREATE TABLE IF NOT EXISTS managed_object_entity_observations (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NULL,
  entity_type VARCHAR(50) NULL,
  entity_id INT NULL,
  body_json LONGTEXT NULL,
  created_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS residents (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NULL,
  name VARCHAR(255) NULL,
  surname VARCHAR(255) NULL,
  pid VARCHAR(50) NULL,
  house_number VARCHAR(50) NULL,
  phone VARCHAR(100) NULL,
  m2 DECIMAL(12,2) NULL,
  m2_price DECIMAL(18,4) NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  archived_user_id INT NULL,
  archived_time DATETIME NULL
);

CREATE TABLE IF NOT EXISTS common_invoice_items (
  id INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NULL,
  price DECIMAL(18,2) NULL,
  tax DECIMAL(18,6) NULL,
  account VARCHAR(50) NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  is_documented TINYINT(1) NOT NULL DEFAULT 0,
  vat_code VARCHAR(30) NULL,
  unit VARCHAR(30) NULL
);

CREATE TABLE IF NOT EXISTS common_invoice_items_map (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  item_id INT NOT NULL,
  name VARCHAR(255) NULL,
  price DECIMAL(18,2) NULL,
  tax DECIMAL(18,6) NULL DEFAULT 0,
  account VARCHAR(50) NULL,
  allocation_method VARCHAR(50) NULL,
  allocation_scope VARCHAR(100) NULL,
  fund_kind VARCHAR(30) NULL,
  legal_basis TEXT NULL,
  decision_reference VARCHAR(255) NULL,
  evidence_reference VARCHAR(255) NULL,
  supplier_id INT NULL,
  supplier_name VARCHAR(255) NULL,
  entrance_id INT NULL,
  is_active TINYINT(1) NOT NULL DEFAULT 1,
  reason_inactive VARCHAR(255) NULL,
  is_special_common TINYINT(1) NOT NULL DEFAULT 0
);
-- Databases made before the deactivation columns get them here.
ALTER TABLE common_invoice_items_map ADD COLUMN IF NOT EXISTS is_active TINYINT(1) NOT NULL DEFAULT 1;
ALTER TABLE common_invoice_items_map ADD COLUMN IF NOT EXISTS reason_inactive VARCHAR(255) NULL;

CREATE TABLE IF NOT EXISTS outgoing_invoices (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  number INT NULL,
  ident VARCHAR(100) NULL,
  date DATE NULL,
  document_date DATE NULL,
  expire_date DATE NULL,
  client_id INT NULL,
  subject_id INT NULL,
  subject_type INT NULL,
  unit_id INT NULL,
  period_from DATE NULL,
  period_to DATE NULL,
  status VARCHAR(30) NULL,
  document_kind VARCHAR(30) NULL,
  correction_of_uid INT NULL,
  total_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  paid_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  payment_status VARCHAR(30) NULL,
  statement_id INT NULL,
  statement_date DATE NULL,
  recipient_party_id INT NULL,
  recipient_name VARCHAR(255) NULL,
  debtor_party_ids VARCHAR(255) NULL,
  debtor_name TEXT NULL,
  legal_basis TEXT NULL,
  regular_fund_balance DECIMAL(18,2) NULL,
  reserve_fund_balance DECIMAL(18,2) NULL,
  regular_account_snapshot LONGTEXT NULL,
  reserve_account_snapshot LONGTEXT NULL,
  issued_user_id INT NULL,
  issued_time DATETIME NULL,
  cancellation_reason TEXT NULL,
  archived_user_id INT NULL,
  archived_time DATETIME NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  pc_name VARCHAR(100) NULL,
  note TEXT NULL,
  pdf_file_path VARCHAR(500) NULL,
  pdf_generation_status VARCHAR(30) NULL,
  UNIQUE KEY ux_outgoing_uid (uid),
  KEY ix_outgoing_ident (ident),
  KEY ix_outgoing_subject (subject_id)
);

CREATE TABLE IF NOT EXISTS outgoing_invoice_items (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  client_id INT NULL,
  number INT NULL,
  article_id INT NULL,
  name VARCHAR(255) NULL,
  quantity DECIMAL(18,4) NOT NULL DEFAULT 1,
  price_base DECIMAL(18,2) NOT NULL DEFAULT 0,
  price_out DECIMAL(18,2) NOT NULL DEFAULT 0,
  tax_out TINYINT NULL,
  tax_percent DECIMAL(18,6) NULL,
  date DATE NULL,
  user_id INT NULL,
  pc_name VARCHAR(100) NULL,
  pc_name_edited VARCHAR(100) NULL,
  subject_id INT NULL,
  subject_type INT NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  archived_user_id INT NULL,
  archived_time DATETIME NULL,
  building_total DECIMAL(18,2) NULL,
  allocation_method VARCHAR(50) NULL,
  allocation_basis DECIMAL(18,6) NULL,
  allocation_scope VARCHAR(100) NULL,
  allocation_share DECIMAL(18,8) NULL,
  fund_kind VARCHAR(30) NULL,
  legal_basis TEXT NULL,
  decision_reference VARCHAR(255) NULL,
  evidence_required TINYINT(1) NOT NULL DEFAULT 0,
  expense_document_id INT NULL,
  evidence_reference VARCHAR(255) NULL,
  evidence_date DATE NULL,
  supplier_name VARCHAR(255) NULL,
  KEY ix_outgoing_items_uid (uid)
);

CREATE TABLE IF NOT EXISTS my_settings (
  id INT AUTO_INCREMENT PRIMARY KEY,
  section VARCHAR(50) NULL,
  key0 VARCHAR(255) NOT NULL,
  value TEXT NULL,
  UNIQUE KEY ux_my_settings_key0 (key0)
);

CREATE TABLE IF NOT EXISTS housing_records (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  kind VARCHAR(50) NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'draft',
  version INT NOT NULL DEFAULT 1,
  body_json LONGTEXT NULL,
  KEY ix_housing_records_object (object_id)
);

CREATE TABLE IF NOT EXISTS housing_settings (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  version INT NOT NULL DEFAULT 1,
  body_json LONGTEXT NULL,
  UNIQUE KEY ux_housing_settings_object (object_id)
);

CREATE TABLE IF NOT EXISTS housing_cost_lines (
  id INT AUTO_INCREMENT PRIMARY KEY,
  object_id INT NOT NULL,
  document_id INT NOT NULL,
  line_number INT NOT NULL,
  period_from DATE NULL,
  period_to DATE NULL,
  amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  status VARCHAR(30) NOT NULL DEFAULT 'active',
  standard_item_id INT NULL,
  fund_kind VARCHAR(30) NULL,
  allocation_method VARCHAR(50) NULL,
  entrance_id INT NULL,
  common_part_id INT NULL,
  agreement_id INT NULL,
  agreement_clause VARCHAR(255) NULL,
  KEY ix_cost_lines_object (object_id)
);

-- Kept by the command server: one row per housing request_id, so that a repeated issue,
-- billing_issue or payment returns the first answer instead of running again.
CREATE TABLE IF NOT EXISTS housing_requests (
  id INT AUTO_INCREMENT PRIMARY KEY,
  request_id VARCHAR(100) NOT NULL,
  action VARCHAR(50) NOT NULL,
  object_id INT NOT NULL,
  response_json LONGTEXT NULL,
  created_time DATETIME NULL,
  UNIQUE KEY ux_housing_requests (request_id, action)
);

-- Kept by the command server: the last number given out per document name (Get_Number).
CREATE TABLE IF NOT EXISTS document_numbers (
  document_name VARCHAR(100) NOT NULL PRIMARY KEY,
  last_number INT NOT NULL DEFAULT 0
);

-- Kept by the command server: company-wide requirements and their state per building.
CREATE TABLE IF NOT EXISTS building_requirements (
  id INT AUTO_INCREMENT PRIMARY KEY,
  title VARCHAR(255) NOT NULL,
  description TEXT NULL,
  due_date DATE NULL,
  active TINYINT(1) NOT NULL DEFAULT 1,
  created_by_user_id INT NULL,
  created_by_name VARCHAR(255) NULL,
  created_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS building_requirement_assignments (
  id INT AUTO_INCREMENT PRIMARY KEY,
  requirement_id INT NOT NULL,
  object_id INT NOT NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'pending',
  updated_user_id INT NULL,
  updated_user_name VARCHAR(255) NULL,
  updated_time DATETIME NULL,
  UNIQUE KEY ux_requirement_object (requirement_id, object_id)
);

-- Company-level bank accounts (the overview counts the rows).
CREATE TABLE IF NOT EXISTS bank_accounts (
  id INT AUTO_INCREMENT PRIMARY KEY,
  bank VARCHAR(255) NULL,
  account VARCHAR(100) NULL,
  iban VARCHAR(100) NULL,
  note TEXT NULL
);

-- Tables the VB library writes for the other programs that share it.
CREATE TABLE IF NOT EXISTS log_documents (
  id INT AUTO_INCREMENT PRIMARY KEY,
  document_id INT NULL,
  document_uid INT NULL,
  document_number INT NULL,
  source_table VARCHAR(60) NULL,
  user_id INT NULL,
  operation VARCHAR(45) NULL,
  old_value VARCHAR(45) NULL,
  new_value VARCHAR(45) NULL,
  value VARCHAR(45) NULL,
  pc_name VARCHAR(45) NULL,
  systime TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS article_lot_settings (
  id INT AUTO_INCREMENT PRIMARY KEY,
  article_id INT NOT NULL,
  lot_enabled TINYINT(1) NULL,
  UNIQUE KEY ux_article_lot (article_id)
);

CREATE TABLE IF NOT EXISTS lot_user_roles (
  id INT AUTO_INCREMENT PRIMARY KEY,
  user_connection_id INT NOT NULL,
  user_id INT NULL,
  lot_role INT NOT NULL,
  assigned_by_connection_id INT NULL,
  updated_at TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UNIQUE KEY ux_lot_user_role (user_connection_id, lot_role)
);

-- The company's articles (Articles.Reload), account plan (Insert_New_Account_In_Plan) and
-- warrants (accounting entries: warrant numbering, Change_Warrant_Number/_Date, the warrant item
-- reads). An internal company's tables carry its prefix (zz_0000042_articles).
CREATE TABLE IF NOT EXISTS articles (
  id INT AUTO_INCREMENT PRIMARY KEY,
  code INT NULL,
  name VARCHAR(255) NULL,
  unit VARCHAR(30) NULL
);

CREATE TABLE IF NOT EXISTS account_x_plan (
  id INT AUTO_INCREMENT PRIMARY KEY,
  type INT NULL,
  number VARCHAR(50) NULL,
  sub SMALLINT NULL,
  name VARCHAR(255) NULL,
  description TEXT NULL
);

CREATE TABLE IF NOT EXISTS warrants (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  number INT NULL,
  warrant_date DATE NULL,
  KEY ix_warrants_uid (uid)
);

CREATE TABLE IF NOT EXISTS warrant_items (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  number INT NULL,
  warrant_date DATE NULL,
  document_date DATE NULL,
  account_x VARCHAR(50) NULL,
  sub_account_id INT NULL,
  KEY ix_warrant_items_uid (uid)
);

-- The stock documents of the VB library: sales (Company.Sale), incomings and returnings
-- (Register_Magmat_Incoming, Register_Returning) and offers (Create_Offer), with their items. The
-- library writes yearly copies (sales_2026, sale_items_2026 ...), which it has the server make
-- LIKE these (Create_Table) when they are missing.
CREATE TABLE IF NOT EXISTS sales (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  number INT NULL,
  request_id VARCHAR(100) NULL,
  legal_record_type VARCHAR(10) NULL,
  invoice_type VARCHAR(30) NULL,
  date DATE NULL,
  document_date DATE NULL,
  document_number VARCHAR(100) NULL,
  expire_date DATE NULL,
  received_at DATETIME NULL,
  client_id INT NULL,
  subject_id INT NULL,
  subject_type INT NULL,
  warehouse_id INT NULL,
  fiscal TINYINT(1) NOT NULL DEFAULT 0,
  tax_free TINYINT(1) NOT NULL DEFAULT 0,
  change_stock TINYINT(1) NOT NULL DEFAULT 0,
  paid_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  payment_method INT NULL,
  currency_id INT NULL,
  currency_rate DECIMAL(18,6) NULL,
  total_amount DECIMAL(18,2) NOT NULL DEFAULT 0,
  note TEXT NULL,
  pc_name VARCHAR(100) NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  UNIQUE KEY ux_sales_uid (uid),
  KEY ix_sales_request (request_id)
);

CREATE TABLE IF NOT EXISTS sale_items (
  id INT AUTO_INCREMENT PRIMARY KEY,
  uid INT NOT NULL,
  number INT NULL,
  line_number INT NULL,
  article_id INT NULL,
  name VARCHAR(255) NULL,
  unit VARCHAR(30) NULL,
  code VARCHAR(50) NULL,
  supplier_code VARCHAR(50) NULL,
  barcode VARCHAR(50) NULL,
  variations VARCHAR(255) NULL,
  client_id INT NULL,
  quantity DECIMAL(18,4) NOT NULL DEFAULT 0,
  price_in DECIMAL(18,2) NOT NULL DEFAULT 0,
  price_base DECIMAL(18,2) NOT NULL DEFAULT 0,
  discount_percent DECIMAL(18,6) NOT NULL DEFAULT 0,
  price_out DECIMAL(18,2) NOT NULL DEFAULT 0,
  tax_in DECIMAL(18,6) NULL,
  tax_out DECIMAL(18,6) NULL,
  tax_percent DECIMAL(18,6) NULL,
  date DATE NULL,
  warehouse_id INT NULL,
  currency_id INT NULL,
  currency_rate DECIMAL(18,6) NULL,
  lot_code VARCHAR(100) NULL,
  lot_expiry_date DATE NULL,
  note TEXT NULL,
  pc_name VARCHAR(100) NULL,
  user_id INT NULL,
  subject_id INT NULL,
  subject_type INT NULL,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  KEY ix_sale_items_uid (uid)
);

CREATE TABLE IF NOT EXISTS incomings LIKE sales;
CREATE TABLE IF NOT EXISTS incoming_items LIKE sale_items;
CREATE TABLE IF NOT EXISTS returnings LIKE sales;
CREATE TABLE IF NOT EXISTS returning_items LIKE sale_items;
CREATE TABLE IF NOT EXISTS offers LIKE sales;
CREATE TABLE IF NOT EXISTS offer_items LIKE sale_items;

-- Kept by the command server: every move of a lot, from the stock documents' lot items. A lot is
-- an article's lot code in one warehouse; lot_id is the id of its first move. Lot stock is the sum
-- of a lot's moves (Get_Article_Lot_Stock, Get_Lot_Overview).
CREATE TABLE IF NOT EXISTS article_lot_movements (
  id INT AUTO_INCREMENT PRIMARY KEY,
  lot_id INT NULL,
  article_id INT NOT NULL,
  warehouse_id INT NOT NULL DEFAULT 0,
  lot_code VARCHAR(100) NOT NULL,
  expiry_date DATE NULL,
  quantity DECIMAL(18,4) NOT NULL,
  document_table VARCHAR(64) NULL,
  document_uid INT NULL,
  line_number INT NULL,
  date DATE NULL,
  KEY ix_lot_movements_article (article_id, warehouse_id)
);

-- Subjects of a client (a building, a site ...) named on documents (Client_Subjects_Read).
CREATE TABLE IF NOT EXISTS client_subjects (
  id INT AUTO_INCREMENT PRIMARY KEY,
  client_id INT NULL,
  display_name VARCHAR(255) NULL,
  active TINYINT(1) NOT NULL DEFAULT 1
);

-- Registry columns added after the first registry tables: databases made before them get the
-- columns when the registry is ensured again.
ALTER TABLE managed_object_units ADD COLUMN IF NOT EXISTS subtype_code VARCHAR(50) NULL;
ALTER TABLE managed_object_units ADD COLUMN IF NOT EXISTS note TEXT NULL;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS evidence_date DATE NULL;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS address VARCHAR(255) NULL;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS represented_owner_party_id INT NULL;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS is_sole_party_without_landlord TINYINT(1) NOT NULL DEFAULT 0;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS personal_data_basis VARCHAR(100) NULL;
ALTER TABLE managed_object_unit_parties ADD COLUMN IF NOT EXISTS personal_data_notice_date DATE NULL;
ALTER TABLE managed_object_unit_leases ADD COLUMN IF NOT EXISTS note TEXT NULL;
-- A map written without a tax (Common_Invoice_Items_Maps.RegisterItem) reads back as 0, in
-- databases made before too.
ALTER TABLE common_invoice_items_map ALTER COLUMN tax SET DEFAULT 0;
