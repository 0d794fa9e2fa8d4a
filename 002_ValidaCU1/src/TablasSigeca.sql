-- The two tables of TablasSigeca.mdb that ValidaCU1 reads, in their plainest working form, as a
-- PostgreSQL script (psql -d tablassigeca -f TablasSigeca.sql), read through ODBC (the setting
-- TablasSigeca). The given Access SQL of validarFINN.UsoDestinoRedundanciasTipoFIN runs unchanged: Access' mid and len, and &
-- joining texts, are defined here (Abs is PostgreSQL's own abs).
CREATE OR REPLACE FUNCTION mid(text, integer, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT substr($1, $2, $3)';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length($1)';
DROP OPERATOR IF EXISTS & (text, text);
CREATE OPERATOR & (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
--
-- DESTINO: read by ConsultaAlfa.aseguraRsUsos ("SELECT DESTINO, DENOMINACION FROM DESTINO"); UsoValido
-- (libFXCU1.vb) accepts an FXCC use code when it is a DESTINO here. The codes are those the code
-- names: the uses of dameDestinoPS/validarFXCU1.DestinosCrearAsc with the names given there, the technical PTO and
-- HUE, the use letters of ConsultaAlfa.DatosAlfaEdificio and the codes of the DESTINO filter in ConsultaAlfa.MapaINEUsos.
-- COM, ACC, ESC, COMUN and ACCES are accepted by UsoValido itself.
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

-- Destinos_tipologias_permitidos: read by validarFINN.UsoDestinoRedundanciasTipoFIN (ValidaUsoDestinoTipolog) for each
-- construction's use, destination and 5-character tipologia. '.' alone is any use or destination;
-- a prefix ending in '.' is any tipologia that starts with it; resto/baja/br (from 2006) and
-- baja2005/resto2005/br2005 hold the value types allowed above ground, on the ground floor and below
-- ground, '.' for any. The rows come from the cuadro de coeficientes del valor de las construcciones
-- of the cadastral valuation norms (Real Decreto 1020/1993): a tipologia is the use group
-- (2 digits), class, modality and category, and each use letter takes its own group: 01 residential
-- (V), 02 industrial (I, and the agrarian J and B), 03 offices (O), 04 commercial (C), 05 sports (K),
-- 06 shows (T), 07 leisure and hotels (G), 08 health (Y), 09 culture and religion (E, R), 10 singular
-- buildings (P; urbanization works and gardens 10.3 for M). Storage and parking (A) takes the garages
-- of 1.1.3, 1.2.3, 2.1.3 (storage) and 2.2; any use may stand in a historic building (10.1).
DROP TABLE IF EXISTS Destinos_tipologias_permitidos;
CREATE TABLE Destinos_tipologias_permitidos (Uso TEXT, Destino TEXT, tipolconst TEXT,
 resto TEXT, baja TEXT, br TEXT, baja2005 TEXT, resto2005 TEXT, br2005 TEXT);
INSERT INTO Destinos_tipologias_permitidos VALUES
 ('V','.','01.','.','.','.','.','.','.'), ('I','.','02.','.','.','.','.','.','.'),
 ('J','.','02.','.','.','.','.','.','.'), ('B','.','02.','.','.','.','.','.','.'),
 ('O','.','03.','.','.','.','.','.','.'), ('C','.','04.','.','.','.','.','.','.'),
 ('K','.','05.','.','.','.','.','.','.'), ('T','.','06.','.','.','.','.','.','.'),
 ('G','.','07.','.','.','.','.','.','.'), ('Y','.','08.','.','.','.','.','.','.'),
 ('E','.','09.','.','.','.','.','.','.'), ('R','.','09.','.','.','.','.','.','.'),
 ('P','.','10.','.','.','.','.','.','.'), ('M','.','103.','.','.','.','.','.','.'),
 ('A','.','0113.','.','.','.','.','.','.'), ('A','.','0123.','.','.','.','.','.','.'),
 ('A','.','0213.','.','.','.','.','.','.'), ('A','.','022.','.','.','.','.','.','.'),
 ('.','.','101.','.','.','.','.','.','.');
