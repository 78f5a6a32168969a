-- Sample survey data for the ArcObjects stand-in (stubs/GeodatabaseClasses.vb explains the layout):
-- the dictionary DM_DIC and two point feature classes, KZD (control points) and JZD (boundary
-- points), in Xian 1980 3-degree Gauss-Kruger CM 114E (factory code 2383). make-sample.sh runs it.
CREATE TABLE DM_DIC(LX INTEGER, DM TEXT, MC TEXT);
INSERT INTO DM_DIC(LX, DM, MC) VALUES
  (1, 'KZD', '控制点'),
  (1, 'JZD', '界址点'),
  (1, 'ZD', '宗地'),
  (2, 'M', '米');

CREATE TABLE GDB_FEATURECLASSES(NAME TEXT PRIMARY KEY, SRCODE INTEGER);
INSERT INTO GDB_FEATURECLASSES(NAME, SRCODE) VALUES
  ('KZD', 2383),
  ('JZD', 2383);

CREATE TABLE KZD(OBJECTID INTEGER PRIMARY KEY, SHAPE_X REAL, SHAPE_Y REAL, DH TEXT, DJ TEXT);
INSERT INTO KZD(OBJECTID, SHAPE_X, SHAPE_Y, DH, DJ) VALUES
  (1, 520500.0, 3380400.0, 'K01', '一级'),
  (2, 524800.0, 3381900.0, 'K02', '一级'),
  (3, 529300.0, 3383500.0, 'K03', '二级'),
  (4, 522600.0, 3386800.0, 'K04', '二级'),
  (5, 527900.0, 3387600.0, 'K05', '二级');

CREATE TABLE JZD(OBJECTID INTEGER PRIMARY KEY, SHAPE_X REAL, SHAPE_Y REAL, JZDH TEXT, JBLX TEXT);
INSERT INTO JZD(OBJECTID, SHAPE_X, SHAPE_Y, JZDH, JBLX) VALUES
  (1, 523000.0, 3382000.0, 'J1', '钢钉'),
  (2, 526000.0, 3382000.0, 'J2', '钢钉'),
  (3, 526000.0, 3385000.0, 'J3', '水泥桩'),
  (4, 523000.0, 3385000.0, 'J4', '水泥桩'),
  (5, 524500.0, 3386000.0, 'J5', '喷涂');
