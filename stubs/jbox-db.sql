-- Stand-in for JBOX's database (the host program's tables are not rebuilt):
-- the plainest schema of the two tables that JboxSyncResident.vb reads, with one sample row each.
DROP TABLE IF EXISTS m_library;
DROP TABLE IF EXISTS m_network;
CREATE TABLE m_library (license_key varchar(64), passwd varchar(64), libname varchar(128));
CREATE TABLE m_network (proxy_addr varchar(128), proxy_port varchar(8), protocol varchar(8),
                        proxy_basic varchar(1), proxy_user varchar(64), proxy_password varchar(64));
INSERT INTO m_library VALUES ('SAMPLE-LIB-0001', 'sample-pass', 'Sample Library');
INSERT INTO m_network VALUES ('', '', 'http', '0', '', '');
