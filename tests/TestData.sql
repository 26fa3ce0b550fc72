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
INSERT INTO WEBFORM (webformid, webformcode, formtitle) VALUES (2, 'BOUW', 'Bouwer');
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controllabel, controlorder, controlsql) VALUES
(2, 'lijst', 'HTML LIST REPORT', 'Lijst', 20, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1'),
(2, 'detail', 'HTML DETAIL REPORT', 'Detail', 30, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1'),
(2, 'etiket', 'HTML LABEL REPORT', 'Etiket', 40, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1');
INSERT INTO WEBFORM (webformid, webformcode, formtitle) VALUES (3, 'INFO', 'Informatie');
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controlorder, controlhtml, controlsql) VALUES
(3, 'pagina', 'TEMPLATE REPORT', 10, '<h2>#titel#</h2>', 'SELECT ''Fietsen'' AS titel, ''fiets'' AS trefwoorden, ''Over fietsen'' AS samenvatting UNION ALL SELECT ''Molens'', ''molen'', ''Over molens''');
