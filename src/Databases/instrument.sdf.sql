-- classinstrument settings (lookup, value); classmaintenance and tec add their own tables.
CREATE TABLE config (lookup nvarchar(32), value nvarchar(255));
INSERT INTO config (lookup, value) VALUES ('platformid', 'B&SRFM340-12');
INSERT INTO config (lookup, value) VALUES ('model', 'ADP450');
INSERT INTO config (lookup, value) VALUES ('serialno', 'PA00000');
INSERT INTO config (lookup, value) VALUES ('modlist', 'none');
INSERT INTO config (lookup, value) VALUES ('usepeltier', '1');
INSERT INTO config (lookup, value) VALUES ('maxresol', '2');
INSERT INTO config (lookup, value) VALUES ('wavelength', '589');
INSERT INTO config (lookup, value) VALUES ('wavecorrmethod850', '0');
INSERT INTO config (lookup, value) VALUES ('wavecorrconsttemp', '0');
INSERT INTO config (lookup, value) VALUES ('wavecorrspantemp', '0');
INSERT INTO config (lookup, value) VALUES ('disabledkeypad', '0');
INSERT INTO config (lookup, value) VALUES ('ftdicomserialno', '-');
INSERT INTO config (lookup, value) VALUES ('ftdiprintserialno', '-');
INSERT INTO config (lookup, value) VALUES ('ftdirfmserialno', '-');
INSERT INTO config (lookup, value) VALUES ('special_jaldevan', '0');
INSERT INTO config (lookup, value) VALUES ('peltieraccuracylimit', '0.2');
