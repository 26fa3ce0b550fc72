-- The library's schema for SQLite: the tables and columns that its code names, one WEBCONTROLTYPE row
-- for every control type that it handles, and the WEBDEFAULT row.
CREATE TABLE WEBFORM (webformid INTEGER PRIMARY KEY, webformcode TEXT, formtitle TEXT, formtype TEXT,
  form_title TEXT, form_type TEXT, form_sql TEXT);
CREATE TABLE WEBCONTROLTYPE (type TEXT PRIMARY KEY, controltypetemplate TEXT, controltypeheader TEXT, controltypefooter TEXT);
CREATE TABLE WEBCONTROL (webcontrolid INTEGER PRIMARY KEY, webformid INTEGER, controlname TEXT, controltype TEXT,
  controllabel TEXT, controlorder INTEGER DEFAULT 10, colspan INTEGER DEFAULT 1, controlheight INTEGER DEFAULT 25,
  controlwidth INTEGER DEFAULT 300, controlrequired INTEGER DEFAULT 0, controlsql TEXT, weblevelid INTEGER DEFAULT 1,
  initvalue TEXT, controlhelptext TEXT, languagecode TEXT, linkname TEXT, linkformid INTEGER, controlhtml TEXT,
  controlhtmlheader TEXT, controlhtmlfooter TEXT, controlconnection TEXT);
CREATE TABLE WEBDEFAULT (webdefaultid INTEGER PRIMARY KEY);
CREATE TABLE WEBCODELIST (webcodelistid INTEGER PRIMARY KEY, section TEXT, searchcode TEXT, description TEXT);
CREATE TABLE WEBLEVEL (weblevelid INTEGER PRIMARY KEY, weblevel TEXT);
CREATE TABLE WEBLOGIN (webloginid INTEGER PRIMARY KEY, loginname TEXT, password TEXT, weblevelid INTEGER DEFAULT 1);
CREATE TABLE WEBTEKST (webtekstid INTEGER PRIMARY KEY, naam TEXT, waarde_tekst TEXT, waarde_memo TEXT);
CREATE TABLE WEBMENU (webmenuid INTEGER PRIMARY KEY, menu_name TEXT, menu_caption TEXT, menu_helptext TEXT,
  webformid INTEGER, linkname TEXT, parent_webmenuid INTEGER, menu_order INTEGER, weblevelid INTEGER DEFAULT 1);
CREATE TABLE WEBCONTENT (webcontentid INTEGER PRIMARY KEY, pagetitle TEXT, projectsection TEXT, webpage TEXT);
CREATE TABLE WEBCONDITION (webconditionid INTEGER PRIMARY KEY, webformid INTEGER, webcondition_name TEXT, webcondition_sql TEXT);
CREATE TABLE WEBCOURSE (webcourseid INTEGER PRIMARY KEY, pagetitle TEXT);
CREATE TABLE WEBMAILING (webmailingid INTEGER PRIMARY KEY, email TEXT);
CREATE TABLE WEBMEMBER (webmemberid INTEGER PRIMARY KEY, email TEXT);
-- The modelling repository (setting eap_connection).
CREATE TABLE t_package (package_id INTEGER PRIMARY KEY, name TEXT, parent_id INTEGER DEFAULT 0, tpos INTEGER DEFAULT 0,
  version TEXT, status TEXT);
CREATE VIEW kb_packagestatus AS SELECT package_id, name, parent_id, status FROM t_package;
CREATE TABLE t_object (object_id INTEGER PRIMARY KEY, name TEXT, object_type TEXT, stereotype TEXT, package_id INTEGER,
  version TEXT, status TEXT);
CREATE TABLE t_diagram (diagram_id INTEGER PRIMARY KEY, name TEXT, package_id INTEGER, version TEXT, status TEXT);
CREATE TABLE t_diagramobjects (diagram_id INTEGER, object_id INTEGER);
CREATE TABLE t_connector (connector_id INTEGER PRIMARY KEY, start_object_id INTEGER, end_object_id INTEGER, connector_type TEXT);

INSERT INTO WEBDEFAULT (webdefaultid) VALUES (1);
INSERT INTO WEBCONTROLTYPE (type, controltypetemplate) VALUES
('SINGLELINEEDIT', '<input type="text" name="#controlname#" id="#controlname#" value="#controlvalue#" style="width: #controlwidth#px" title="#controlhelptext#" />'),
('DATESLE', '<input type="date" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('CALENDARSLE', '<input type="date" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('NUMBERSLE', '<input type="number" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('EMAILSLE', '<input type="email" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('TIJDSLE', '<input type="time" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('PASSWORDSLE', '<input type="password" name="#controlname#" id="#controlname#" value="#controlvalue#" title="#controlhelptext#" />'),
('MULTILINEEDIT', '<textarea name="#controlname#" id="#controlname#" style="width: #controlwidth#px; height: #controlheight#px" title="#controlhelptext#">#controlvalue##initialvalue#</textarea>'),
('HTML EDITOR', '<textarea class="htmlarea" name="#controlname#" id="#controlname#" style="width: #controlwidth#px; height: #controlheight#px">#controlvalue##initialvalue#</textarea>'),
('COMBOBOX', '<select name="#controlname#" id="#controlname#" title="#controlhelptext#">#listboxoptions#</select>'),
('LISTBOX', '<select name="#controlname#" id="#controlname#" size="5" title="#controlhelptext#">#listboxoptions#</select>'),
('IMAGECOMBOBOX', '<select name="#controlname#" id="#controlname#"></select>'),
('CHECKBOX', '<input type="checkbox" name="#controlname#" id="#controlname#" value="1" #controlchecked# title="#controlhelptext#" />'),
('CHECKBOXLIST', '<div class="checkboxlist">#checkboxlistoptions#</div>'),
('HORIZONTAL GROUPBOX', '<div class="groupbox">#hgroupboxoptions#</div>'),
('VERTICAL GROUPBOX', '<div class="groupbox">#vgroupboxoptions#</div>'),
('TABLE GROUPBOX', '<div class="groupbox">#vgroupboxoptions#</div>'),
('TABEL GROUPBOX', '<div class="groupbox">#vgroupboxoptions#</div>'),
('DATALABEL', '<span id="#controlname#">#controlvalue#</span>'),
('HTMLLABEL', '<span id="#controlname#">#controlvalue#</span>'),
('DATALIST', '<span id="#controlname#">#controlvalue#</span>'),
('DATAHYPERLINK', '<a href="#controlvalue#">#controltext#</a>'),
('IMAGE', '<img src="#url#" alt="#controltext#" />'),
('WINDOWHYPERLINK', '<a href="#url#" target="_blank" title="#controlhelptext#">#controltext#</a>'),
('YESNOBUTTON', '<input type="button" name="#controlname#" value="#controltext#" />'),
('HYPERBUTTON', '<a class="button" href="#url#">#controltext#</a>'),
('LABEL', '<tr><td colspan="2">#controltext#</td></tr>'),
('HIDDEN', '<tr><td colspan="2"><input type="hidden" name="#controlname#" id="#controlname#" value="#controlvalue#" /></td></tr>'),
('HYPERLINK', '<tr><td colspan="2"><a href="#url#" title="#controlhelptext#">#controltext#</a></td></tr>'),
('BUTTON', '<tr><td colspan="2"><input type="submit" name="#controlname#" value="#controltext#" /></td></tr>'),
('BEGIN CONDITIE', '<div id="#controlname#">'),
('EINDE CONDITIE', '</div>'),
('LIST REPORT', ''), ('DETAIL REPORT', ''), ('LABEL REPORT', ''), ('TEMPLATE REPORT', ''), ('GROUP REPORT', ''),
('DOUBLE GROUP REPORT', ''), ('MAILMERGE REPORT', ''), ('MAILMERGE XMLREPORT', ''), ('RTF REPORT', ''),
('HTML LIST REPORT', ''), ('HTML DETAIL REPORT', ''), ('HTML LABEL REPORT', ''), ('HTML HTML REPORT', ''),
('LISTVIEW', ''), ('BULLETLISTVIEW', ''), ('DETAILVIEW', ''),
('INSERTCOMMAND', ''), ('SELECTCOMMAND', ''), ('SEARCHCOMMAND', ''), ('DELETECOMMAND', ''), ('UPDATECOMMAND', ''),
('EMAILCOMMAND', '');
