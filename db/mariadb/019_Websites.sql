-- Websites' store database in MySQL (RNMySQL, behind POST Websites/funcionaMySQL), on MariaDB at
-- 127.0.0.1:3306 (tools/services/start.sh loads this file at each start). RNMySQL connects to
-- dbtienda1 as usuario_db with the password of the setting MySQLPassword. executeSelect reads eleven
-- columns: the key of each product, then nombre, SKU, cantidad, regular_price, sale_price, status,
-- fbid, post_parent, atributo1 and atributo2.
CREATE DATABASE IF NOT EXISTS dbtienda1;
CREATE USER IF NOT EXISTS 'usuario_db'@'%' IDENTIFIED BY 'Sistema.2024';
GRANT ALL PRIVILEGES ON dbtienda1.* TO 'usuario_db'@'%';
USE dbtienda1;

CREATE TABLE IF NOT EXISTS productos (
    id            VARCHAR(40) NOT NULL PRIMARY KEY,
    nombre        VARCHAR(200) NOT NULL,
    SKU           VARCHAR(60) NOT NULL,
    cantidad      INT NOT NULL,
    regular_price DECIMAL(12,2) NOT NULL,
    sale_price    DECIMAL(12,2) NOT NULL,
    status        VARCHAR(20) NOT NULL,
    fbid          VARCHAR(40) NOT NULL,
    post_parent   VARCHAR(40) NOT NULL,
    atributo1     VARCHAR(100) NOT NULL,
    atributo2     VARCHAR(100) NOT NULL
);

INSERT IGNORE INTO productos VALUES
    ('101', 'Camisa manga larga', 'CAM-001', 12, 59900.00, 49900.00, 'publish', 'fb-101', '0', 'Talla M', 'Color azul'),
    ('102', 'Pantalon de dril', 'PAN-002', 5, 89900.00, 89900.00, 'publish', 'fb-102', '0', 'Talla 32', 'Color negro');
