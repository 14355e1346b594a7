-- Seed data: this machine's image store (see README), one doctor, images and two patients.
INSERT INTO HospitalSettings VALUES ('http://127.0.0.1:8080/ImageStore', 'ftp://127.0.0.1:2121', 'emrftp', 'emrftp');
INSERT INTO Doctor VALUES ('D1', 'Dr. First', 'ORTHO');
INSERT INTO OperationImage VALUES
  (1, 'Knee, front view', 'Knee.png', 'N', 'ORTHO', NULL, NULL),
  (2, 'Full body, wide', 'Body.png', 'N', 'ORTHO', NULL, NULL),
  (3, 'Eye, side view', 'Eye.png', 'N', 'OPHTH', NULL, NULL),
  (4, 'X-ray of the left hand', 'Hand.png', 'Y', NULL, 'P1', 'Scans');
INSERT INTO PatientFileStore VALUES ('P1', 'ftp://127.0.0.1:2121', 'emrftp', 'emrftp');
