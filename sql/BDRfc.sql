-- BDRfc_<licence>_<year>: the parameters and the SAT catalogues that the file load reads.
-- RfcParametros_Vector, at position 43, holds the flags: 13 computes IVA, 53 loads the backup.
CREATE TABLE RfcParametros (RfcParametros_ClaveParametros varchar(4),
  RfcParametros_01 varchar(50), RfcParametros_02 varchar(50), RfcParametros_03 varchar(50), RfcParametros_04 varchar(50), RfcParametros_05 varchar(50), RfcParametros_06 varchar(50),
  RfcParametros_07 varchar(50), RfcParametros_08 varchar(50), RfcParametros_09 varchar(50), RfcParametros_10 varchar(50), RfcParametros_11 varchar(50), RfcParametros_12 varchar(50),
  RfcParametros_13 varchar(50), RfcParametros_14 varchar(50), RfcParametros_15 varchar(50), RfcParametros_16 varchar(50), RfcParametros_17 varchar(50), RfcParametros_18 varchar(50),
  RfcParametros_19 varchar(50), RfcParametros_20 varchar(50), RfcParametros_21 varchar(50), RfcParametros_22 varchar(50), RfcParametros_23 varchar(50), RfcParametros_24 varchar(50),
  RfcParametros_25 varchar(50), RfcParametros_26 varchar(50), RfcParametros_27 varchar(50), RfcParametros_28 varchar(50), RfcParametros_29 varchar(50), RfcParametros_30 varchar(50),
  RfcParametros_31 varchar(50), RfcParametros_32 varchar(50), RfcParametros_33 varchar(50), RfcParametros_34 varchar(50), RfcParametros_35 varchar(50), RfcParametros_36 varchar(50),
  RfcParametros_37 varchar(50), RfcParametros_38 varchar(50), RfcParametros_39 varchar(50), RfcParametros_40 varchar(50), RfcParametros_41 varchar(50), RfcParametros_42 varchar(50),
  RfcParametros_Vector varchar(100));
CREATE TABLE RfcSku (RfcSku_Cve varchar(12), RfcSku_Des varchar(50), RfcSku_CveSat varchar(8), RfcSku_UniSat varchar(3));
CREATE TABLE RfcPlu (RfcPlu_Cve varchar(5), RfcPlu_Des varchar(50), RfcPlu_CveSat varchar(8), RfcPlu_UniSat varchar(3));
CREATE TABLE RfcCatSat (RfcCatSat_Cve varchar(8), RfcCatSat_Des varchar(200));
CREATE TABLE RfcUniSat (RfcUniSat_Cve varchar(3), RfcUniSat_Des varchar(200));
CREATE TABLE RfcIvas (RfcIvas_ClaveIva varchar(1), RfcIvas_PorIva decimal(18,4));
