-- A few rows to try every job of the page on.
INSERT INTO PATIENT VALUES
    ('P001', 'Anna O''Neill', 'F', '1980-03-15', '0501110001', 'anna@example.com', 'Irish', CURRENT_DATE - 400),
    ('P002', 'Omar Outpatient', 'M', '1975-07-01', '0501110002', 'omar@example.com', 'Omani', CURRENT_DATE - 30),
    ('P003', 'Nina New', 'F', '1990-12-31', '0501110003', 'nina@example.com', 'Indian', CURRENT_DATE - 10),
    ('P004', 'Dan Discharged', 'M', '1960-01-20', '0501110004', 'dan@example.com', 'Danish', CURRENT_DATE - 90);

INSERT INTO SURGEON VALUES ('D01', 'Dr. Grey'), ('D02', 'Dr. Shepherd');
INSERT INTO SURGERY_MASTER VALUES ('S01', 'Appendectomy'), ('S02', 'Cholecystectomy');
INSERT INTO THEATRE_MASTER VALUES ('T1', 'Theatre One'), ('T2', 'Theatre Two');

INSERT INTO IP_ADMISSION VALUES
    ('IP001', 'P001', CURRENT_DATE - 5 + time '10:30', NULL),
    ('IP002', 'P004', CURRENT_DATE - 60 + time '09:00', CURRENT_DATE - 50 + time '12:00');

INSERT INTO OP_VISIT (VSC_SLNO, PT_NO, VSD_DATE, US_CODE, HO_CODE) VALUES ('V0001', 'P002', CURRENT_DATE - 3, 'D02', 'HO1');

INSERT INTO SURGERY_ENTRY (SRD_DATE, PT_NO, IP_NO, VSC_SLNO, SR_CODE, TH_CODE, US_CODE, SRC_CANCEL) VALUES
    (CURRENT_DATE + time '08:00', 'P001', 'IP001', NULL, 'S01', 'T1', 'D01', 'N'),
    (CURRENT_DATE + time '11:00', 'P002', NULL, 'V0001', 'S02', 'T2', 'D02', 'N'),
    (CURRENT_DATE + time '14:00', 'P002', NULL, 'V0001', 'S01', 'T1', 'D02', 'C'),
    (CURRENT_DATE - 2 + time '09:00', 'P001', 'IP001', NULL, 'S02', 'T2', 'D01', 'N');
