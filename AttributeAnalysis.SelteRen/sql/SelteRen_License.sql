-- The licence database that SelteRen_License reads, and its client user. It holds no rows.
CREATE DATABASE IF NOT EXISTS SelteRen_License;
USE SelteRen_License;

-- commercial_status holds a PluginCommercialStatus value; store_id names the product on the licence web site.
CREATE TABLE IF NOT EXISTS products (
  plugin_id CHAR(36) NOT NULL PRIMARY KEY,
  commercial_status INT NOT NULL,
  store_id INT NOT NULL
);

CREATE TABLE IF NOT EXISTS trials (
  plugin_id CHAR(36) NOT NULL,
  computer_id VARCHAR(64) NOT NULL,
  end_date DATE NOT NULL,
  PRIMARY KEY (plugin_id, computer_id)
);

CREATE TABLE IF NOT EXISTS update_archives (
  plugin_id CHAR(36) NOT NULL,
  version VARCHAR(32) NOT NULL,
  creation_date DATETIME NOT NULL,
  PRIMARY KEY (plugin_id, version)
);

CREATE USER IF NOT EXISTS 'TKLicenseClient'@'%' IDENTIFIED BY 'YOUR_LICENSE_CLIENT_PASSWORD';
GRANT SELECT ON SelteRen_License.* TO 'TKLicenseClient'@'%';
