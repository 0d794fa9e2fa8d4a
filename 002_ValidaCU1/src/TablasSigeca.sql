-- The two tables of TablasSigeca.mdb that ValidaCU1 reads, in their plainest working form, as a
-- SQLite script (sqlite3 TablasSigeca.db < TablasSigeca.sql), read through ODBC.
--
-- DESTINO: read by ConsultaAlfa.aseguraRsUsos ("SELECT DESTINO, DENOMINACION FROM DESTINO"); UsoValido
-- (libFXCU1.vb) accepts an FXCC use code when it is a DESTINO here. The codes are those the code
-- names: the uses of dameDestinoPS/validarFXCU1.6 with the names given there, the technical PTO and
-- HUE, the use letters of consultaAlfa.6 and the codes of the DESTINO filter in ConsultaAlfa.3.
-- DENOMINACION goes into a column of MaxLength 20. COM, ACC, ESC, COMUN and ACCES are accepted by
-- UsoValido itself.
DROP TABLE IF EXISTS DESTINO;
CREATE TABLE DESTINO (DESTINO TEXT PRIMARY KEY, DENOMINACION TEXT);
INSERT INTO DESTINO VALUES
 ('V','Vivienda'), ('TZA','Terraza'), ('SOP','Soportal'), ('POR','Porche'), ('YSP','vivienda'),
 ('A','Aparcamiento'), ('AAP','Aparcamiento'), ('AAL','Almacén'), ('AES','Almacén'),
 ('C','Comercio'), ('E','Enseñanza'), ('G','Turismo'), ('I','Industrial'), ('K','Deportivo'),
 ('KPS','Piscina'), ('M','Solar'), ('O','Oficina'), ('P','Publico'), ('R','Religioso'),
 ('T','Espectaculo'), ('Y','Local'),
 ('PTO',NULL), ('HUE',NULL), ('B',NULL), ('J',NULL), ('Z',NULL),
 ('BCR',NULL), ('BCT',NULL), ('BIG',NULL), ('JAM',NULL), ('JAS',NULL), ('JBD',NULL), ('JCH',NULL),
 ('JGR',NULL), ('JIN',NULL), ('YDG',NULL), ('YDL',NULL), ('YSL',NULL), ('YOU',NULL), ('ZBE',NULL),
 ('ZCT',NULL), ('ZDE',NULL), ('ZDG',NULL), ('ZDL',NULL), ('ZGV',NULL), ('ZMA',NULL), ('ZME',NULL),
 ('ZPC',NULL), ('ZSL',NULL), ('ZVR',NULL);

-- Destinos_tipologias_permitidos: read by validarFINN.9 (ValidaUsoDestinoTipolog) for each
-- construction's use, destination and 5-character tipologia. '.' alone is any use or destination;
-- a prefix ending in '.' is any tipologia that starts with it; resto/baja/br (from 2006) and
-- baja2005/resto2005/br2005 hold the value types allowed above ground, on the ground floor and below
-- ground, '.' for any. The permitted combinations are not in the code, so these rows admit every
-- tipologia that starts with a digit, with any value type.
DROP TABLE IF EXISTS Destinos_tipologias_permitidos;
CREATE TABLE Destinos_tipologias_permitidos (Uso TEXT, Destino TEXT, tipolconst TEXT,
 resto TEXT, baja TEXT, br TEXT, baja2005 TEXT, resto2005 TEXT, br2005 TEXT);
INSERT INTO Destinos_tipologias_permitidos VALUES
 ('.','.','0.','.','.','.','.','.','.'), ('.','.','1.','.','.','.','.','.','.'),
 ('.','.','2.','.','.','.','.','.','.'), ('.','.','3.','.','.','.','.','.','.'),
 ('.','.','4.','.','.','.','.','.','.'), ('.','.','5.','.','.','.','.','.','.'),
 ('.','.','6.','.','.','.','.','.','.'), ('.','.','7.','.','.','.','.','.','.'),
 ('.','.','8.','.','.','.','.','.','.'), ('.','.','9.','.','.','.','.','.','.');
