-- BDWeb: the day's tickets and lines that VtaWeb loads and recomputes. The Web tables' columns
-- follow the order of VtaWeb's INSERTs, which have no column list.
CREATE TABLE WebCta (WebCta_Ptr varchar(5), WebCta_Fol varchar(6), WebCta_Fec datetime, WebCta_Sub decimal(18,4),
  WebCta_Dsc decimal(18,4), WebCta_Net decimal(18,4), WebCta_Iva decimal(18,4), WebCta_Tot decimal(18,4),
  WebCta_Pro decimal(18,4), WebCta_Bru decimal(18,4), WebCta_Sub2 decimal(18,4), WebCta_Dsc2 decimal(18,4),
  WebCta_Sta varchar(1), WebCta_MetPag varchar(50), WebCta_Cam decimal(18,4), WebCta_Loc varchar(1));
CREATE TABLE WebCdx (WebCdx_Ptr varchar(5), WebCdx_Fol varchar(6), WebCdx_Fec datetime, WebCdx_Plu varchar(5),
  WebCdx_Nol varchar(24), WebCdx_Can decimal(18,4), WebCdx_Uni decimal(18,4), WebCdx_UniNet decimal(18,4),
  WebCdx_Med varchar(3), WebCdx_Reg varchar(5), WebCdx_Car varchar(5), WebCdx_StaSku varchar(1),
  WebCdx_CveSat varchar(8), WebCdx_UniSat varchar(3), WebCdx_TabIva varchar(1), WebCdx_PorIva decimal(18,4),
  WebCdx_CveSatDes varchar(200), WebCdx_UniSatDes varchar(200), WebCdx_Sku varchar(12), WebCdx_Sta varchar(1),
  WebCdx_Uni2 decimal(18,4), WebCdx_Dsc2 decimal(18,4));
CREATE TABLE WebPro (WebPro_Ptr varchar(5), WebPro_Fol varchar(6), WebPro_Fec datetime, WebPro_Plu varchar(5),
  WebPro_Nol varchar(8), WebPro_Imp decimal(18,4), WebPro_Reg varchar(5));
CREATE TABLE WebDsc (WebDsc_Ptr varchar(5), WebDsc_Fol varchar(6), WebDsc_Fec datetime, WebDsc_Plu varchar(5),
  WebDsc_Nol varchar(8), WebDsc_Imp decimal(18,4), WebDsc_Reg varchar(5));
-- The key keeps a rerun of the same file from writing a payment twice.
CREATE TABLE WebPag (WebPag_Ptr varchar(5), WebPag_Fol varchar(6), WebPag_Fec datetime, WebPag_Plu varchar(5),
  WebPag_Nol varchar(8), WebPag_Imp decimal(18,4), WebPag_Reg varchar(5), WebPag_MetPag varchar(2),
  UNIQUE (WebPag_Fol, WebPag_Fec, WebPag_Reg));
-- Row '0001': tax included ("1"), rate, days kept, tax table, character, code flag ("1").
CREATE TABLE WebPrm (WebPrm_Cve varchar(4), WebPrm_IvaInc varchar(1), WebPrm_PorIva decimal(18,4), WebPrm_Dias int,
  WebPrm_TabIva int, WebPrm_Car varchar(5), WebPrm_Upc varchar(1));
-- The payment method of each tender PLU.
CREATE TABLE WebTab (WebTab_Plu varchar(5), WebTab_MetPag varchar(2));
CREATE VIEW vwCta AS SELECT WebCta_Fol AS aFol, WebCta_Ptr AS aPtr, WebCta_Fec AS aFec, WebCta_Sub AS aSub,
  WebCta_Cam AS aCam, WebCta_Sta AS aSta,
  COALESCE((SELECT SUM(WebDsc_Imp) FROM WebDsc WHERE WebDsc_Fol = WebCta_Fol), 0) AS aDsc FROM WebCta;
CREATE VIEW vwPag AS SELECT WebPag_Fol AS aFol, WebPag_MetPag AS aMetPag, WebPag_Imp AS aImp FROM WebPag;
CREATE VIEW vwMpa AS SELECT DISTINCT WebTab_MetPag AS aCve, 0 AS aImp FROM WebTab;
CREATE VIEW vwCdx AS SELECT WebCdx_Fol AS aFol, WebCdx_Reg AS aReg, WebCdx_Can AS aCan, WebCdx_Uni AS aUni,
  WebCdx_Sta AS aSta FROM WebCdx;
