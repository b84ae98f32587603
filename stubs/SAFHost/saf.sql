-- Stand-in for the host program's SQL Server database: the tables that the TSD export reads,
-- in SQLite, and the options table. Amounts are REAL NOT NULL DEFAULT 0.

create table Options (UserID integer not null, Section text not null, Name text not null, Value text);

create table GRCompany (ID integer primary key, RegNo text, Name text, Country text);
create table EREmployee (ID integer primary key, IdentityCode text, FirstName text, SurName text);
create table WRPerson (ID integer primary key, IDEREmployee integer, CountryCode text, WorkLoad real, ResidencePermitCntr text);
create table WRIncome (ID integer primary key, Code text);
create table WROECD (ID integer primary key, Code text);

create table WPTSD_15 (ID integer primary key, DocDate date not null,
  c110_Tm real not null default 0, c114_TmEj real not null default 0, c115_Sm real not null default 0,
  c116_Tk real not null default 0, c117_Kp real not null default 0);

create table WPTSDL1_15 (ID integer primary key, IDWPTSD_15 integer not null, IDWRPerson integer, IDWRIncome integer,
  c1000 text, c1010 text, c1020 text, c1030_Summa real not null default 0, c1040 real not null default 0, c1050 text,
  c1060_Smvm real not null default 0, c1070_TvpVah real not null default 0, c1080_KuumVah real not null default 0,
  c1090_KuumSuur real not null default 0, c1100_Sm real not null default 0, c1110_Kp real not null default 0,
  c1120_Tkvm real not null default 0, c1130_Tk real not null default 0, c1140_Ttk real not null default 0,
  c1160_610 real not null default 0, c1160_620 real not null default 0, c1160_630 real not null default 0,
  c1160_640 real not null default 0, c1170_Tm real not null default 0);

create table WPTSDL1B_15 (ID integer primary key, IDWPTSD_15 integer not null, IDWRPerson integer, IDWRIncome integer,
  c1300_Kood text, c1310_Nimi text, c1320_ValiKood text, c1330_Summa real not null default 0,
  c1340_Aasta integer not null default 0, c1350_Kuu integer not null default 0, c1360_Pohjus text,
  c1370_Smvm real not null default 0, c1380_SmvmVah real not null default 0, c1390_SmvmSuur real not null default 0,
  c1400_SmvmSk real not null default 0, c1410_Sm real not null default 0, c1420_Kp real not null default 0,
  c1430_Tkvm real not null default 0, c1440_Tk real not null default 0, c1450_Ttk real not null default 0,
  c1470_610 real not null default 0, c1470_620 real not null default 0, c1470_630 real not null default 0,
  c1470_640 real not null default 0, c1480_Tm real not null default 0);

create table WPTSDL2_15 (ID integer primary key, IDWPTSD_15 integer not null, IDWRPerson integer, IDWROECD integer,
  c2000 text, c2010 text, c2020 text, c2030 text, c2040_Summa real not null default 0, c2050 real not null default 0,
  c2060 text, c2070_Smvm real not null default 0, c2080_TvpVah real not null default 0, c2090_KuumVah real not null default 0,
  c2100_KuumSuur real not null default 0, c2110_Sm real not null default 0, c2120_Tkvm real not null default 0,
  c2130_Tk real not null default 0, c2140_Ttk real not null default 0, c2150_Tmvm real not null default 0,
  c2160_TmMaar real not null default 0, c2170_Tm real not null default 0);

create table WPTSDL2B_15 (ID integer primary key, IDWPTSD_15 integer not null, IDWRPerson integer, IDWROECD integer,
  c2300_Kood text, c2310_Nimi text, c2320_ValiKood text, c2330_Summa real not null default 0,
  c2340_Aasta integer not null default 0, c2350_Kuu integer not null default 0, c2360_Pohjus text,
  c2370_Smvm real not null default 0, c2380_SmvmVah real not null default 0, c2390_SmvmSuur real not null default 0,
  c2400_SmvmSk real not null default 0, c2410_Sm real not null default 0, c2420_Tkvm real not null default 0,
  c2430_Tk real not null default 0, c2440_Ttk real not null default 0, c2450_Tmvm real not null default 0,
  c2460_TmMaar real not null default 0, c2470_Tm real not null default 0);

create table WPTSDL3_15 (ID integer primary key, IDWPTSD_15 integer not null,
  c3000_VKasum real not null default 0, c3010_Mv real not null default 0, c3020_RiikKood text,
  c3200_VKokku real not null default 0, c3210_MKokku real not null default 0, c3220_VAlgjaak real not null default 0,
  c3230_VabaV real not null default 0, c3240_MAlgjaak real not null default 0, c3250_VabaM real not null default 0,
  c3260_MvKasumV real not null default 0, c3270_MKasum real not null default 0, c3280_Tm real not null default 0,
  c3290_MaTmM real not null default 0, c3300_TmEj real not null default 0, c3310_VJaak real not null default 0,
  c3320_MJaak real not null default 0, c3350_Tm real not null default 0, c3405_YVKokku real not null default 0,
  c3505_YMKokku real not null default 0, c3605_YVmKokku real not null default 0, c3810_AntudLaen real not null default 0,
  c3820_TmKe real not null default 0, c3900_Kasum real not null default 0, c3910_MvKasum real not null default 0,
  c3920_Kahjum real not null default 0, c3930_AvansTmKasum real not null default 0, c3940_AvansTm real not null default 0);

create table WPTSDL3_2_15 (ID integer primary key, IDWPTSDL3_15 integer not null, IDGRCompany integer, IDWRIncome integer,
  c3040_KoodR text, c3070_Kpv date, c3090_DSo real not null default 0, c3100_OvSo real not null default 0,
  c3110_VM real not null default 0, c3120_Tulu real not null default 0, c3130_KpTm real not null default 0,
  c3140_KinnitusTun text, c3150_TmMm real not null default 0, c3160_Vs real not null default 0, c3170_Nt real not null default 0);

create table WPTSDL3_3_15 (ID integer primary key, IDWPTSDL3_15 integer not null, Type text, IDGRCompany integer,
  c3x03_Kpv date, c3x04 real not null default 0);

create table WPTSDL4_15 (ID integer primary key, IDWPTSD_15 integer not null,
  c4000_ElKulu real not null default 0, c4010_KiKulu real not null default 0, c4020_LaKulu real not null default 0,
  c4030_Is real not null default 0, c4040_Ts real not null default 0, c4050_Mv real not null default 0,
  c4060_SoLaen real not null default 0, c4061_TuruIntr real not null default 0, c4062_LaenIntr real not null default 0,
  c4070_AllaTh real not null default 0, c4071_Th real not null default 0, c4072_Rh real not null default 0,
  c4080_OoTulu real not null default 0, c4081_OoTh real not null default 0, c4082_ORh real not null default 0,
  c4083_Op real not null default 0, c4090_YleTh real not null default 0, c4091_Rh real not null default 0,
  c4092_Th real not null default 0, c4100_LoobuRn real not null default 0, c4110_KoKulu real not null default 0,
  c4120_TeKulu real not null default 0, c4130_MEs real not null default 0, c4140_EsSumma real not null default 0,
  c4150_EiTm real not null default 0, c4160_EiSm real not null default 0, c4170_TmEj real not null default 0,
  c4180_Sm real not null default 0, c4181_SmEs real not null default 0);

create table WPTSDL5_15 (ID integer primary key, IDWPTSD_15 integer not null,
  c5000_Ki real not null default 0, c5010_IKiKuu integer not null default 0, c5020_IKiAasta integer not null default 0,
  c5030_IIsmv real not null default 0, c5040_IKasSumma real not null default 0, c5050_10Prots real not null default 0,
  c5060_IMs real not null default 0, c5070_ITm real not null default 0, c5080_ITasTm real not null default 0,
  c5090_ITagTm real not null default 0, c5100_KyKuluKuu integer not null default 0, c5110_KyKuluAasta integer not null default 0,
  c5120_KyIsmv real not null default 0, c5130_KyTm real not null default 0, c5140_KyTasTm real not null default 0,
  c5150_KyTagTm real not null default 0, c5160_TasTmEj real not null default 0, c5170_TagTmEj real not null default 0,
  c5180_MaKi real not null default 0, c5190_TmEj real not null default 0);

create table WPTSDL6_15 (ID integer primary key, IDWPTSD_15 integer not null,
  c6000_TVahe real not null default 0, c6010_Trsr real not null default 0, c6011_ETrsr real not null default 0,
  c6020_Intr real not null default 0, c6021_EIntr real not null default 0, c6030_Kvara real not null default 0,
  c6040_Kkt real not null default 0, c6041_EKkt real not null default 0, c6050_Pistis real not null default 0,
  c6060_Lm real not null default 0, c6070_PdokVm real not null default 0, c6080_KvmMuu real not null default 0,
  c6090_Vpk real not null default 0, c6100_Osk real not null default 0, c6110_Kahj real not null default 0,
  c6120_Laen real not null default 0, c6130_KrKah real not null default 0, c6140_MsVhnd real not null default 0,
  c6150_SumKokku real not null default 0, c6160_Tasutav real not null default 0, c6170_Tagast real not null default 0);

create table WPTSDL6_140_15 (ID integer primary key, IDWPTSDL6_15 integer not null,
  c6141_Kuu integer not null default 0, c6142_Aasta integer not null default 0, c6143_Summa real not null default 0);

create table WPTSDL6_200_15 (ID integer primary key, IDWPTSDL6_15 integer not null, IDGRCompany integer,
  c6230_MSumma real not null default 0);

create table WPTSDL7_15 (ID integer primary key, IDWPTSD_15 integer not null,
  c7010_VmMaksust real not null default 0, c7012_VmKeSumma real not null default 0,
  c7020_OmakapSmEnne2015 real not null default 0, c7030_OmakapSm real not null default 0,
  c7040_OmakapSmKokku real not null default 0, c7050_OmakapSmKorrig real not null default 0,
  c7060_OmakapVm real not null default 0, c7070_OmakapValjamaksmata real not null default 0,
  c7080_VmYleSmMaksust real not null default 0, c7160_VrTasutudTm real not null default 0,
  c7170_VrTasutudTmKorrig real not null default 0, c7180_VrVahendus real not null default 0,
  c7190_VrVmTmKasutamata real not null default 0, c7200_TasutavTm real not null default 0,
  c7290_MvVm real not null default 0, c7300_MvVmKorrig real not null default 0, c7310_MvVmDiv real not null default 0,
  c7320_MvVmOmakap real not null default 0, c7330_MvVmKasutamata real not null default 0,
  c7600_Kasum real not null default 0, c7610_Tulu real not null default 0, c7620_Kahjum real not null default 0,
  c7630_AvansTmKasum real not null default 0, c7640_AvansTm real not null default 0);

create table WPTSDL7_100_15 (ID integer primary key, IDWPTSDL7_15 integer not null, IDGRCompany integer, IDWROECD integer,
  c7120_Kpv date, c7130_VrSumma real not null default 0, c7140_VrTasutudTm real not null default 0,
  c7150_KohustVahendSumma real not null default 0);

create table WPTSDL7_200_15 (ID integer primary key, IDWPTSDL7_15 integer not null, IDGRCompany integer, IDWROECD integer,
  c7220_Kpv date, c7230_OsalusDiv real not null default 0, c7240_OsalusOmakap real not null default 0,
  c7250_Summa real not null default 0, c7260_VrTasutudTm real not null default 0, c7270_VrMaksustKasum real not null default 0,
  c7280_Mvt real not null default 0, c7211_TagastatudLaen real not null default 0, c7212_LaenuSumma real not null default 0,
  c7213_LaenuKuu integer not null default 0, c7214_LaenuAasta integer not null default 0);

create table WRTSD_15 (ID integer primary key, YearNum integer not null, MonthNum integer not null);

create table WRTSDL7_400_15 (ID integer primary key, IDWRTSD_15 integer not null, IDGRCompany integer,
  c7410_AyhSmYleVm real not null default 0, c7420_PtkSmYleVm real not null default 0,
  c7430_AyhVrTasutudTm real not null default 0, c7440_PtkVrTasutudTm real not null default 0,
  c7450_AyhVmt real not null default 0, c7460_PtkVmt real not null default 0);

create table WRTSDL7_500_15 (ID integer primary key, IDWRTSD_15 integer not null, IDGRCompany integer,
  c7510_AyhSm real not null default 0, c7520_PtkSm real not null default 0,
  c7530_AyhVrTasutudTm real not null default 0, c7540_PtkVrTasutudTm real not null default 0,
  c7550_AyhVmt real not null default 0, c7560_PtkVmt real not null default 0);

create table WPTaxRetINF1_09 (ID integer primary key, YearNum integer not null, MonthNum integer not null);

create table WPTaxRetINF1Row_09 (ID integer primary key, IDWPTaxRetINF1_09 integer not null, IDGRCompany integer,
  IDWRPerson integer, c13010_ValisRegkood text, V3 text, c13040_ValisAadress text, V7 text,
  V8 real not null default 0, V9 real not null default 0);
