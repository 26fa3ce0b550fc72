-- The example site's sample form: a text box, a list box from WEBCODELIST and an insert into WEBCODELIST.
INSERT INTO WEBCODELIST (section, searchcode, description) VALUES
('land', 'NL', 'Nederland'), ('land', 'BE', 'Belgie'), ('taal', 'NL', 'Nederlands'), ('taal', 'EN', 'Engels');
INSERT INTO WEBFORM (webformid, webformcode, formtitle) VALUES (1, 'CODE', 'Nieuwe code');
INSERT INTO WEBCONTROL (webformid, controlname, controltype, controllabel, controlorder, controlrequired, controlsql) VALUES
(1, 'description', 'SINGLELINEEDIT', 'Omschrijving', 10, 1, NULL),
(1, 'section', 'LISTBOX', 'Lijst', 20, 1, 'SELECT DISTINCT section, section FROM WEBCODELIST ORDER BY 1'),
(1, 'opslaan', 'BUTTON', 'Opslaan', 30, 0, NULL),
(1, 'nieuw', 'INSERTCOMMAND', NULL, 40, 0, 'INSERT INTO WEBCODELIST (section, searchcode, description) VALUES (#section#, #description#, #description#)');
