-- Oracle stand-in: TO_DATE(text, mask) and TRUNC(date), the two Oracle functions that the page's
-- WHERE fragments call and MariaDB lacks. Masks as the page writes them (dd/MM/yyyy hh24:mi:ss).
SET sql_mode = '';
DROP FUNCTION IF EXISTS TO_DATE;
CREATE FUNCTION TO_DATE(txt VARCHAR(64), mask VARCHAR(64)) RETURNS DATETIME DETERMINISTIC
  RETURN STR_TO_DATE(txt, REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(UPPER(mask),
    'HH24', '%H'), 'YYYY', '%Y'), 'MI', '%i'), 'SS', '%s'), 'MM', '%m'), 'DD', '%d'));
DROP FUNCTION IF EXISTS TRUNC;
CREATE FUNCTION TRUNC(d DATETIME) RETURNS DATETIME DETERMINISTIC
  RETURN CAST(DATE(d) AS DATETIME);
