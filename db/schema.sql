-- The tables that the surgery-entry patient-select page reads, on PostgreSQL in place of Oracle.

-- Oracle's trunc(date): the date without its time, so that the page's own SQL runs unchanged.
CREATE FUNCTION trunc(timestamp) RETURNS date LANGUAGE sql IMMUTABLE AS 'SELECT $1::date';

CREATE TABLE PATIENT (
    PT_NO varchar(20) PRIMARY KEY,
    PTC_PTNAME varchar(100) NOT NULL,
    PTC_GENDER char(1),
    PTD_DOB date,
    PTC_MOBILE varchar(25),
    PTC_EMAIL varchar(70),
    PTC_NATIONALITY varchar(40),
    PTD_DATE date NOT NULL DEFAULT CURRENT_DATE -- registration date
);

CREATE TABLE SURGEON (US_CODE varchar(20) PRIMARY KEY, USC_NAME varchar(100) NOT NULL);
CREATE TABLE SURGERY_MASTER (SR_CODE varchar(20) PRIMARY KEY, SRC_DESC varchar(100) NOT NULL);
CREATE TABLE THEATRE_MASTER (TH_CODE varchar(20) PRIMARY KEY, THC_DESC varchar(100) NOT NULL);

CREATE TABLE IP_ADMISSION (
    IP_NO varchar(20) PRIMARY KEY,
    PT_NO varchar(20) NOT NULL REFERENCES PATIENT,
    IPD_DATE timestamp NOT NULL,
    IPD_DISCHARGE timestamp
);

CREATE SEQUENCE OP_VISIT_SEQ;
CREATE TABLE OP_VISIT (
    VSC_SLNO varchar(20) PRIMARY KEY DEFAULT 'V' || nextval('OP_VISIT_SEQ'),
    PT_NO varchar(20) NOT NULL REFERENCES PATIENT,
    VSD_DATE date NOT NULL,
    US_CODE varchar(20) REFERENCES SURGEON,
    HO_CODE varchar(20) NOT NULL
);

CREATE TABLE SURGERY_ENTRY (
    SR_SLNO serial PRIMARY KEY,
    SRD_DATE timestamp NOT NULL,
    PT_NO varchar(20) NOT NULL REFERENCES PATIENT,
    IP_NO varchar(20) REFERENCES IP_ADMISSION,
    VSC_SLNO varchar(20) REFERENCES OP_VISIT,
    SR_CODE varchar(20) NOT NULL REFERENCES SURGERY_MASTER,
    TH_CODE varchar(20) NOT NULL REFERENCES THEATRE_MASTER,
    US_CODE varchar(20) NOT NULL REFERENCES SURGEON,
    SRC_CANCEL char(1) NOT NULL DEFAULT 'N' -- 'C' when cancelled
);
