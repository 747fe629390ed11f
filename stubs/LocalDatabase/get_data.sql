-- Stand-in for the local database's get_data procedure (MySQL dialect, MariaDB 10.11), which
-- LocalDataRoute.ExecuteLocalJson calls in database `00` when ROOT_LOCAL_MYSQL points the VB
-- library at a local server: IN data_in is the whole Data_In as JSON, OUT data_out a Data_Out.
-- The real procedure is the local installation's own and can't be had; this one records every
-- request in get_data_requests (without the password) and hands the two plain ones on to the
-- databases they name:
--   Read (Operation_Type 1): every Tables_To_Read entry, SELECT * with its Filter, Order and Limit
--     (SQL fragments, as Table_To_Read defines them), as Tables_Data [{Database_Name, Table_Name,
--     Data: [rows]}];
--   Insert (Operation_Type 2): one row of Insert_Data, values read from the request JSON, never
--     written into the statement; answers Last_Insert_ID.
-- Anything else is answered Success false. Databases, tables and columns must exist (checked in
-- information_schema) and are quoted as identifiers. Run by setup.sh in database `00`.

CREATE TABLE IF NOT EXISTS get_data_requests (
  id INT AUTO_INCREMENT PRIMARY KEY,
  received_at TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
  operation_type INT NULL,
  username VARCHAR(100) NULL,
  data_in LONGTEXT NULL,
  success TINYINT(1) NULL,
  message TEXT NULL
);

DROP PROCEDURE IF EXISTS get_data;

DELIMITER //
CREATE PROCEDURE get_data(IN data_in JSON, OUT data_out JSON)
BEGIN
  DECLARE operation INT DEFAULT JSON_VALUE(data_in, '$.Operation_Type');
  DECLARE request_id INT;
  DECLARE i INT DEFAULT 0;
  DECLARE n INT;
  DECLARE db VARCHAR(64);
  DECLARE tbl VARCHAR(64);
  DECLARE col VARCHAR(64);
  DECLARE filter_sql TEXT;
  DECLARE order_sql TEXT;
  DECLARE limit_sql VARCHAR(40);
  DECLARE cols TEXT;
  DECLARE vals TEXT;
  DECLARE results LONGTEXT DEFAULT '[]';
  DECLARE failure TEXT;

  DECLARE EXIT HANDLER FOR SQLEXCEPTION
  BEGIN
    GET DIAGNOSTICS CONDITION 1 failure = MESSAGE_TEXT;
    SET data_out = JSON_OBJECT('Success', FALSE, 'Status', 1, 'Message', failure);
    UPDATE get_data_requests SET success = 0, message = failure WHERE id = request_id;
  END;

  INSERT INTO get_data_requests (operation_type, username, data_in)
  VALUES (operation, JSON_VALUE(data_in, '$.Username'), JSON_REMOVE(data_in, '$.Password'));
  SET request_id = LAST_INSERT_ID();

  IF operation = 1 THEN
    SET n = JSON_LENGTH(data_in, '$.Tables_To_Read');
    IF n IS NULL THEN
      SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tables_To_Read is missing.';
    END IF;
    SET SESSION group_concat_max_len = 67108864;
    WHILE i < n DO
      SET db = JSON_VALUE(data_in, CONCAT('$.Tables_To_Read[', i, '].Database_Name'));
      SET tbl = JSON_VALUE(data_in, CONCAT('$.Tables_To_Read[', i, '].Table_Name'));
      SET filter_sql = NULLIF(TRIM(JSON_VALUE(data_in, CONCAT('$.Tables_To_Read[', i, '].Filter'))), '');
      SET order_sql = NULLIF(TRIM(JSON_VALUE(data_in, CONCAT('$.Tables_To_Read[', i, '].Order'))), '');
      SET limit_sql = NULLIF(TRIM(JSON_VALUE(data_in, CONCAT('$.Tables_To_Read[', i, '].Limit'))), '');
      IF limit_sql IS NOT NULL AND limit_sql NOT REGEXP '^[0-9]+ *(, *[0-9]+)?$' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Limit must be a row count or offset, count.';
      END IF;
      SELECT GROUP_CONCAT(CONCAT(QUOTE(COLUMN_NAME), ', `', REPLACE(COLUMN_NAME, '`', '``'), '`') ORDER BY ORDINAL_POSITION)
        INTO cols FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = db AND TABLE_NAME = tbl;
      IF cols IS NULL THEN
        SET failure = CONCAT('No table ', COALESCE(db, '?'), '.', COALESCE(tbl, '?'), '.');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = failure;
      END IF;
      SET @get_data_sql = CONCAT(
        'SELECT JSON_ARRAYAGG(JSON_OBJECT(', cols, ')', COALESCE(CONCAT(' ORDER BY ', order_sql), ''), ') INTO @get_data_rows FROM (SELECT * FROM `',
        REPLACE(db, '`', '``'), '`.`', REPLACE(tbl, '`', '``'), '`',
        COALESCE(CONCAT(' WHERE ', filter_sql), ''), COALESCE(CONCAT(' ORDER BY ', order_sql), ''),
        COALESCE(CONCAT(' LIMIT ', limit_sql), ''), ') AS source_rows');
      PREPARE statement FROM @get_data_sql;
      EXECUTE statement;
      DEALLOCATE PREPARE statement;
      SET results = JSON_ARRAY_APPEND(results, '$', JSON_OBJECT('Database_Name', db, 'Table_Name', tbl,
        'Data', JSON_QUERY(COALESCE(@get_data_rows, '[]'), '$')));
      SET i = i + 1;
    END WHILE;
    SET data_out = JSON_OBJECT('Success', TRUE, 'Status', 0, 'Message', '', 'Tables_Data', JSON_QUERY(results, '$'));

  ELSEIF operation = 2 THEN
    SET db = JSON_VALUE(data_in, '$.Insert_Data.Database');
    SET tbl = JSON_VALUE(data_in, '$.Insert_Data.Table');
    SET @get_data_values = JSON_QUERY(data_in, '$.Insert_Data.List');
    SET n = COALESCE(JSON_LENGTH(@get_data_values), 0);
    IF NOT EXISTS (SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA = db AND TABLE_NAME = tbl) THEN
      SET failure = CONCAT('No table ', COALESCE(db, '?'), '.', COALESCE(tbl, '?'), '.');
      SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = failure;
    END IF;
    SET cols = '';
    SET vals = '';
    WHILE i < n DO
      SET col = JSON_VALUE(@get_data_values, CONCAT('$[', i, '].Column'));
      IF NOT EXISTS (SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = db AND TABLE_NAME = tbl AND COLUMN_NAME = col) THEN
        SET failure = CONCAT('No column ', COALESCE(col, '?'), ' in ', tbl, '.');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = failure;
      END IF;
      SET cols = CONCAT(cols, IF(i = 0, '', ', '), '`', REPLACE(col, '`', '``'), '`');
      SET vals = CONCAT(vals, IF(i = 0, '', ', '), 'JSON_VALUE(@get_data_values, ''$[', i, '].Value'')');
      SET i = i + 1;
    END WHILE;
    SET @get_data_sql = CONCAT('INSERT INTO `', REPLACE(db, '`', '``'), '`.`', REPLACE(tbl, '`', '``'), '` (', cols, ') VALUES (', vals, ')');
    PREPARE statement FROM @get_data_sql;
    EXECUTE statement;
    DEALLOCATE PREPARE statement;
    SET data_out = JSON_OBJECT('Success', TRUE, 'Status', 0, 'Message', '', 'Last_Insert_ID', LAST_INSERT_ID());

  ELSE
    SET data_out = JSON_OBJECT('Success', FALSE, 'Status', 1,
      'Message', CONCAT('The local get_data stand-in answers Read (1) and Insert (2) only, not ', COALESCE(operation, '?'), '.'));
  END IF;

  UPDATE get_data_requests SET success = JSON_VALUE(data_out, '$.Success'), message = JSON_VALUE(data_out, '$.Message')
  WHERE id = request_id;
END //
DELIMITER ;
