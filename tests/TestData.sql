-- Rows for the tests, on top of the shipped schema.
CREATE TABLE AANMELDING (aanmeldingid INTEGER PRIMARY KEY, naam TEXT, land TEXT);
INSERT INTO AANMELDING (aanmeldingid, naam, land) VALUES (1, 'Jan', 'NL');
INSERT INTO WEBCODELIST (section, searchcode, description) VALUES ('land', 'NL', 'Nederland'), ('land', 'BE', 'Belgie');
INSERT INTO WEBFORM (webformid, webformcode, formtitle) VALUES (1, 'AANM', 'Aanmelding');
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controllabel, controlorder, controlrequired, controlsql) VALUES
(1, 'naam', 'SINGLELINEEDIT', 'Naam', 10, 1, NULL),
(1, 'land', 'LISTBOX', 'Land', 20, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''#sectie#'' ORDER BY 2'),
(1, 'opslaan', 'INSERTCOMMAND', '', 30, 0, 'INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)'),
(1, 'lees', 'SELECTCOMMAND', '', 40, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = #id#');
