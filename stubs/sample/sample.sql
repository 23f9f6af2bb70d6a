-- Sample data for the stand-in SQL Server: two circuits, each with a pending load record. The
-- README's start command replaces @DATA@ (the folder of the sample's -CI and -EI files, ending with
-- a path separator) and @ENGINE@ (the rating engine stand-in) before loading it.
INSERT INTO AS0012 (TBLCDE, FLDCDE, GRPCDE, GRPNME) VALUES ('GLOBAL', 'RATING', 'DATA', '@DATA@');
INSERT INTO AS0012 (TBLCDE, FLDCDE, GRPCDE, GRPNME) VALUES ('GLOBAL', 'RATING', 'RTTR', '@ENGINE@');
INSERT INTO CD1002 (CIRCDE, CIRNME) VALUES ('C01', 'North feeder');
INSERT INTO CD1002 (CIRCDE, CIRNME) VALUES ('C02', 'South feeder');
INSERT INTO CS1030 (CIRCDE, DATTME, MAXTMP, AMBTMP, LODAMP) VALUES ('C01', '2026-12-15 09:00:00', 600, 13.5, 470);
INSERT INTO CS1030 (CIRCDE, DATTME, MAXTMP, AMBTMP, LODAMP) VALUES ('C02', '2026-12-15 09:00:00', 500, 12.5, 300);
INSERT INTO CS1002 (CIRCDE, DATTME, AMBUPT) VALUES ('C01', '2026-12-15 09:00:00', 'Y');
INSERT INTO CS1002 (CIRCDE, DATTME, AMBUPT) VALUES ('C02', '2026-12-15 09:00:00', 'N');
GO
