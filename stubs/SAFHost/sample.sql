-- A small declaration for the host stand-in: one header for November 2026 with rows in every
-- annex, two persons and two companies, and the options that the export reads.
insert into Options (UserID, Section, Name, Value) values
  (1, 'Wages', 'TSDExportType', 'TSDStandard'),
  (0, 'Owner', 'GRCompany', '1');

insert into GRCompany (ID, RegNo, Name, Country) values
  (1, '10000001', 'Sample Company', 'EE'),
  (2, '20000002', 'Partner Oy', 'FI');
insert into EREmployee (ID, IdentityCode, FirstName, SurName) values
  (1, '38001010001', 'Mari', 'Tamm'),
  (2, '39002020002', 'Jaan', 'Kask');
insert into WRPerson (ID, IDEREmployee, CountryCode, WorkLoad, ResidencePermitCntr) values
  (1, 1, 'EE', 1, null),
  (2, 2, 'FI', 0.5, 'FI');
insert into WRIncome (ID, Code) values (1, '10'), (2, '11'), (3, '21');
insert into WROECD (ID, Code) values (1, '120');

insert into WPTSD_15 (ID, DocDate, c110_Tm, c114_TmEj, c115_Sm, c116_Tk, c117_Kp) values
  (1, '2026-11-30', 500, 12.5, 990, 48, 20);

insert into WPTSDL1_15 (IDWPTSD_15, IDWRPerson, IDWRIncome, c1030_Summa, c1040, c1060_Smvm, c1100_Sm, c1130_Tk, c1140_Ttk, c1160_610, c1170_Tm) values
  (1, 1, 1, 1500, 1, 1500, 495, 24, 12, 654, 169.2),
  (1, 2, 2, 600, 0.5, 600, 198, 9.6, 0, 0, 120);
insert into WPTSDL1B_15 (IDWPTSD_15, IDWRPerson, IDWRIncome, c1330_Summa, c1340_Aasta, c1350_Kuu, c1360_Pohjus, c1410_Sm, c1470_620, c1480_Tm) values
  (1, 1, 1, 100, 2026, 10, '1', 33, 100, 0);
insert into WPTSDL2_15 (IDWPTSD_15, IDWRPerson, IDWROECD, c2040_Summa, c2070_Smvm, c2110_Sm, c2160_TmMaar, c2170_Tm) values
  (1, 2, 1, 800, 800, 264, 22, 176);
insert into WPTSDL2B_15 (IDWPTSD_15, IDWRPerson, IDWROECD, c2330_Summa, c2340_Aasta, c2350_Kuu, c2360_Pohjus, c2410_Sm) values
  (1, 2, 1, 50, 2026, 10, '2', 16.5);

insert into WPTSDL3_15 (ID, IDWPTSD_15, c3000_VKasum, c3020_RiikKood, c3280_Tm, c3900_Kasum) values
  (1, 1, 1000, 'EE', 250, 100);
insert into WPTSDL3_2_15 (IDWPTSDL3_15, IDGRCompany, IDWRIncome, c3040_KoodR, c3070_Kpv, c3120_Tulu, c3140_KinnitusTun) values
  (1, 2, 3, 'FI123', '2026-11-15', 500, '1');
insert into WPTSDL3_3_15 (IDWPTSDL3_15, Type, IDGRCompany, c3x03_Kpv, c3x04) values
  (1, 'A', 2, '2026-11-10', 300),
  (1, 'B', 2, '2026-11-11', 200),
  (1, 'C', 2, '2026-11-12', 100);
insert into WPTSDL4_15 (IDWPTSD_15, c4000_ElKulu, c4170_TmEj) values (1, 50, 12.5);
insert into WPTSDL5_15 (IDWPTSD_15, c5000_Ki, c5010_IKiKuu, c5020_IKiAasta, c5070_ITm) values (1, 200, 11, 2026, 40);
insert into WPTSDL6_15 (ID, IDWPTSD_15, c6000_TVahe, c6150_SumKokku) values (1, 1, 100, 100);
insert into WPTSDL6_140_15 (IDWPTSDL6_15, c6141_Kuu, c6142_Aasta, c6143_Summa) values (1, 11, 2026, 30);
insert into WPTSDL6_200_15 (IDWPTSDL6_15, IDGRCompany, c6230_MSumma) values (1, 2, 70);
insert into WPTSDL7_15 (ID, IDWPTSD_15, c7010_VmMaksust, c7012_VmKeSumma, c7600_Kasum) values (1, 1, 400, 400, 50);
insert into WPTSDL7_100_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7120_Kpv, c7130_VrSumma, c7140_VrTasutudTm) values
  (1, 2, 1, '2026-11-05', 100, 20);
insert into WPTSDL7_200_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7220_Kpv, c7250_Summa, c7212_LaenuSumma, c7213_LaenuKuu, c7214_LaenuAasta) values
  (1, 2, 1, '2026-11-06', 300, 150, 11, 2026);
insert into WRTSD_15 (ID, YearNum, MonthNum) values (1, 2026, 11);
insert into WRTSDL7_400_15 (IDWRTSD_15, IDGRCompany, c7410_AyhSmYleVm, c7430_AyhVrTasutudTm) values (1, 2, 60, 12);
insert into WRTSDL7_500_15 (IDWRTSD_15, IDGRCompany, c7510_AyhSm, c7530_AyhVrTasutudTm) values (1, 2, 80, 16);

insert into WPTaxRetINF1_09 (ID, YearNum, MonthNum) values (1, 2026, 11);
insert into WPTaxRetINF1Row_09 (IDWPTaxRetINF1_09, IDGRCompany, IDWRPerson, c13010_ValisRegkood, V3, c13040_ValisAadress, V7, V8, V9) values
  (1, 2, null, 'FI2000', 'FIN', 'Helsinki', '120', 2000, 500),
  (1, null, 1, null, 'EE', null, '130', 1000, 0);
