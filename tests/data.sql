-- Made-up example data: one hospital, a cash bill (DM_SLNO 1) and a credit bill (DM_SLNO 2).
INSERT INTO HOSPITAL VALUES ('H01', 'City Care Hospital', '12 Lake Road, Kochi 682001', '0484 2400100', '32AAACC1234F1Z5', 2, 'Y');
INSERT INTO CURRENCY VALUES ('Rupees', 'Paise');
INSERT INTO USERS VALUES ('U01', 'Portal User'), ('U02', 'Anita Billing');
INSERT INTO USERMENU VALUES ('H01', 'U01', 'IP_DISCHARGE_BILL');
INSERT INTO PORTALSETTINGS VALUES ('H01', 'U01');
INSERT INTO IPPARAM VALUES ('H01', 'PH', 0, 0);
INSERT INTO TAX VALUES ('T5', 5), ('T12', 12);
INSERT INTO PATIENT VALUES ('P001', 'Mr.', 'john mathew', '45Y', 'M', '14 Hill View', '', 'Kakkanad', 'Kochi', '9847000001', 'ABCPM1234K'),
  ('P002', 'Mrs.', 'mary thomas', '38Y', 'F', '7 Beach Road', 'Fort', '', 'Kochi', '9847000002', '');
INSERT INTO CUSTOMER VALUES ('CU01', 'global traders ltd', '22 Market Street', 'Ernakulam', '32AAGCG5678H1Z2'),
  ('CU02', 'mediassist insurance tpa', '5 MG Road', 'Kochi', '32AAMCM9012J1Z8');
INSERT INTO SCHEME VALUES ('GEN', 'general', NULL, NULL), ('CORP', 'corporate scheme', 'Corporate', 'Medical Director');
INSERT INTO COUNTER VALUES ('C1', 'Main Counter');
INSERT INTO ADMISSION VALUES ('IP001', 'P001', '2024-03-01 09:15:00', '2024-03-03 11:00:00', 'General', 'General Medicine', 'ravi kumar', 'semi private', 'north wing', 'B-12'),
  ('IP002', 'P002', '2024-04-09 18:40:00', '2024-04-12 10:20:00', 'Corporate', 'Orthopaedics', 'susan george', 'private', 'south wing', 'S-04');
INSERT INTO INSURANCE VALUES ('IP002', 'H01', 'star health', 'Family Floater', 'MediAssist TPA', 'POL-7788');
INSERT INTO DISCHARGE (DM_SLNO, IP_NO, DM_NO, DMD_DATE, DMC_CACR, CU_CODE, Sc_Code, USC_CODE, CN_CODE, DMC_INSCLAIM, dmc_desc, Dmn_Advancecr, Dmn_Advancech,
  Dmn_Ptpayable, Dmn_Credit, Salestaxch, DMN_TAXSPLIT1CH, DMN_TAXSPLIT2CH, DMC_MULTICREDITDISBILL, DMC_SENDFORAPPROVAL) VALUES
  (1, 'IP001', 'DB001', '2024-03-03 11:00:00', 'Cash', NULL, 'GEN', 'U02', 'C1', NULL, NULL, 0, 2000, 6127, 0, 427, 213.5, 213.5, 'N', 'N'),
  (2, 'IP002', 'DB002', '2024-04-12 10:20:00', 'Credit', 'CU01', 'CORP', 'U02', 'C1', 'CLM-5566', 'claim under corporate tie-up', 2000, 0, 3000, 3500, 0, 0, 0, 'A', 'N');
INSERT INTO BILLHEAD VALUES ('H01', 'Room Charges', 'N'), ('H02', 'Doctor Fees', 'N'), ('H03', 'Registration Charges', 'Y'), ('H04', 'Bystander Charges', 'N');
INSERT INTO DISCHARGELINE (DM_SLNO, DSD_DATE, Pc_Code, hd_CODE, DSC_DESC, DSN_QTY, DSN_RATE, Gross, Dsn_Discount, Net, Adv, Tx_Code, Cgst, Sgst, DSC_TOPUP, DSC_BYSTANDER) VALUES
  (1, '2024-03-01 10:00:00', 'RM', 'H01', 'Room Rent Day 1', 1, 3000, 3000, 0, 3000, 0, 'T5', 75, 75, 'N', 'N'),
  (1, '2024-03-02 10:00:00', 'RM', 'H01', 'Room Rent Day 2', 1, 2000, 2000, 200, 1800, 0, 'T5', 45, 45, 'N', 'N'),
  (1, '2024-03-02 14:00:00', 'AM', NULL, 'Ambulance Service', 1, 500, 500, 0, 500, 0, 'T12', 30, 30, 'Y', 'N'),
  (1, '2024-03-02 18:00:00', 'PH', NULL, 'Pharmacy', 1, 2400, 2400, 100, 2300, 0, 'T5', 57.5, 57.5, 'N', 'N'),
  (1, '2024-03-01 09:20:00', 'RG', 'H03', 'Registration Fee', 1, 100, 100, 0, 100, 0, 'T12', 6, 6, 'N', 'N'),
  (1, '2024-03-02 20:00:00', 'BY', 'H04', 'Bystander Rent', 2, 200, 400, 0, 400, 0, 'T12', 24, 24, 'N', 'Y'),
  (2, '2024-04-10 09:00:00', 'DR', 'H02', 'Consultation Ortho', 1, 1500, 1500, 0, 1500, 0, NULL, 0, 0, 'N', 'N'),
  (2, '2024-04-11 12:00:00', 'PH', NULL, 'Pharmacy', 1, 3000, 3000, 0, 3000, 0, NULL, 0, 0, 'N', 'N'),
  (2, '2024-04-11 10:00:00', 'RM', 'H01', 'Private Room 2 Days', 2, 2000, 4000, 0, 4000, 2000, NULL, 0, 0, 'N', 'N');
INSERT INTO PHARMACYSALE VALUES
  ('IP001', 'Tablets', 'Main Store', 'Paracetamol 500', 'Analgesic', 'Tablet', 'Acme Pharma', 800, 0, 800, 50, 40, 2.5),
  ('IP001', 'Injections', 'Ward Store', 'Ceftriaxone 1g', 'Antibiotic', 'Injection', 'Zen Labs', 1200, 100, 1100, 0, 55, 0),
  ('IP001', 'Tablets', 'Main Store', 'Pantoprazole 40', 'Antacid', 'Tablet', 'Acme Pharma', 400, 0, 400, 0, 20, 0),
  ('IP002', 'Tablets', 'Main Store', 'Diclofenac 50', 'Analgesic', 'Tablet', 'Acme Pharma', 3000, 0, 3000, 400, 0, 0);
INSERT INTO CREDITBILL VALUES ('IP002', 'PB', 'PB-101', '2024-04-10 08:00:00', 1800, 1800), ('IP002', 'PB', 'PB-102', '2024-04-11 08:00:00', 1200, 1200),
  ('IP002', 'DB', 'DB-201', '2024-04-11 13:00:00', 600, 600);
INSERT INTO CUSTOMERALLOCATION VALUES (2, 'IP002', 'CU02');
INSERT INTO RECEIPT VALUES (1, 5827, 300);
INSERT INTO RECEIPTDISCOUNT VALUES (1, 'senior citizen', 200), (1, 'staff referral', 100);
