-- The common database: the list's layouts, the show flags and the key settings.
CREATE TABLE M_LIST_LAYOUT (layout_id INT NOT NULL, col_no INT NOT NULL, caption NVARCHAR(20) NOT NULL, field_name NVARCHAR(30) NOT NULL, width INT NOT NULL);
-- One row a record state (d_state), from 0: show = 1 lists and counts records in that state.
CREATE TABLE M_SHOW_FLAG (state INT NOT NULL PRIMARY KEY, show INT NOT NULL);
-- USE_TOWN_CODE, USE_NUMBER_BOOK: 1 = the town / book inputs may be used.
CREATE TABLE M_KEY_SETTING (key_name NVARCHAR(20) NOT NULL PRIMARY KEY, value INT NOT NULL);
INSERT INTO M_LIST_LAYOUT VALUES (0, 0, '投票区', 'd_tou', 50), (0, 1, '簿冊', 'd_bo', 50), (0, 2, '頁', 'd_pj', 40),
 (0, 3, '行', 'd_gyo', 40), (0, 4, '氏名', 'd_name', 140), (0, 5, '生年月日', 'd_birth', 100), (0, 6, '性別', 'd_sex', 40), (0, 7, '住所', 'd_address', 220);
INSERT INTO M_SHOW_FLAG VALUES (0, 1), (1, 0);
INSERT INTO M_KEY_SETTING VALUES ('USE_TOWN_CODE', 1), ('USE_NUMBER_BOOK', 1);
