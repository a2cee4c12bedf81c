-- The tables that the theatre page's domain classes read. Loading it again keeps what is there.
CREATE TABLE IF NOT EXISTS stores (st_code VARCHAR(10) PRIMARY KEY, psc_desc VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS procedure_categories (pc_code VARCHAR(10) PRIMARY KEY, pcc_desc VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS outlets (ou_code VARCHAR(10) PRIMARY KEY, ouc_desc VARCHAR(100) NOT NULL, ouc_type CHAR(1) NOT NULL);
CREATE TABLE IF NOT EXISTS theatres (th_code VARCHAR(10) PRIMARY KEY, thc_desc VARCHAR(100) NOT NULL, ou_code VARCHAR(10) NOT NULL, mh_code VARCHAR(10) NOT NULL);
CREATE TABLE IF NOT EXISTS theatre_tables (ot_code VARCHAR(10) PRIMARY KEY, otc_desc VARCHAR(100) NOT NULL, th_code VARCHAR(10) NOT NULL REFERENCES theatres);
-- doc_type: S surgeon, A anaesthetist; dp_code: the department.
CREATE TABLE IF NOT EXISTS doctors (do_code VARCHAR(10) PRIMARY KEY, doc_name VARCHAR(100) NOT NULL, doc_type CHAR(1) NOT NULL,
  dp_code VARCHAR(10), mh_code VARCHAR(10) NOT NULL, speciality VARCHAR(100) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS nurses (nr_slno SERIAL PRIMARY KEY, nr_name VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS users (us_code VARCHAR(10) PRIMARY KEY, usc_name VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS equipment (eq_code VARCHAR(10) PRIMARY KEY, eq_name VARCHAR(100) NOT NULL, eq_type VARCHAR(50) NOT NULL, mh_code VARCHAR(10) NOT NULL);
CREATE TABLE IF NOT EXISTS room_categories (rc_code VARCHAR(10) PRIMARY KEY, rcc_desc VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS taxes (tx_code VARCHAR(10) PRIMARY KEY, txc_desc VARCHAR(100) NOT NULL, txn_purper NUMERIC(6,2) NOT NULL DEFAULT 0,
  txn_mrpper NUMERIC(6,2) NOT NULL DEFAULT 0, txc_freeqtytax CHAR(1) NOT NULL DEFAULT 'N', txn_salper NUMERIC(6,2) NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS procedures (pd_code VARCHAR(10) PRIMARY KEY, pdc_desc VARCHAR(200) NOT NULL, pdc_hour NUMERIC(5,2), pdc_minhour NUMERIC(5,2),
  cpt_code VARCHAR(20), equipment CHAR(1) NOT NULL DEFAULT 'N', rateedit CHAR(1) NOT NULL DEFAULT 'N', srn_taxsplitper NUMERIC(6,2) NOT NULL DEFAULT 0,
  tx_code VARCHAR(10) REFERENCES taxes);
-- A procedure's charge in each room category.
CREATE TABLE IF NOT EXISTS procedure_rates (pd_code VARCHAR(10) REFERENCES procedures, rc_code VARCHAR(10) REFERENCES room_categories,
  rate NUMERIC(12,2) NOT NULL, PRIMARY KEY (pd_code, rc_code));
-- The procedures that an insurance scheme covers, at its own rate.
CREATE TABLE IF NOT EXISTS scheme_procedures (sc_code VARCHAR(10), pd_code VARCHAR(10) REFERENCES procedures, rate NUMERIC(12,2) NOT NULL,
  discper NUMERIC(6,2) NOT NULL DEFAULT 0, copayper NUMERIC(6,2) NOT NULL DEFAULT 0, approvalreq CHAR(1) NOT NULL DEFAULT 'N', PRIMARY KEY (sc_code, pd_code));
CREATE TABLE IF NOT EXISTS icd_codes (ic_code VARCHAR(10) PRIMARY KEY, icc_desc VARCHAR(200) NOT NULL, icc_version VARCHAR(10));
CREATE TABLE IF NOT EXISTS surgery_subtypes (st_code VARCHAR(10) PRIMARY KEY, stc_desc VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS surgeries (sr_code VARCHAR(10) PRIMARY KEY, src_desc VARCHAR(200) NOT NULL, src_type VARCHAR(10) NOT NULL, srn_hours NUMERIC(5,2),
  src_eclaimcode VARCHAR(20), st_code VARCHAR(10) REFERENCES surgery_subtypes, src_alias VARCHAR(100) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS discount_authorities (da_code VARCHAR(10) PRIMARY KEY, dac_desc VARCHAR(100) NOT NULL);
CREATE TABLE IF NOT EXISTS cancel_reasons (rs_code VARCHAR(10) PRIMARY KEY, rsc_desc VARCHAR(200) NOT NULL, rsc_type CHAR(1) NOT NULL);
CREATE TABLE IF NOT EXISTS major_complications (maj_slno SERIAL PRIMARY KEY, maj_desc VARCHAR(200) NOT NULL);
CREATE TABLE IF NOT EXISTS patients (pt_no VARCHAR(20) PRIMARY KEY, ptc_title VARCHAR(10), ptc_ptname VARCHAR(100) NOT NULL, ptc_sex CHAR(1),
  ptn_yearage INTEGER, ptn_monthage INTEGER, ptn_dayage INTEGER);
-- tbc_approvalstatus: P waiting for approval.
CREATE TABLE IF NOT EXISTS theatre_bookings (tb_slno SERIAL PRIMARY KEY, th_code VARCHAR(10) NOT NULL REFERENCES theatres, pt_no VARCHAR(20) NOT NULL REFERENCES patients,
  sr_code VARCHAR(10) REFERENCES surgeries, tbd_date TIMESTAMP NOT NULL, tbd_enddate TIMESTAMP NOT NULL, tbc_anaesthesia VARCHAR(50),
  tbc_remarks VARCHAR(200), tbc_approvalstatus CHAR(1) NOT NULL DEFAULT 'N');
-- tbc_type: SR surgeon, AN anaesthetist, SN scrub nurse, CN circulating nurse, OT other staff, EQ equipment; tbc_role: the surgeon's or anaesthetist's role.
CREATE TABLE IF NOT EXISTS booking_crew (tb_slno INTEGER NOT NULL REFERENCES theatre_bookings, tbc_type CHAR(2) NOT NULL, tbc_role VARCHAR(10),
  do_code VARCHAR(10) REFERENCES doctors, nr_slno INTEGER REFERENCES nurses, us_code VARCHAR(10) REFERENCES users, eq_code VARCHAR(10) REFERENCES equipment);
CREATE TABLE IF NOT EXISTS booking_diagnoses (tb_slno INTEGER NOT NULL REFERENCES theatre_bookings, ic_code VARCHAR(10) NOT NULL REFERENCES icd_codes,
  diaglevel VARCHAR(20), diagtype VARCHAR(20));
-- The availability switches, Y or N: one row.
CREATE TABLE IF NOT EXISTS resource_availability (surgeonavail CHAR(1) NOT NULL, anaesavail CHAR(1) NOT NULL, scrubnurseavail CHAR(1) NOT NULL,
  cirnurseavail CHAR(1) NOT NULL, equipavail CHAR(1) NOT NULL);
INSERT INTO resource_availability SELECT 'Y', 'Y', 'Y', 'Y', 'Y' WHERE NOT EXISTS (SELECT 1 FROM resource_availability);
