-- The point of sale's database as ImpPdv reads and writes it, for the PostgreSQL behind the SQL
-- Server stand-in. PdvCta, PdvTkn and PdvDat are read by ordinal: keep their column order.
-- Flag vectors are one character a flag, position 1 first.
CREATE SCHEMA dbo;

CREATE TABLE PdvDat (PdvDat_Cve text PRIMARY KEY, PdvDat_Nom text, PdvDat_Dom text, PdvDat_Col text,
  PdvDat_Ciu text, PdvDat_Rfc text, PdvDat_NomCom text);
CREATE TABLE PdvSuc (PdvSuc_Cve text PRIMARY KEY, PdvSuc_Nom text);
CREATE TABLE PdvPrm (PdvPrm_Vec text, PdvPrm_Tc numeric(12,4), PdvPrm_PorIva numeric(5,2), PdvPrm_ImpCons integer,
  PdvPrm_Ps1 text, PdvPrm_Ps2 text, PdvPrm_Ps3 text, PdvPrm_Ps4 text, PdvPrm_Ps5 text, PdvPrm_PorPun numeric(5,2));
CREATE TABLE PdvPos (PdvPos_Cve text PRIMARY KEY, PdvPos_Nom text, PdvPos_NomCom text, PdvPos_Vec text, PdvPos_ImpNot text);
CREATE TABLE PdvImp (PdvImp_Cve text PRIMARY KEY, PdvImp_Nom text);
CREATE TABLE PdvEmp (PdvEmp_Cve text PRIMARY KEY, PdvEmp_NomL text, PdvEmp_NomC text, PdvEmp_Vec text);
CREATE TABLE PdvPlu (PdvPlu_Cve text PRIMARY KEY, PdvPlu_NomL text, PdvPlu_NomC text, PdvPlu_Vec text,
  PdvPlu_Pre1 numeric(12,2), PdvPlu_Pre2 numeric(12,2), PdvPlu_Pre3 numeric(12,2), PdvPlu_Pre4 numeric(12,2),
  PdvPlu_Pre5 numeric(12,2), PdvPlu_Pre6 numeric(12,2), PdvPlu_Pre7 numeric(12,2), PdvPlu_Pre8 numeric(12,2),
  PdvPlu_Pre9 numeric(12,2));
CREATE TABLE PdvCli (PdvCli_Cve text PRIMARY KEY, PdvCli_Nom text, PdvCli_Dom text, PdvCli_Col text, PdvCli_Ciu text, PdvCli_Cp text);
CREATE TABLE PdvTar (PdvTar_Cve text PRIMARY KEY, PdvTar_Pun numeric(12,2));
CREATE TABLE PdvMsg (PdvMsg_Pos text, PdvMsg_Ord integer, PdvMsg_Des text);

-- The account. StaAbi '0' is open; ImpNot is its folio, 0 until sp_ImpNot gives one.
CREATE TABLE PdvCta (
  PdvCta_Con serial PRIMARY KEY, PdvCta_Suc text DEFAULT '', PdvCta_Fec timestamp DEFAULT now(),
  PdvCta_Pos text DEFAULT '', PdvCta_Cta text DEFAULT '', PdvCta_Per integer DEFAULT 1,
  PdvCta_Not integer DEFAULT 1, PdvCta_Emp text DEFAULT '', PdvCta_Mes text DEFAULT '',
  PdvCta_Cli text DEFAULT '', PdvCta_Sub numeric(12,2) DEFAULT 0, PdvCta_Iva numeric(12,2) DEFAULT 0,
  PdvCta_Tot numeric(12,2) DEFAULT 0, PdvCta_Cam numeric(12,2) DEFAULT 0, PdvCta_Caj text DEFAULT '',
  PdvCta_Hor text DEFAULT '', PdvCta_HorCie text DEFAULT '', PdvCta_HorImp text DEFAULT '',
  PdvCta_StaAbi text DEFAULT '0', PdvCta_StaImp text DEFAULT '0', PdvCta_Nom text DEFAULT '',
  PdvCta_Tur text DEFAULT '', PdvCta_Ven text DEFAULT '', PdvCta_Ref text DEFAULT '',
  PdvCta_Pro numeric(12,2) DEFAULT 0, PdvCta_Dsc numeric(12,2) DEFAULT 0, PdvCta_Pag numeric(12,2) DEFAULT 0,
  PdvCta_Efe numeric(12,2) DEFAULT 0, PdvCta_Tar numeric(12,2) DEFAULT 0, PdvCta_Dls numeric(12,2) DEFAULT 0,
  PdvCta_Tca numeric(12,4) DEFAULT 0, PdvCta_Obs text DEFAULT '', PdvCta_Cor text DEFAULT '',
  PdvCta_Env text DEFAULT '', PdvCta_FolTxt text DEFAULT '', PdvCta_Tkn text DEFAULT '',
  PdvCta_Tip integer DEFAULT 1, PdvCta_Cub integer DEFAULT 0, PdvCta_Mon text DEFAULT '',
  PdvCta_Nota text DEFAULT '1', PdvCta_ImpNot integer DEFAULT 0, PdvCta_FecCie timestamp,
  PdvCta_SubNot numeric(12,2) DEFAULT 0, PdvCta_IvaNot numeric(12,2) DEFAULT 0, PdvCta_Ieps numeric(12,2) DEFAULT 0,
  PdvCta_FecImp timestamp);

-- The account's lines. Vod 'V' is voided; Not is the note (split bill) a line belongs to.
CREATE TABLE PdvCdx (
  PdvCdx_Cve serial PRIMARY KEY, PdvCdx_Ptr integer, PdvCdx_Fec timestamp DEFAULT now(), PdvCdx_Hor text DEFAULT '',
  PdvCdx_Plu text, PdvCdx_NomL text DEFAULT '', PdvCdx_NomC text DEFAULT '', PdvCdx_Pos text DEFAULT '',
  PdvCdx_Ord text DEFAULT '', PdvCdx_Abr text DEFAULT '', PdvCdx_Loc text DEFAULT '1', PdvCdx_Not text DEFAULT '1',
  PdvCdx_Vod text DEFAULT '.', PdvCdx_StaEnv text DEFAULT '', PdvCdx_Can numeric(12,3) DEFAULT 1,
  PdvCdx_Uni numeric(12,2) DEFAULT 0, PdvCdx_Sub numeric(12,2) DEFAULT 0, PdvCdx_Iva numeric(12,2) DEFAULT 0,
  PdvCdx_Mod text DEFAULT '0', PdvCdx_GteCanc text DEFAULT '', PdvCdx_HorCanc text DEFAULT '', PdvCdx_Mca text DEFAULT '',
  PdvCdx_Reo text DEFAULT '0', PdvCdx_VodImp text DEFAULT '0', PdvCdx_Sku text DEFAULT '', PdvCdx_NumVen text DEFAULT '',
  PdvCdx_TabIva text DEFAULT '', PdvCdx_Imp text DEFAULT '');

-- Payments. PLUs 94... are discounts, 91102 dollars (Imp in pesos at rate Tca), Pro the tip.
CREATE TABLE PdvPag (
  PdvPag_Con serial PRIMARY KEY, PdvPag_Ptr integer, PdvPag_Hor text DEFAULT '', PdvPag_Fec timestamp DEFAULT now(),
  PdvPag_Pos text DEFAULT '', PdvPag_Cta text DEFAULT '', PdvPag_Not text DEFAULT '1', PdvPag_StaEnv text DEFAULT '',
  PdvPag_Abr text DEFAULT '', PdvPag_Ord text DEFAULT '', PdvPag_Loc text DEFAULT '', PdvPag_Plu text,
  PdvPag_NomL text DEFAULT '', PdvPag_NomC text DEFAULT '', PdvPag_Imp numeric(12,2) DEFAULT 0,
  PdvPag_Pro numeric(12,2) DEFAULT 0, PdvPag_Tca numeric(12,4) DEFAULT 1, PdvPag_Nota text DEFAULT '1',
  PdvPag_Ext numeric(12,2) DEFAULT 0);

-- TokenCash tokens; Sta '0' is pending.
CREATE TABLE PdvTkn (PdvTkn_Con integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, PdvTkn_Cta text,
  PdvTkn_Fec timestamp, PdvTkn_CodBar text, PdvTkn_Trn text, PdvTkn_ImpGen numeric(12,2), PdvTkn_Can integer,
  PdvTkn_Fol text, PdvTkn_Ref text, PdvTkn_Usr text, PdvTkn_Pun numeric(12,2), PdvTkn_Obs text, PdvTkn_Sta text);

-- Print requests: Sta '0' pending, '1' taken.
CREATE TABLE PdvImpTab (PdvImpTab_Con serial PRIMARY KEY, PdvImpTab_Ptr integer, PdvImpTab_Not text,
  PdvImpTab_Pos text, PdvImpTab_Emp text, PdvImpTab_Sta text DEFAULT '0');

CREATE VIEW vwImpTab AS SELECT PdvImpTab_Con AS aCon, PdvImpTab_Ptr AS aPtr, PdvImpTab_Not AS aNot,
  PdvImpTab_Pos AS aPos, PdvImpTab_Emp AS aEmp, PdvImpTab_Sta AS aSta FROM PdvImpTab;
CREATE VIEW vwEmp AS SELECT PdvEmp_Cve AS aCve, PdvEmp_NomL AS aNomL, PdvEmp_NomC AS aNomC, PdvEmp_Vec AS aVec FROM PdvEmp;
CREATE VIEW vwPlu AS SELECT PdvPlu_Cve AS aCve, PdvPlu_NomL AS aNomL, PdvPlu_NomC AS aNomC, PdvPlu_Vec AS aVec FROM PdvPlu;
CREATE VIEW vwCli AS SELECT PdvCli_Cve AS aCve, PdvCli_Nom AS aNom, PdvCli_Dom AS aDom, PdvCli_Col AS aCol,
  PdvCli_Ciu AS aCiu, PdvCli_Cp AS aCp FROM PdvCli;
CREATE VIEW vwMsg AS SELECT PdvMsg_Pos AS aPos, PdvMsg_Ord AS aOrd, PdvMsg_Des AS aDes FROM PdvMsg ORDER BY PdvMsg_Ord;
CREATE VIEW vwCdx AS SELECT c.PdvCdx_Cve AS aCve, c.PdvCdx_Ptr AS aPtr, c.PdvCdx_Fec AS aFec, c.PdvCdx_Hor AS aHor,
  c.PdvCdx_Plu AS aPlu, c.PdvCdx_NomL AS aNomPluL, c.PdvCdx_NomC AS aNomPluC, c.PdvCdx_Pos AS aPos, c.PdvCdx_Ord AS aOrd,
  c.PdvCdx_Abr AS aAbr, c.PdvCdx_Loc AS aLoc, c.PdvCdx_Not AS aNot, c.PdvCdx_Vod AS aVod, c.PdvCdx_StaEnv AS aStaEnv,
  c.PdvCdx_Can AS aCan, c.PdvCdx_Uni AS aUni, c.PdvCdx_Sub AS aSub, c.PdvCdx_Iva AS aIva, c.PdvCdx_Mod AS aMod,
  c.PdvCdx_GteCanc AS aGteCanc, c.PdvCdx_HorCanc AS aHorCanc, c.PdvCdx_Mca AS aMca, c.PdvCdx_Reo AS aReo,
  c.PdvCdx_VodImp AS aVodImp, c.PdvCdx_Sku AS aSku, c.PdvCdx_NumVen AS aNumVen, c.PdvCdx_TabIva AS aTabIva,
  p.PdvPlu_Vec AS aVecPlu, p.PdvPlu_Pre1 AS aPre1, p.PdvPlu_Pre2 AS aPre2, p.PdvPlu_Pre3 AS aPre3, p.PdvPlu_Pre4 AS aPre4,
  p.PdvPlu_Pre5 AS aPre5, p.PdvPlu_Pre6 AS aPre6, p.PdvPlu_Pre7 AS aPre7, p.PdvPlu_Pre8 AS aPre8, p.PdvPlu_Pre9 AS aPre9
  FROM PdvCdx c LEFT JOIN PdvPlu p ON p.PdvPlu_Cve = c.PdvCdx_Plu;
-- The note as the bill shows it: display strings beside the values.
CREATE VIEW vwNot AS SELECT to_char(c.PdvCdx_Can, 'FM999990') AS aCan2, c.PdvCdx_NomL AS aNomL,
  to_char(c.PdvCdx_Sub, 'FM999,990.00') AS aExt2, c.PdvCdx_StaEnv AS aStaEnv, c.PdvCdx_Hor AS aHor, c.PdvCdx_Plu AS aPlu,
  c.PdvCdx_Vod AS aVod, c.PdvCdx_Mca AS aMotCanc, c.PdvCdx_GteCanc AS aGteCanc, c.PdvCdx_HorCanc AS aHorCanc,
  to_char(c.PdvCdx_Uni, 'FM999,990.00') AS aUni2, c.PdvCdx_Not AS aNot, c.PdvCdx_Loc AS aLoc, c.PdvCdx_Pos AS aPos,
  c.PdvCdx_Abr AS aAbr, c.PdvCdx_Ord AS aMeo, c.PdvCdx_Ptr AS aPtr, c.PdvCdx_Can AS aCan, c.PdvCdx_Uni AS aUni,
  c.PdvCdx_Sub AS aExt, c.PdvCdx_NomC AS aNomC, ''::text AS aDls, c.PdvCdx_Mod AS aMod, c.PdvCdx_Imp AS aImp,
  i.PdvImp_Nom AS aNomImp, ''::text AS aStaMod, c.PdvCdx_Reo AS aReo, ''::text AS aTabPre, p.PdvPlu_Vec AS aVec,
  c.PdvCdx_VodImp AS aVodImp, 0::numeric(12,2) AS aPro, c.PdvCdx_Sku AS aSku, c.PdvCdx_NumVen AS aNumVen,
  p.PdvPlu_Pre9 AS aBono, ''::text AS aImp2, c.PdvCdx_Cve AS aCve, c.PdvCdx_Iva AS aIva2, c.PdvCdx_TabIva AS aTabIva
  FROM PdvCdx c LEFT JOIN PdvPlu p ON p.PdvPlu_Cve = c.PdvCdx_Plu LEFT JOIN PdvImp i ON i.PdvImp_Cve = c.PdvCdx_Imp;
CREATE VIEW vwPag AS SELECT PdvPag_Con AS aCon, PdvPag_Ptr AS aPtr, PdvPag_Hor AS aHor, PdvPag_Fec AS aFec,
  PdvPag_Pos AS aPos, PdvPag_Cta AS aCta, PdvPag_Not AS aNot, PdvPag_StaEnv AS aStaEnv, PdvPag_Abr AS aAbr,
  PdvPag_Ord AS aOrd, PdvPag_Loc AS aLoc, PdvPag_Plu AS aPlu, PdvPag_NomL AS aNomL, PdvPag_NomC AS aNomC,
  PdvPag_Imp AS aImp, PdvPag_Pro AS aPro, PdvPag_Tca AS aTca, PdvPag_Nota AS aNota, PdvPag_Ext AS aExt,
  ''::text AS aDls FROM PdvPag;
-- Views whose rows the program adds itself: they give the report's columns.
CREATE VIEW vwProSug AS SELECT ''::text AS aDes, ''::text AS aTot WHERE false;
CREATE VIEW vwFirma AS SELECT ''::text AS aDes WHERE false;
CREATE VIEW vwCodBar AS SELECT ''::text AS aCve, NULL::bytea AS aCodBar WHERE false;
CREATE VIEW vwCla AS SELECT ''::text AS aDes, ''::text AS aTot, ''::text AS aPor WHERE false;
CREATE VIEW vwTarjCre AS SELECT ''::text AS aDes, ''::text AS aImp WHERE false;
CREATE VIEW vwSalCert AS SELECT ''::text AS aDes, 0::numeric(12,2) AS aImp WHERE false;
CREATE VIEW vwSalPun AS SELECT ''::text AS aDes, ''::text AS aImp WHERE false;

-- Gives the account its folio, the next one, unless it has one already; returns it.
CREATE FUNCTION dbo.sp_ImpNot(ptr text) RETURNS integer AS $$
  UPDATE PdvCta SET PdvCta_ImpNot = (SELECT COALESCE(MAX(PdvCta_ImpNot), 0) + 1 FROM PdvCta)
   WHERE PdvCta_Con = ptr::integer AND PdvCta_ImpNot = 0;
  SELECT PdvCta_ImpNot FROM PdvCta WHERE PdvCta_Con = ptr::integer;
$$ LANGUAGE sql;

-- A working start: company, branch, parameters (16% tax, tips 10/15/20), position 01 printing
-- bills on CAJA1, employee E01 (flag 53: prints bills) and a small catalogue.
INSERT INTO PdvDat VALUES ('0001', 'Restaurante El Portal', 'Av. Juarez 100', 'Centro', 'Guadalajara, Jal.', 'POR010101AAA', 'El Portal');
INSERT INTO PdvSuc VALUES ('01', 'Sucursal Centro');
INSERT INTO PdvPrm VALUES (overlay(repeat('0', 100) placing '101520' from 13 for 6), 18.50, 16, 0,
  'Bueno', 'Muy bueno', 'Excelente', '', '', 5);
INSERT INTO PdvPos VALUES ('01', 'Caja 1', '', repeat('0', 100), 'CAJA1');
INSERT INTO PdvImp VALUES ('001', 'CAJA1'), ('002', 'COCINA');
INSERT INTO PdvEmp VALUES ('E01', 'Ana Lopez', 'Ana', overlay(repeat('0', 100) placing '1' from 53 for 1));
INSERT INTO PdvPlu (PdvPlu_Cve, PdvPlu_NomL, PdvPlu_NomC, PdvPlu_Vec) VALUES
  ('10001', 'Tacos al pastor', 'Tacos', repeat('0', 200)), ('20001', 'Agua fresca', 'Agua', repeat('0', 200));
INSERT INTO PdvMsg VALUES ('00', 1, 'Gracias por su visita');
