-- BXCMS database for MariaDB: tables, the procedures that BXCMSDataContext maps, and the seeded
-- admin account (user name "admin", password "admin123"). Load as root: mysql < database/bxcms.sql
-- Safe to load again: tables and seed rows are kept, procedures are replaced.
-- In a procedure a parameter shadows a column of the same name, so columns carry table aliases.

CREATE DATABASE IF NOT EXISTS bxcms CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'bxcms'@'localhost' IDENTIFIED BY 'bxcms';
CREATE USER IF NOT EXISTS 'bxcms'@'127.0.0.1' IDENTIFIED BY 'bxcms';
GRANT SELECT, INSERT, UPDATE, DELETE, EXECUTE, CREATE TEMPORARY TABLES ON bxcms.* TO 'bxcms'@'localhost';
GRANT SELECT, INSERT, UPDATE, DELETE, EXECUTE, CREATE TEMPORARY TABLES ON bxcms.* TO 'bxcms'@'127.0.0.1';

USE bxcms;

CREATE TABLE IF NOT EXISTS useraccount (
  account_id INT AUTO_INCREMENT PRIMARY KEY,
  account_uid VARCHAR(255) NOT NULL UNIQUE,
  account_pwd CHAR(64) NULL,             -- SHA2(password, 256) in hex
  isAdmin BOOLEAN NOT NULL DEFAULT FALSE,
  isActive BOOLEAN NOT NULL DEFAULT TRUE,
  modUser VARCHAR(255) NULL,
  modDT DATETIME NULL
);

CREATE TABLE IF NOT EXISTS site (
  site_id INT AUTO_INCREMENT PRIMARY KEY,
  site_name VARCHAR(255) NOT NULL,
  site_url_prev VARCHAR(1024) NOT NULL,
  site_url_prod VARCHAR(1024) NOT NULL,
  site_svc_prev VARCHAR(1024) NOT NULL,
  site_svc_prod VARCHAR(1024) NOT NULL,
  site_max_file_size BIGINT NULL,
  isActive BOOLEAN NOT NULL DEFAULT TRUE,
  modUser VARCHAR(255) NULL,
  modDT DATETIME NULL
);

-- An account's rights on a site (admin accounts have every right on every site without rows here).
CREATE TABLE IF NOT EXISTS siteaccount (
  site_id INT NOT NULL,
  account_id INT NOT NULL,
  isSiteAdmin BOOLEAN NOT NULL,
  isPublisher BOOLEAN NOT NULL,
  isDeployer BOOLEAN NOT NULL,
  PRIMARY KEY (site_id, account_id),
  FOREIGN KEY (site_id) REFERENCES site (site_id) ON DELETE CASCADE,
  FOREIGN KEY (account_id) REFERENCES useraccount (account_id) ON DELETE CASCADE
);

CREATE TABLE IF NOT EXISTS contentbox (
  box_id INT AUTO_INCREMENT PRIMARY KEY,
  site_id INT NOT NULL,
  box_name VARCHAR(255) NOT NULL,
  box_desc VARCHAR(1000) NULL,
  box_relative_url VARCHAR(1024) NULL,
  isActive BOOLEAN NOT NULL DEFAULT TRUE,
  modUser VARCHAR(255) NULL,
  modDT DATETIME NULL,
  FOREIGN KEY (site_id) REFERENCES site (site_id) ON DELETE CASCADE
);

CREATE TABLE IF NOT EXISTS content (
  content_id INT AUTO_INCREMENT PRIMARY KEY,
  box_id INT NOT NULL,
  content_desc VARCHAR(255) NULL,
  content_text LONGTEXT NULL,
  isDefault BOOLEAN NOT NULL DEFAULT FALSE,
  isPublished BOOLEAN NOT NULL DEFAULT FALSE,
  isDeployed BOOLEAN NOT NULL DEFAULT FALSE,
  expire_dt DATETIME NULL,
  modUser VARCHAR(255) NULL,
  modDT DATETIME NULL,
  FOREIGN KEY (box_id) REFERENCES contentbox (box_id) ON DELETE CASCADE
);

CREATE TABLE IF NOT EXISTS actiontype (
  action_id INT PRIMARY KEY,
  action_desc VARCHAR(255) NOT NULL
);

-- object_name: 'ContentText', 'ContentBox', 'Site' or 'UserAccount'; item_id: that object's id.
CREATE TABLE IF NOT EXISTS actionhistory (
  history_id BIGINT AUTO_INCREMENT PRIMARY KEY,
  object_name VARCHAR(500) NOT NULL,
  item_id BIGINT NOT NULL,
  action_id INT NOT NULL,
  history_note VARCHAR(2000) NULL,
  modUser VARCHAR(255) NULL,
  modDT DATETIME NOT NULL,
  INDEX (object_name, item_id),
  INDEX (modUser),
  FOREIGN KEY (action_id) REFERENCES actiontype (action_id)
);

-- One row (setting_id 1): the admin site's application path and physical path.
CREATE TABLE IF NOT EXISTS sitesettings (
  setting_id INT PRIMARY KEY,
  app_path VARCHAR(1024) NULL,
  physical_path VARCHAR(1024) NULL,
  modDT DATETIME NULL
);

-- Action ids 6 to 11 are also the action_id values of sp_content_status_change.
INSERT IGNORE INTO actiontype (action_id, action_desc) VALUES
  (1, 'Created'), (2, 'Updated'), (3, 'Activated'), (4, 'Deactivated'), (5, 'Deleted'),
  (6, 'Published to preview'), (7, 'Un-published from preview'), (8, 'Set as default'),
  (9, 'Default status removed'), (10, 'Deployed to production'), (11, 'Un-deployed from production'),
  (12, 'Expired: un-published, un-deployed, default status removed'),
  (13, 'Container deactivated: un-published, un-deployed, default status removed');

INSERT IGNORE INTO useraccount (account_uid, account_pwd, isAdmin, isActive, modUser, modDT)
  VALUES ('admin', SHA2('admin123', 256), TRUE, TRUE, 'admin', NOW());

DELIMITER $$

-- ---------------------------------------------------------------- accounts

DROP PROCEDURE IF EXISTS sp_useraccount_select $$
CREATE PROCEDURE sp_useraccount_select(IN account_id INT, IN account_uid VARCHAR(255),
  IN account_pwd VARCHAR(255), IN isActive BOOLEAN, IN isAdmin BOOLEAN)
BEGIN
  SELECT a.account_id, a.account_uid, a.isAdmin, a.isActive, a.modUser, a.modDT,
    (SELECT COUNT(*) FROM siteaccount sa WHERE sa.account_id = a.account_id) AS SiteCounter,
    (SELECT COUNT(*) FROM actionhistory h WHERE h.modUser = a.account_uid) AS ActionCounter
  FROM useraccount a
  WHERE (account_id IS NULL OR a.account_id = account_id)
    AND (account_uid IS NULL OR a.account_uid = account_uid)
    AND (account_pwd IS NULL OR a.account_pwd = SHA2(account_pwd, 256))
    AND (isActive IS NULL OR a.isActive = isActive)
    AND (isAdmin IS NULL OR a.isAdmin = isAdmin)
  ORDER BY a.account_uid;
END $$

-- account_id NULL: new account. Comes back -1 when another account has the user name.
-- NULL account_uid, account_pwd, isAdmin or site_str leave the stored value. site_str
-- "site_id^publisher^deployer^siteadmin|..." (each flag 1/true or 0/false) replaces the rights;
-- "" removes them.
DROP PROCEDURE IF EXISTS sp_useraccount_update $$
CREATE PROCEDURE sp_useraccount_update(INOUT account_id INT, IN account_uid VARCHAR(255),
  IN account_pwd VARCHAR(50), IN isAdmin BOOLEAN, IN site_str TEXT, IN modUser VARCHAR(255))
proc: BEGIN
  DECLARE v_rest TEXT DEFAULT site_str;
  DECLARE v_item TEXT;
  DECLARE v_new BOOLEAN DEFAULT account_id IS NULL;

  IF EXISTS (SELECT 1 FROM useraccount a WHERE a.account_uid = account_uid
             AND (account_id IS NULL OR a.account_id <> account_id)) THEN
    SET account_id = -1;
    LEAVE proc;
  END IF;

  IF v_new THEN
    INSERT INTO useraccount (account_uid, account_pwd, isAdmin, isActive, modUser, modDT)
      VALUES (account_uid, SHA2(account_pwd, 256), IFNULL(isAdmin, FALSE), TRUE, modUser, NOW());
    SET account_id = LAST_INSERT_ID();
  ELSE
    UPDATE useraccount a
      SET a.account_uid = IFNULL(account_uid, a.account_uid),
          a.account_pwd = IFNULL(SHA2(account_pwd, 256), a.account_pwd),
          a.isAdmin = IFNULL(isAdmin, a.isAdmin),
          a.modUser = modUser, a.modDT = NOW()
      WHERE a.account_id = account_id;
  END IF;

  IF site_str IS NOT NULL THEN
    DELETE sa FROM siteaccount sa WHERE sa.account_id = account_id;
    WHILE v_rest <> '' DO
      SET v_item = SUBSTRING_INDEX(v_rest, '|', 1);
      SET v_rest = IF(LOCATE('|', v_rest) > 0, SUBSTRING(v_rest, LOCATE('|', v_rest) + 1), '');
      INSERT INTO siteaccount (site_id, account_id, isPublisher, isDeployer, isSiteAdmin)
        VALUES (CAST(SUBSTRING_INDEX(v_item, '^', 1) AS UNSIGNED), account_id,
                SUBSTRING_INDEX(SUBSTRING_INDEX(v_item, '^', 2), '^', -1) IN ('1', 'true'),
                SUBSTRING_INDEX(SUBSTRING_INDEX(v_item, '^', 3), '^', -1) IN ('1', 'true'),
                SUBSTRING_INDEX(SUBSTRING_INDEX(v_item, '^', 4), '^', -1) IN ('1', 'true'));
    END WHILE;
  END IF;

  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('UserAccount', account_id, IF(v_new, 1, 2),
            CONCAT_WS('; ', CONCAT('user name: ', account_uid),
                      IF(account_pwd IS NULL, NULL, 'password set'),
                      IF(isAdmin IS NULL, NULL, CONCAT('administrator: ', IF(isAdmin, 'yes', 'no'))),
                      IF(site_str IS NULL, NULL, CONCAT('site rights: ', site_str))),
            modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_useraccount_activation $$
CREATE PROCEDURE sp_useraccount_activation(IN account_id INT, IN isActive BOOLEAN, IN modUser VARCHAR(255))
BEGIN
  UPDATE useraccount a SET a.isActive = isActive, a.modUser = modUser, a.modDT = NOW()
    WHERE a.account_id = account_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('UserAccount', account_id, IF(isActive, 3, 4), NULL, modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_useraccount_delete $$
CREATE PROCEDURE sp_useraccount_delete(IN account_id INT, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_name VARCHAR(255);
  SELECT a.account_uid INTO v_name FROM useraccount a WHERE a.account_id = account_id;
  DELETE a FROM useraccount a WHERE a.account_id = account_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('UserAccount', account_id, 5, CONCAT('user name: ', v_name), modUser, NOW());
END $$

-- ---------------------------------------------------------------- sites

-- A row per site and account with rights on it; admin accounts have every site with every right;
-- a site that no account has comes once with NULL account_id.
DROP PROCEDURE IF EXISTS sp_site_select $$
CREATE PROCEDURE sp_site_select(IN site_id INT, IN isActive BOOLEAN, IN account_id INT)
BEGIN
  SELECT s.site_id, s.site_name, s.site_url_prev, s.site_url_prod, s.site_svc_prev, s.site_svc_prod,
    s.site_max_file_size, s.isActive,
    (SELECT COUNT(*) FROM contentbox b WHERE b.site_id = s.site_id) AS BoxCounter,
    r.account_id, r.isSiteAdmin, r.isPublisher, r.isDeployer, s.modUser, s.modDT
  FROM site s
  LEFT JOIN (
    SELECT sa.site_id, sa.account_id, sa.isSiteAdmin, sa.isPublisher, sa.isDeployer
      FROM siteaccount sa JOIN useraccount a ON a.account_id = sa.account_id
      WHERE NOT a.isAdmin
    UNION ALL
    SELECT s2.site_id, a.account_id, a.isAdmin, a.isAdmin, a.isAdmin
      FROM site s2 CROSS JOIN useraccount a
      WHERE a.isAdmin
  ) r ON r.site_id = s.site_id
  WHERE (site_id IS NULL OR s.site_id = site_id)
    AND (isActive IS NULL OR s.isActive = isActive)
    AND (account_id IS NULL OR r.account_id = account_id)
  ORDER BY s.site_name, r.account_id;
END $$

-- site_id NULL: new site. Comes back -1 when another site has the name, -2 the preview URL,
-- -3 the production URL. NULL values leave the stored ones.
DROP PROCEDURE IF EXISTS sp_site_update $$
CREATE PROCEDURE sp_site_update(INOUT site_id INT, IN site_name VARCHAR(255),
  IN site_url_prev VARCHAR(1024), IN site_url_prod VARCHAR(1024), IN site_svc_prev VARCHAR(1024),
  IN site_svc_prod VARCHAR(1024), IN site_max_file_size BIGINT, IN modUser VARCHAR(255))
proc: BEGIN
  DECLARE v_new BOOLEAN DEFAULT site_id IS NULL;

  IF EXISTS (SELECT 1 FROM site s WHERE s.site_name = site_name AND (site_id IS NULL OR s.site_id <> site_id)) THEN
    SET site_id = -1;
    LEAVE proc;
  END IF;
  IF EXISTS (SELECT 1 FROM site s WHERE s.site_url_prev = site_url_prev AND (site_id IS NULL OR s.site_id <> site_id)) THEN
    SET site_id = -2;
    LEAVE proc;
  END IF;
  IF EXISTS (SELECT 1 FROM site s WHERE s.site_url_prod = site_url_prod AND (site_id IS NULL OR s.site_id <> site_id)) THEN
    SET site_id = -3;
    LEAVE proc;
  END IF;

  IF v_new THEN
    INSERT INTO site (site_name, site_url_prev, site_url_prod, site_svc_prev, site_svc_prod,
                      site_max_file_size, isActive, modUser, modDT)
      VALUES (site_name, site_url_prev, site_url_prod, site_svc_prev, site_svc_prod,
              site_max_file_size, TRUE, modUser, NOW());
    SET site_id = LAST_INSERT_ID();
  ELSE
    UPDATE site s
      SET s.site_name = IFNULL(site_name, s.site_name),
          s.site_url_prev = IFNULL(site_url_prev, s.site_url_prev),
          s.site_url_prod = IFNULL(site_url_prod, s.site_url_prod),
          s.site_svc_prev = IFNULL(site_svc_prev, s.site_svc_prev),
          s.site_svc_prod = IFNULL(site_svc_prod, s.site_svc_prod),
          s.site_max_file_size = IFNULL(site_max_file_size, s.site_max_file_size),
          s.modUser = modUser, s.modDT = NOW()
      WHERE s.site_id = site_id;
  END IF;

  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('Site', site_id, IF(v_new, 1, 2), CONCAT('site name: ', site_name), modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_site_activation $$
CREATE PROCEDURE sp_site_activation(IN site_id INT, IN isActive BOOLEAN, IN modUser VARCHAR(255))
BEGIN
  UPDATE site s SET s.isActive = isActive, s.modUser = modUser, s.modDT = NOW() WHERE s.site_id = site_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('Site', site_id, IF(isActive, 3, 4), NULL, modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_site_delete $$
CREATE PROCEDURE sp_site_delete(IN site_id INT, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_name VARCHAR(255);
  SELECT s.site_name INTO v_name FROM site s WHERE s.site_id = site_id;
  DELETE s FROM site s WHERE s.site_id = site_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('Site', site_id, 5, CONCAT('site name: ', v_name), modUser, NOW());
END $$

-- Keeps the admin site's application path and physical path (read by sp_content_delivery).
DROP PROCEDURE IF EXISTS sp_sitesettings_update $$
CREATE PROCEDURE sp_sitesettings_update(IN ApplicationPath VARCHAR(1024), IN PhysicalAppliationPath VARCHAR(1024))
BEGIN
  INSERT INTO sitesettings (setting_id, app_path, physical_path, modDT)
    VALUES (1, ApplicationPath, PhysicalAppliationPath, NOW())
    ON DUPLICATE KEY UPDATE app_path = ApplicationPath, physical_path = PhysicalAppliationPath, modDT = NOW();
END $$

-- ---------------------------------------------------------------- containers

DROP PROCEDURE IF EXISTS sp_contentbox_select $$
CREATE PROCEDURE sp_contentbox_select(IN box_id INT, IN isActive BOOLEAN, IN site_id INT)
BEGIN
  SELECT b.box_id, b.box_name, b.box_relative_url, b.box_desc, b.isActive, b.site_id,
    (SELECT COUNT(*) FROM content c WHERE c.box_id = b.box_id) AS ContentCount,
    (SELECT COUNT(*) FROM content c WHERE c.box_id = b.box_id AND c.isPublished) AS PreviewContentCount,
    (SELECT COUNT(*) FROM content c WHERE c.box_id = b.box_id AND c.isDeployed) AS DeployedContentCount,
    b.modUser, b.modDT
  FROM contentbox b
  WHERE (box_id IS NULL OR b.box_id = box_id)
    AND (isActive IS NULL OR b.isActive = isActive)
    AND (site_id IS NULL OR b.site_id = site_id)
  ORDER BY b.box_name;
END $$

-- box_id NULL: new container. Comes back -1 when another container of the site has the name.
-- NULL values leave the stored ones.
DROP PROCEDURE IF EXISTS sp_contentbox_update $$
CREATE PROCEDURE sp_contentbox_update(INOUT box_id INT, IN site_id INT, IN box_name VARCHAR(255),
  IN box_desc VARCHAR(1000), IN box_relative_url VARCHAR(1024), IN modUser VARCHAR(255))
proc: BEGIN
  DECLARE v_new BOOLEAN DEFAULT box_id IS NULL;
  DECLARE v_site INT DEFAULT site_id;

  IF v_site IS NULL THEN
    SELECT b.site_id INTO v_site FROM contentbox b WHERE b.box_id = box_id;
  END IF;
  IF EXISTS (SELECT 1 FROM contentbox b WHERE b.site_id = v_site AND b.box_name = box_name
             AND (box_id IS NULL OR b.box_id <> box_id)) THEN
    SET box_id = -1;
    LEAVE proc;
  END IF;

  IF v_new THEN
    INSERT INTO contentbox (site_id, box_name, box_desc, box_relative_url, isActive, modUser, modDT)
      VALUES (site_id, box_name, box_desc, box_relative_url, TRUE, modUser, NOW());
    SET box_id = LAST_INSERT_ID();
  ELSE
    UPDATE contentbox b
      SET b.site_id = v_site,
          b.box_name = IFNULL(box_name, b.box_name),
          b.box_desc = IFNULL(box_desc, b.box_desc),
          b.box_relative_url = IFNULL(box_relative_url, b.box_relative_url),
          b.modUser = modUser, b.modDT = NOW()
      WHERE b.box_id = box_id;
  END IF;

  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentBox', box_id, IF(v_new, 1, 2),
            CONCAT_WS('; ', CONCAT('name: ', box_name), CONCAT('relative URL: ', box_relative_url)),
            modUser, NOW());
END $$

-- Deactivating a container takes published, deployed and default away from its items.
DROP PROCEDURE IF EXISTS sp_contentbox_activatiton $$
CREATE PROCEDURE sp_contentbox_activatiton(IN box_id INT, IN isActive BOOLEAN, IN modUser VARCHAR(255))
BEGIN
  UPDATE contentbox b SET b.isActive = isActive, b.modUser = modUser, b.modDT = NOW() WHERE b.box_id = box_id;
  IF NOT isActive THEN
    INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
      SELECT 'ContentText', c.content_id, 13, NULL, modUser, NOW()
      FROM content c WHERE c.box_id = box_id AND (c.isPublished OR c.isDeployed OR c.isDefault);
    UPDATE content c SET c.isPublished = FALSE, c.isDeployed = FALSE, c.isDefault = FALSE
      WHERE c.box_id = box_id AND (c.isPublished OR c.isDeployed OR c.isDefault);
  END IF;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentBox', box_id, IF(isActive, 3, 4), NULL, modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_contentbox_delete $$
CREATE PROCEDURE sp_contentbox_delete(IN box_id INT, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_name VARCHAR(255);
  SELECT b.box_name INTO v_name FROM contentbox b WHERE b.box_id = box_id;
  DELETE b FROM contentbox b WHERE b.box_id = box_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentBox', box_id, 5, CONCAT('name: ', v_name), modUser, NOW());
END $$

-- ---------------------------------------------------------------- content items

-- DefaultContentForBox: the container's default item, 0 when none.
DROP PROCEDURE IF EXISTS sp_content_select $$
CREATE PROCEDURE sp_content_select(IN content_id INT, IN box_id INT)
BEGIN
  SELECT c.content_id, c.box_id, c.content_desc, c.content_text, c.isDefault, c.isPublished,
    c.isDeployed, c.expire_dt, c.modUser, c.modDT,
    IFNULL((SELECT d.content_id FROM content d WHERE d.box_id = c.box_id AND d.isDefault LIMIT 1), 0) AS DefaultContentForBox,
    b.box_relative_url
  FROM content c JOIN contentbox b ON b.box_id = c.box_id
  WHERE (content_id IS NULL OR c.content_id = content_id)
    AND (box_id IS NULL OR c.box_id = box_id)
  ORDER BY c.content_id;
END $$

-- content_id NULL: new item (neither default, published nor deployed). The screen sends the whole
-- item, so content_desc and expire_dt are stored as given (NULL clears them); NULL box_id or
-- content_text leave the stored value.
DROP PROCEDURE IF EXISTS sp_content_update $$
CREATE PROCEDURE sp_content_update(INOUT content_id INT, IN box_id INT, IN content_desc VARCHAR(255),
  IN content_text LONGTEXT, IN expire_dt DATETIME, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_new BOOLEAN DEFAULT content_id IS NULL;

  IF v_new THEN
    INSERT INTO content (box_id, content_desc, content_text, isDefault, isPublished, isDeployed,
                         expire_dt, modUser, modDT)
      VALUES (box_id, content_desc, content_text, FALSE, FALSE, FALSE, expire_dt, modUser, NOW());
    SET content_id = LAST_INSERT_ID();
  ELSE
    UPDATE content c
      SET c.box_id = IFNULL(box_id, c.box_id),
          c.content_desc = content_desc,
          c.content_text = IFNULL(content_text, c.content_text),
          c.expire_dt = expire_dt,
          c.modUser = modUser, c.modDT = NOW()
      WHERE c.content_id = content_id;
  END IF;

  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentText', content_id, IF(v_new, 1, 2),
            CONCAT_WS('; ', CONCAT('description: ', content_desc), CONCAT('expires: ', expire_dt)),
            modUser, NOW());
END $$

-- action_id: 6 publish, 7 un-publish, 8 default (the container's other items lose it),
-- 9 un-default, 10 deploy, 11 un-deploy.
DROP PROCEDURE IF EXISTS sp_content_status_change $$
CREATE PROCEDURE sp_content_status_change(IN content_id INT, IN action_id INT, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_box INT;
  SELECT c.box_id INTO v_box FROM content c WHERE c.content_id = content_id;

  IF action_id = 8 THEN
    INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
      SELECT 'ContentText', c.content_id, 9, CONCAT('item ', content_id, ' became default'), modUser, NOW()
      FROM content c WHERE c.box_id = v_box AND c.isDefault AND c.content_id <> content_id;
    UPDATE content c SET c.isDefault = FALSE
      WHERE c.box_id = v_box AND c.isDefault AND c.content_id <> content_id;
  END IF;

  UPDATE content c
    SET c.isPublished = CASE action_id WHEN 6 THEN TRUE WHEN 7 THEN FALSE ELSE c.isPublished END,
        c.isDefault = CASE action_id WHEN 8 THEN TRUE WHEN 9 THEN FALSE ELSE c.isDefault END,
        c.isDeployed = CASE action_id WHEN 10 THEN TRUE WHEN 11 THEN FALSE ELSE c.isDeployed END,
        c.modUser = modUser, c.modDT = NOW()
    WHERE c.content_id = content_id;

  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentText', content_id, action_id, NULL, modUser, NOW());
END $$

DROP PROCEDURE IF EXISTS sp_content_delete $$
CREATE PROCEDURE sp_content_delete(IN content_id INT, IN modUser VARCHAR(255))
BEGIN
  DECLARE v_desc VARCHAR(255);
  SELECT c.content_desc INTO v_desc FROM content c WHERE c.content_id = content_id;
  DELETE c FROM content c WHERE c.content_id = content_id;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    VALUES ('ContentText', content_id, 5, CONCAT('description: ', v_desc), modUser, NOW());
END $$

-- The active container's published (isDeploy 0) or deployed (1) items that have not expired, the
-- default one first. path_original: the admin's virtual content folder; path_new: the site's
-- preview or production service URL + "/?file=" + the admin's physical content folder.
DROP PROCEDURE IF EXISTS sp_content_delivery $$
CREATE PROCEDURE sp_content_delivery(IN box_id INT, IN isDeploy INT)
BEGIN
  SELECT c.content_id, IFNULL(c.content_text, '') AS content_text,
    CONCAT(TRIM(TRAILING '/' FROM IFNULL(st.app_path, '')), '/BXCMS_ContentFolder/') AS path_original,
    CONCAT(IFNULL(IF(isDeploy = 1, s.site_svc_prod, s.site_svc_prev), ''), '/?file=',
           IFNULL(st.physical_path, ''), 'BXCMS_ContentFolder/') AS path_new
  FROM content c
    JOIN contentbox b ON b.box_id = c.box_id
    JOIN site s ON s.site_id = b.site_id
    LEFT JOIN sitesettings st ON st.setting_id = 1
  WHERE c.box_id = box_id AND b.isActive
    AND IF(isDeploy = 1, c.isDeployed, c.isPublished)
    AND (c.expire_dt IS NULL OR c.expire_dt > NOW())
  ORDER BY c.isDefault DESC, c.modDT DESC, c.content_id DESC;
END $$

-- Items whose expire_dt has passed lose published, deployed and default (with a history row);
-- returns them.
DROP PROCEDURE IF EXISTS sp_content_expire $$
CREATE PROCEDURE sp_content_expire()
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tmp_expired;
  CREATE TEMPORARY TABLE tmp_expired AS
    SELECT c.content_id, c.box_id, c.expire_dt FROM content c
    WHERE c.expire_dt <= NOW() AND (c.isPublished OR c.isDeployed OR c.isDefault);
  UPDATE content c JOIN tmp_expired t ON t.content_id = c.content_id
    SET c.isPublished = FALSE, c.isDeployed = FALSE, c.isDefault = FALSE;
  INSERT INTO actionhistory (object_name, item_id, action_id, history_note, modUser, modDT)
    SELECT 'ContentText', t.content_id, 12, CONCAT('expired: ', t.expire_dt), 'scheduler', NOW()
    FROM tmp_expired t;
  SELECT t.content_id, t.box_id, t.expire_dt FROM tmp_expired t ORDER BY t.content_id;
END $$

-- ---------------------------------------------------------------- action history

DROP PROCEDURE IF EXISTS sp_actionhistory_select $$
CREATE PROCEDURE sp_actionhistory_select(IN item_id BIGINT, IN object_name VARCHAR(500))
BEGIN
  SELECT h.modUser, h.modDT, t.action_desc, h.history_note
  FROM actionhistory h JOIN actiontype t ON t.action_id = h.action_id
  WHERE h.item_id = item_id AND h.object_name = object_name
  ORDER BY h.history_id DESC;
END $$

-- activity_desc: what was changed, e.g. "Container ID=12".
DROP PROCEDURE IF EXISTS sp_actionhistory_user_select $$
CREATE PROCEDURE sp_actionhistory_user_select(IN modUser VARCHAR(255))
BEGIN
  SELECT CONCAT(CASE h.object_name WHEN 'ContentText' THEN 'Content item' WHEN 'ContentBox' THEN 'Container'
                  WHEN 'Site' THEN 'Site' ELSE 'Account' END, ' ID=', h.item_id) AS activity_desc,
    h.modDT, t.action_desc, h.history_note
  FROM actionhistory h JOIN actiontype t ON t.action_id = h.action_id
  WHERE h.modUser = modUser
  ORDER BY h.history_id DESC;
END $$

DELIMITER ;
