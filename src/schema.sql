-- Tables that modAlerts.vb writes and reads, for MariaDB.
CREATE TABLE IF NOT EXISTS alerts (
    id INT AUTO_INCREMENT PRIMARY KEY,
    name VARCHAR(255),
    description TEXT,
    alert_source VARCHAR(255),
    alert_source_type INT NOT NULL DEFAULT -1,
    acknowledged_flags INT NOT NULL DEFAULT 0,
    timestamp DATETIME,
    updated_at DATETIME,
    created_at DATETIME
);
-- For an alerts table created before it had this column.
ALTER TABLE alerts ADD COLUMN IF NOT EXISTS alert_source_type INT NOT NULL DEFAULT -1 AFTER alert_source;

CREATE TABLE IF NOT EXISTS alerts_muster_activities (
    id INT AUTO_INCREMENT PRIMARY KEY,
    alert_id INT,
    user_id INT,
    muster_activity_id INT NULL,
    deleted_at DATETIME NULL,
    updated_at DATETIME,
    created_at DATETIME
);
