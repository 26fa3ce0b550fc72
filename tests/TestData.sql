-- Rows for the tests, on top of the shipped schema.
CREATE TABLE AANMELDING (aanmeldingid INTEGER PRIMARY KEY, naam TEXT, land TEXT);
INSERT INTO AANMELDING (aanmeldingid, naam, land) VALUES (1, 'Jan', 'NL');
INSERT INTO WEBCODELIST (section, searchcode, description) VALUES ('land', 'NL', 'Nederland'), ('land', 'BE', 'Belgie'),
('entity_type', 'business actor', 'Business actor');
INSERT INTO WEBLEVEL (weblevelid, weblevel) VALUES (1, 'Bezoeker'), (3, 'Redacteur');
INSERT INTO WEBLOGIN (loginname, password, weblevelid) VALUES ('piet', 'geheim', 3);
INSERT INTO WEBTEKST (naam, waarde_tekst, waarde_memo) VALUES ('welkom', 'Welkom', 'Lange tekst');
INSERT INTO WEBMENU (webmenuid, menu_name, menu_caption, menu_helptext, webformid, linkname, menu_order) VALUES
(1, 'hoofd', 'Home', NULL, NULL, 'default.aspx', 1), (2, 'hoofd', 'Aanmelden', 'Meld je aan', 1, NULL, 2);
INSERT INTO WEBCONTENT (pagetitle, projectsection, webpage) VALUES ('Fietsen', 'Package', 'fiets'), ('Molens', 'Package', 'molen'),
('Dijken', 'Diagram', 'dijk');
INSERT INTO WEBCONDITION (webformid, webcondition_name, webcondition_sql) VALUES (1, 'Naam verplicht', 'SELECT 1');
INSERT INTO WEBCOURSE (pagetitle) VALUES ('Cursus VB');
INSERT INTO WEBMAILING (email) VALUES ('lijst@localhost');
INSERT INTO WEBMEMBER (email) VALUES ('lid@localhost');
INSERT INTO t_package (package_id, name, parent_id, tpos, version, status) VALUES (1, 'Model', 0, 1, '1.0', 'Approved'),
(2, 'Processen', 1, 1, '1.0', 'Draft');
INSERT INTO t_object (object_id, name, object_type, stereotype, package_id, version, status) VALUES
(10, 'Klant', 'Class', 'business actor', 2, '1.0', 'Approved'), (11, 'Order', 'Class', 'business object', 2, '1.0', 'Approved');
INSERT INTO t_diagram (diagram_id, name, package_id, version, status) VALUES (20, 'Overzicht', 2, '1.0', 'Approved');
INSERT INTO t_diagramobjects (diagram_id, object_id) VALUES (20, 10);
INSERT INTO t_connector (start_object_id, end_object_id, connector_type) VALUES (10, 11, 'Association');
INSERT INTO WEBFORM (webformid, webformcode, formtitle, form_title, form_type, form_sql) VALUES (1, 'AANM', 'Aanmelding', NULL, NULL, NULL),
(2, 'BOUW', 'Bouwer', NULL, NULL, NULL), (3, 'INFO', 'Informatie', NULL, NULL, NULL), (4, 'OVER', 'Overzicht', NULL, NULL, NULL),
(5, 'CONT', 'Contact', NULL, NULL, NULL), (7, 'BRIEF', 'Brief', NULL, NULL, NULL),
(8, 'BER', 'Berekening', 'Bereken', 'Source code', 'UPDATE AANMELDING SET land = ''BE''');
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controllabel, controlorder, controlrequired, controlsql, initvalue, linkformid, linkname, controlhtml) VALUES
(1, 'naam', 'SINGLELINEEDIT', 'Naam', 10, 1, NULL, NULL, NULL, NULL, NULL),
(1, 'land', 'LISTBOX', 'Land', 20, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''#sectie#'' ORDER BY 2', 'SELECT searchcode FROM WEBCODELIST WHERE description = ''Belgie''', NULL, NULL, NULL),
(1, 'geboren', 'CALENDARSLE', 'Geboren', 25, 0, NULL, NULL, NULL, NULL, NULL),
(1, 'opslaan', 'INSERTCOMMAND', NULL, 30, 0, 'INSERT INTO AANMELDING (naam, land) VALUES (#naam#, #land#)', NULL, NULL, NULL, NULL),
(1, 'lees', 'SELECTCOMMAND', NULL, 40, 0, 'SELECT naam, land, ''2017-12-31 10:00:00'' AS geboren FROM AANMELDING WHERE aanmeldingid = #id#', NULL, NULL, NULL, NULL),
(1, 'mail', 'EMAILCOMMAND', 'Beste @@naam@@, welkom.', 50, 0, 'SELECT naam || ''@localhost'' AS email, naam FROM AANMELDING WHERE aanmeldingid = #id#', NULL, NULL, NULL, NULL),
(2, 'naam', 'SINGLELINEEDIT', 'Naam', 10, 1, NULL, 'SELECT ''Piet''', NULL, NULL, NULL),
(2, 'datum', 'DATESLE', 'Datum', 11, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'bedrag', 'NUMBERSLE', 'Bedrag', 12, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'email', 'EMAILSLE', 'E-mail', 13, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'tijd', 'TIJDSLE', 'Tijd', 14, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'dag', 'CALENDARSLE', 'Dag', 15, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'geheim', 'PASSWORDSLE', 'Wachtwoord', 16, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'akkoord', 'CHECKBOX', 'Akkoord', 20, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'talen', 'CHECKBOXLIST', 'Talen', 21, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(2, 'verborgen', 'HIDDEN', NULL, 22, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'opmerking', 'MULTILINEEDIT', 'Opmerking', 23, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'tekst', 'HTML EDITOR', 'Tekst', 24, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'land', 'COMBOBOX', 'Land', 30, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(2, 'plaatje', 'IMAGECOMBOBOX', 'Plaatje', 31, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'keuze', 'HORIZONTAL GROUPBOX', 'Keuze', 32, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(2, 'staand', 'VERTICAL GROUPBOX', 'Staand', 33, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(2, 'tabel', 'TABLE GROUPBOX', 'Tabel', 34, 0, 'SELECT aanmeldingid, naam FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(2, 'uitleg', 'LABEL', 'Vul alles in', 40, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'toon', 'DATALABEL', 'Toon', 41, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'rij', 'DATALIST', 'Rij', 42, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'opmaak', 'HTMLLABEL', 'Opmaak', 43, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'bestand', 'DATAHYPERLINK', 'Bestand', 44, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'naar', 'HYPERLINK', 'Aanmelden', 50, 0, NULL, NULL, 1, NULL, NULL),
(2, 'web', 'WINDOWHYPERLINK', 'Web', 51, 0, NULL, NULL, NULL, 'http://localhost/', NULL),
(2, 'logo', 'IMAGE', 'Logo', 52, 0, NULL, NULL, NULL, 'logo.png', NULL),
(2, 'knop', 'BUTTON', 'Knop', 53, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'blok', 'BEGIN CONDITIE', NULL, 60, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'blokeinde', 'EINDE CONDITIE', NULL, 61, 0, NULL, NULL, NULL, NULL, NULL),
(2, 'lijst', 'HTML LIST REPORT', 'Lijst', 70, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(2, 'detail', 'HTML DETAIL REPORT', 'Detail', 71, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(2, 'etiket', 'HTML LABEL REPORT', 'Etiket', 72, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(2, 'sjabloon', 'HTML HTML REPORT', 'Sjabloon', 73, 0, 'SELECT naam FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, '<em>#naam#</em>'),
(3, 'pagina', 'TEMPLATE REPORT', NULL, 10, 0, 'SELECT ''Fietsen'' AS titel, ''fiets'' AS trefwoorden, ''Over fietsen'' AS samenvatting, ''Fietsen'' AS pagetitle UNION ALL SELECT ''Molens'', ''molen'', ''Over molens'', ''''', NULL, NULL, NULL, '<h2>#titel#</h2>'),
(4, 'akkoord', 'CHECKBOX', 'Akkoord', 10, 0, NULL, NULL, NULL, NULL, NULL),
(4, 'talen', 'CHECKBOXLIST', 'Talen', 11, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(4, 'keuze', 'HORIZONTAL GROUPBOX', 'Keuze', 12, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(4, 'staand', 'VERTICAL GROUPBOX', 'Staand', 13, 0, 'SELECT searchcode, description FROM WEBCODELIST WHERE section = ''land''', NULL, NULL, NULL, NULL),
(4, 'naar', 'HYPERLINK', 'Aanmelden', 14, 0, NULL, NULL, 1, NULL, NULL),
(4, 'web', 'WINDOWHYPERLINK', 'Web #naam#', 15, 0, NULL, NULL, NULL, 'http://localhost/#naam#', NULL),
(4, 'tabel', 'LISTVIEW', 'Tabel', 20, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(4, 'punten', 'BULLETLISTVIEW', 'Punten', 21, 0, 'SELECT land, naam FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(4, 'kaart', 'DETAILVIEW', 'Kaart', 22, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(4, 'lijst', 'LIST REPORT', 'Lijst', 30, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(4, 'detail', 'DETAIL REPORT', 'Detail', 31, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(4, 'etiket', 'LABEL REPORT', 'Etiket', 32, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(5, 'mail', 'EMAILCOMMAND', '<subcommand>Naam: @@naam@@</subcommand><subcommand><condition>@@land@@ == BE</condition>uit Belgie</subcommand>', 10, 0, NULL, NULL, NULL, NULL, NULL),
(7, 'lijst', 'HTML LIST REPORT', 'Lijst', 10, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL),
(7, 'etiket', 'HTML LABEL REPORT', 'Etiket', 20, 0, 'SELECT naam, land FROM AANMELDING WHERE aanmeldingid = 1', NULL, NULL, NULL, NULL);
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controllabel, controlorder, weblevelid) VALUES (1, 'beheer', 'SINGLELINEEDIT', 'Beheer', 60, 5);
UPDATE WEBCONTROL SET controlhtml = '<li>#naam#</li>', controlhtmlheader = '<h4>#land#</h4><ul>', controlhtmlfooter = '</ul>' WHERE controlname = 'punten';
