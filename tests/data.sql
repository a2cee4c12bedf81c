-- The tests' data: replaces whatever the tables hold. The tests sign in to hospital H1.
TRUNCATE stores, procedure_categories, outlets, theatres, theatre_tables, doctors, nurses, users, equipment, room_categories, taxes, procedures,
  procedure_rates, scheme_procedures, icd_codes, surgery_subtypes, surgeries, discount_authorities, cancel_reasons, major_complications, patients,
  theatre_bookings, booking_crew, booking_diagnoses, resource_availability RESTART IDENTITY CASCADE;
INSERT INTO resource_availability VALUES ('Y', 'Y', 'Y', 'Y', 'Y');
INSERT INTO stores VALUES ('S1', 'Main Store'), ('S2', 'Pharmacy'), ('S3', 'Central Store');
INSERT INTO procedure_categories VALUES ('PC1', 'Minor Procedure'), ('PC2', 'Major Procedure'), ('PC3', 'Dressing');
INSERT INTO outlets VALUES ('O1', 'Main Theatre Outlet', 'T'), ('O2', 'Day Care Outlet', 'T');
INSERT INTO theatres VALUES ('TH1', 'Theatre A', 'O1', 'H1'), ('TH2', 'Theatre B', 'O1', 'H1'), ('TH3', 'Theatre C', 'O2', 'H1'),
  ('TH4', 'Theatre D', 'O1', 'H2'), ('TH5', 'Recovery Room', 'O1', 'H1');
INSERT INTO theatre_tables VALUES ('OT1', 'Table A1', 'TH1'), ('OT2', 'Table A2', 'TH1'), ('OT3', 'Table B1', 'TH2'), ('OT4', 'Table C1', 'TH3'),
  ('OT5', 'Table D1', 'TH4'), ('OT6', 'Trolley', 'TH1');
INSERT INTO doctors VALUES ('D1', 'Dr Alan Smith', 'S', 'DP1', 'H1', 'General Surgery'), ('D2', 'Dr Alice Brown', 'S', 'DP2', 'H1', 'Orthopaedics'),
  ('D3', 'Dr Albert Cole', 'A', 'DP3', 'H1', 'Anaesthesia'), ('D4', 'Dr Alma Reyes', 'S', 'DP1', 'H2', 'General Surgery'),
  ('D5', 'Dr Alex Dunn', 'S', 'DP1', 'H1', 'General Surgery'), ('D6', 'Dr Anna Bell', 'A', 'DP3', 'H1', 'Anaesthesia'),
  ('D7', 'Dr Amy Lee', 'A', 'DP1', 'H1', 'Pain Medicine');
INSERT INTO nurses (nr_name) VALUES ('Nancy Drew'), ('Nora Jones'), ('Nina Simone');
INSERT INTO users VALUES ('U1', 'Oscar Staff'), ('U2', 'Olive Staff'), ('U3', 'Admin User'), ('U4', 'Owen Staff');
INSERT INTO equipment VALUES ('E1', 'C-Arm Unit', 'Imaging', 'H1'), ('E2', 'C-Arm Portable', 'Imaging', 'H1'), ('E3', 'C-Arm Laser', 'Laser', 'H1'),
  ('E4', 'C-Arm Spare', 'Imaging', 'H2'), ('E5', 'C-Arm Mobile', 'Imaging', 'H1');
INSERT INTO room_categories VALUES ('RC1', 'General Ward'), ('RC2', 'Private Ward'), ('RC3', 'ICU');
INSERT INTO taxes VALUES ('TX1', 'Service Tax', 5, 6, 'N', 7), ('TX2', 'Value Added Tax', 12, 12, 'Y', 12), ('TX3', 'Cess', 1, 1, 'N', 1);
INSERT INTO procedures VALUES ('P1', 'Knee Arthroscopy', 1.5, 1, '29881', 'N', 'N', 0, 'TX1'), ('P2', 'Knee Replacement', 3, 2, '27447', 'Y', 'Y', 50, 'TX2'),
  ('P3', 'Skin Graft', 1, 0.5, '15100', 'N', 'N', 0, 'TX1'), ('P4', 'Knee Brace Fitting', 0.5, 0.25, NULL, 'N', 'N', 0, 'TX1');
INSERT INTO procedure_rates VALUES ('P1', 'RC1', 1000), ('P1', 'RC2', 1500), ('P2', 'RC1', 5000), ('P2', 'RC2', 8000), ('P3', 'RC2', 700), ('P4', 'RC2', 200);
INSERT INTO scheme_procedures VALUES ('SC1', 'P1', 900, 10, 20, 'Y'), ('SC1', 'P2', 7000, 5, 10, 'N'), ('SC2', 'P4', 150, 0, 0, 'N');
INSERT INTO icd_codes VALUES ('K35', 'Acute appendicitis', '10'), ('K40', 'Inguinal hernia', '10'), ('K41', 'Femoral hernia', '10'), ('S82', 'Fracture of lower leg', '10');
INSERT INTO surgery_subtypes VALUES ('ST1', 'General Surgery'), ('ST2', 'Hand Surgery');
INSERT INTO surgeries VALUES ('SR1', 'Appendectomy', 'MJ', 2, 'EC100', 'ST1', 'Appendix removal'), ('SR2', 'Hernia Repair', 'MJ', 1.5, 'EC200', 'ST1', 'Herniorrhaphy'),
  ('SR3', 'Carpal Tunnel Release', 'MN', 1, NULL, 'ST2', 'CTR removal'), ('SR4', 'Open Cholecystectomy', 'MJ', 3, NULL, NULL, 'Gallbladder removal'),
  ('SR5', 'Dupuytren''s Fasciectomy', 'MN', 1, NULL, 'ST2', 'Dupuytren''s release');
INSERT INTO discount_authorities VALUES ('DA1', 'Medical Director'), ('DA2', 'Finance Director'), ('DA3', 'Head Nurse');
INSERT INTO cancel_reasons VALUES ('R1', 'Patient unfit for surgery', 'T'), ('R2', 'Surgeon unavailable', 'T'), ('R3', 'Patient unfit for dialysis', 'D'),
  ('R4', 'Patient refused', 'T'), ('R5', 'Family''s consent withdrawn', 'T');
INSERT INTO major_complications (maj_desc) VALUES ('Bleeding'), ('Infection'), ('Wound dehiscence');
INSERT INTO patients VALUES ('PT1', 'Mr', 'John Doe', 'M', 45, 2, 3), ('PT2', 'Mrs', 'Jane Roe', 'F', 38, 0, 10), ('PT3', 'Ms', 'Mary Major', 'F', 60, 1, 1);
-- 1 and 2 overlap; 3 ends the range on its last evening; 4 and 5 lie just outside 10-11 March.
INSERT INTO theatre_bookings (th_code, pt_no, sr_code, tbd_date, tbd_enddate, tbc_anaesthesia, tbc_remarks, tbc_approvalstatus) VALUES
  ('TH1', 'PT1', 'SR1', '2026-03-10 09:00', '2026-03-10 11:00', 'General', 'First case', 'P'),
  ('TH1', 'PT2', 'SR2', '2026-03-10 10:00', '2026-03-10 11:30', 'Spinal', 'Second case', 'P'),
  ('TH2', 'PT3', 'SR3', '2026-03-11 20:00', '2026-03-11 21:00', 'Local', 'Late case, Hb < 10 & K > 5', 'N'),
  ('TH1', 'PT3', 'SR1', '2026-03-09 22:00', '2026-03-10 09:30', 'General', 'Night case', 'A'),
  ('TH2', 'PT1', 'SR2', '2026-03-12 00:00', '2026-03-12 01:00', 'General', 'Early case', 'P');
INSERT INTO booking_crew VALUES (1, 'SR', 'CHEIFSURG', 'D1', NULL, NULL, NULL), (1, 'SR', 'ASTSURG01', 'D2', NULL, NULL, NULL),
  (1, 'AN', 'FIRSTANAS', 'D3', NULL, NULL, NULL), (1, 'SN', NULL, NULL, 1, NULL, NULL), (1, 'CN', NULL, NULL, 2, NULL, NULL),
  (1, 'OT', NULL, NULL, NULL, 'U1', NULL), (1, 'EQ', NULL, NULL, NULL, NULL, 'E1'),
  (2, 'SR', 'CHEIFSURG', 'D1', NULL, NULL, NULL), (2, 'AN', 'FIRSTANAS', 'D3', NULL, NULL, NULL), (2, 'SN', NULL, NULL, 1, NULL, NULL),
  (2, 'EQ', NULL, NULL, NULL, NULL, 'E1'), (3, 'SR', 'CHEIFSURG', 'D2', NULL, NULL, NULL), (3, 'CN', NULL, NULL, 3, NULL, NULL);
INSERT INTO booking_diagnoses VALUES (1, 'K35', 'Primary', 'Provisional'), (2, 'K40', 'Primary', 'Final'), (2, 'S82', 'Secondary', NULL);
