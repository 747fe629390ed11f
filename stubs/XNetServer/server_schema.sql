-- Stand-in XNet command server: its own tables (users, companies and the users' connections to
-- them, the country/city catalogue, feedback tickets, operator action logs). The companies' own
-- data lives in one database per company, made from 001_root/src/Database/company_schema.sql.
-- Safe to run again.

CREATE TABLE IF NOT EXISTS users (
  id INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(100) NULL,
  surname VARCHAR(100) NULL,
  username VARCHAR(100) NOT NULL,
  password_hash VARCHAR(200) NOT NULL,
  pid VARCHAR(50) NULL,
  address VARCHAR(255) NULL,
  city VARCHAR(100) NULL,
  country VARCHAR(100) NULL,
  phone VARCHAR(100) NULL,
  email VARCHAR(255) NULL,
  language_id INT NOT NULL DEFAULT 1,
  confirmed TINYINT(1) NOT NULL DEFAULT 0,
  confirmation_code VARCHAR(20) NULL,
  birthday DATE NULL,
  profile_picture LONGTEXT NULL,
  created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UNIQUE KEY ux_users_username (username)
);

CREATE TABLE IF NOT EXISTS companies (
  id INT AUTO_INCREMENT PRIMARY KEY,
  guid VARCHAR(40) NOT NULL,
  short_name VARCHAR(255) NULL,
  whole_name VARCHAR(255) NULL,
  address VARCHAR(255) NULL,
  number VARCHAR(50) NULL,
  city VARCHAR(100) NULL,
  country VARCHAR(100) NULL,
  phone VARCHAR(100) NULL,
  email VARCHAR(255) NULL,
  pid VARCHAR(50) NULL,
  tax_number VARCHAR(50) NULL,
  logo LONGTEXT NULL,
  industry SMALLINT NULL,
  database_name VARCHAR(64) NOT NULL,
  created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UNIQUE KEY ux_companies_guid (guid),
  UNIQUE KEY ux_companies_database (database_name)
);

CREATE TABLE IF NOT EXISTS user_connections (
  id INT AUTO_INCREMENT PRIMARY KEY,
  user_id INT NOT NULL,
  company_id INT NOT NULL,
  role SMALLINT NOT NULL DEFAULT 0,
  user_ok TINYINT(1) NOT NULL DEFAULT 1,
  company_ok TINYINT(1) NOT NULL DEFAULT 1,
  archived TINYINT(1) NOT NULL DEFAULT 0,
  created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UNIQUE KEY ux_user_company (user_id, company_id)
);

CREATE TABLE IF NOT EXISTS countries (
  id INT AUTO_INCREMENT PRIMARY KEY,
  code VARCHAR(5) NOT NULL,
  name_mk VARCHAR(100) NOT NULL,
  name_en VARCHAR(100) NOT NULL,
  name_sq VARCHAR(100) NOT NULL,
  active TINYINT(1) NOT NULL DEFAULT 1,
  sort_order INT NOT NULL DEFAULT 0,
  UNIQUE KEY ux_countries_code (code)
);

CREATE TABLE IF NOT EXISTS cities (
  id INT AUTO_INCREMENT PRIMARY KEY,
  country_id INT NOT NULL,
  name_mk VARCHAR(100) NOT NULL,
  name_en VARCHAR(100) NOT NULL,
  name_sq VARCHAR(100) NOT NULL,
  active TINYINT(1) NOT NULL DEFAULT 1,
  sort_order INT NOT NULL DEFAULT 0,
  UNIQUE KEY ux_cities_name (country_id, name_en)
);

CREATE TABLE IF NOT EXISTS feedback_tickets (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  ticket_uid VARCHAR(40) NOT NULL,
  user_id INT NOT NULL,
  title VARCHAR(255) NOT NULL,
  category VARCHAR(50) NULL,
  priority VARCHAR(30) NULL,
  status VARCHAR(30) NOT NULL DEFAULT 'open',
  source_app VARCHAR(100) NULL,
  app_version VARCHAR(50) NULL,
  context_key VARCHAR(100) NULL,
  context_title VARCHAR(255) NULL,
  context_route VARCHAR(255) NULL,
  company_guid VARCHAR(100) NULL,
  company_name VARCHAR(255) NULL,
  snapshot_json LONGTEXT NULL,
  created_at DATETIME NOT NULL,
  updated_at DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS feedback_messages (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  ticket_id BIGINT NOT NULL,
  author_type VARCHAR(20) NOT NULL,
  author_user_id INT NULL,
  author_username VARCHAR(100) NULL,
  author_display_name VARCHAR(255) NULL,
  body TEXT NULL,
  created_at DATETIME NOT NULL,
  read_at DATETIME NULL,
  KEY ix_feedback_messages_ticket (ticket_id)
);

CREATE TABLE IF NOT EXISTS operator_action_logs (
  id BIGINT AUTO_INCREMENT PRIMARY KEY,
  event_uid VARCHAR(64) NOT NULL,
  created_at DATETIME NOT NULL,
  operation_at VARCHAR(40) NULL,
  operator_user_id INT NOT NULL,
  operator_username VARCHAR(100) NULL,
  operator_display_name VARCHAR(255) NULL,
  company_guid VARCHAR(100) NULL,
  company_database VARCHAR(64) NULL,
  company_name VARCHAR(255) NULL,
  source_app VARCHAR(100) NULL,
  app_version VARCHAR(50) NULL,
  machine_name VARCHAR(100) NULL,
  category VARCHAR(50) NULL,
  action_code VARCHAR(100) NULL,
  action_title VARCHAR(255) NULL,
  description TEXT NULL,
  entity_type VARCHAR(100) NULL,
  entity_id VARCHAR(100) NULL,
  reference_number VARCHAR(100) NULL,
  result_status VARCHAR(30) NULL,
  correlation_uid VARCHAR(64) NULL,
  session_uid VARCHAR(64) NULL,
  related_log_id BIGINT NULL,
  details LONGTEXT NULL,
  UNIQUE KEY ux_operator_event (event_uid)
);

INSERT IGNORE INTO countries (code, name_mk, name_en, name_sq, active, sort_order) VALUES
  ('MK', 'Северна Македонија', 'North Macedonia', 'Maqedonia e Veriut', 1, 1),
  ('AL', 'Албанија', 'Albania', 'Shqipëria', 1, 2),
  ('RS', 'Србија', 'Serbia', 'Serbia', 1, 3),
  ('BG', 'Бугарија', 'Bulgaria', 'Bullgaria', 1, 4),
  ('GR', 'Грција', 'Greece', 'Greqia', 1, 5),
  ('XK', 'Косово', 'Kosovo', 'Kosova', 0, 6);

INSERT IGNORE INTO cities (country_id, name_mk, name_en, name_sq, active, sort_order)
  SELECT c.id, v.name_mk, v.name_en, v.name_sq, 1, v.sort_order FROM countries c JOIN (
    SELECT 'MK' code, 'Скопје' name_mk, 'Skopje' name_en, 'Shkup' name_sq, 1 sort_order UNION ALL
    SELECT 'MK', 'Битола', 'Bitola', 'Manastir', 2 UNION ALL
    SELECT 'MK', 'Куманово', 'Kumanovo', 'Kumanova', 3 UNION ALL
    SELECT 'MK', 'Тетово', 'Tetovo', 'Tetova', 4 UNION ALL
    SELECT 'MK', 'Охрид', 'Ohrid', 'Ohri', 5 UNION ALL
    SELECT 'AL', 'Тирана', 'Tirana', 'Tirana', 1 UNION ALL
    SELECT 'AL', 'Драч', 'Durrës', 'Durrësi', 2 UNION ALL
    SELECT 'RS', 'Белград', 'Belgrade', 'Beogradi', 1 UNION ALL
    SELECT 'BG', 'Софија', 'Sofia', 'Sofja', 1 UNION ALL
    SELECT 'GR', 'Солун', 'Thessaloniki', 'Selaniku', 1
  ) v ON v.code = c.code;
