-- The database of one registration: the register (E_ELNOLIO) and the area's towns (E_MATI).
-- Codes are zero-padded text: d_maticd 3 digits, d_tou 2, d_bo 3, d_pj 3.
CREATE TABLE E_MATI (d_maticd NVARCHAR(3) NOT NULL PRIMARY KEY, d_matinm NVARCHAR(40) NOT NULL);
CREATE TABLE E_ELNOLIO (d_maticd NVARCHAR(3) NOT NULL, d_tou NVARCHAR(2) NOT NULL, d_bo NVARCHAR(3) NOT NULL, d_pj NVARCHAR(3) NOT NULL,
 d_gyo INT NOT NULL, d_name NVARCHAR(40) NOT NULL, d_birth NVARCHAR(20) NOT NULL, d_sex NVARCHAR(2) NOT NULL, d_address NVARCHAR(80) NOT NULL, d_state INT NOT NULL);
