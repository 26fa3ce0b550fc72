Imports System.Text
Imports FenteRio.FenteRio
Imports System.Configuration
Namespace FenteRio
''' <summary>
''' Builds the HTML for a web form from control definition rows. MakeControls drives the work, and
''' every other member renders part of one control. Each helper reads the definition through the
''' shared objPC field, so they only work while MakeControls is looping.
''' </summary>
Public Class HTMLControlBuilder
    ''' <summary>
    ''' Holds the control definition row being rendered. MakeControls sets it for each row before
    ''' calling CreateSingleControl. MakeLabel, SetControlValue, MakeDefaultValue, MakeHelpTekst and
    ''' MakeHtmlReport all read it implicitly, so they must not run before the first row has been
    ''' read.
    ''' </summary>
    Private objPC As SolverelParameterContainer
    ''' <summary>
    ''' Holds the data row that supplies current field values by control name. It is only read when
    ''' blnHasRow is True.
    ''' </summary>
    Private objFormPC As SolverelParameterContainer

    ''' <summary>
    ''' Upper-cased in the constructor, so the later comparisons with "ENTRY FORM", "DIALOG FORM"
    ''' and "FREE FORM" do not depend on the caller's casing.
    ''' </summary>
    Private strFormType As String
    Private strFormId As String
    Private objDB As SOLVERELDatabase
    ''' <summary>
    ''' Kept so that the lookup helpers can each open their own SOLVERELDatabase, separate from the
    ''' one MakeControls keeps open during its loop.
    ''' </summary>
    Private strConnection As String
    ''' <summary>
    ''' Chooses where values come from. When True they come from objFormPC; when False each control
    ''' computes its default through its initvalue query.
    ''' </summary>
    Private blnHasRow As Boolean

    ''' <summary>
    ''' Only stores settings and creates the database object; no connection is opened here. strForm
    ''' must not be Nothing, because ToUpper is called on it.
    ''' </summary>
    Public Sub New(ByVal strId As String, ByVal strForm As String)

        strFormId = strId
        strConnection = ConfigurationManager.AppSettings.Item("connectionstring")
        objDB = New SOLVERELDatabase(strConnection)
        strFormType = strForm.ToUpper
        blnHasRow = False
    End Sub

    ''' <summary>
    ''' Call this before MakeControls to show an existing record. Without it, every control falls
    ''' back to its default value query.
    ''' </summary>
    Public Sub SetFormRowParameters(ByVal objP As SolverelParameterContainer)
        objFormPC = objP
        blnHasRow = True
    End Sub

    ''' <summary>
    ''' Reads the control rows for strFormId, renders each distinct ControlName once, and wraps the
    ''' result in a detailtable. Form-type buttons and a startup script are appended at the end. The
    ''' main connection is opened here and closed before the method returns.
    ''' </summary>
    Public Function MakeControls() As String
        Dim strSql As String

        Dim sb As StringBuilder = New System.Text.StringBuilder
        Dim sup As SOLVERELSupplier

        Dim strCurrentControls As String
        Dim strControlname As String
        Dim blnFirst As Boolean

        strSql = ConfigurationManager.AppSettings.Item("sql_makecontrols")
        ' Single quotes in the form id are doubled so it stays inside an SQL string literal, for
        ' example O'Neil becomes O''Neil. The substitution happens before ProcessSQL runs.
        strSql = strSql.Replace("#webformid#", Replace(strFormId, "'", "''"))
        strSql = SOLVERELHelperClass.ProcessSQL(strSql)
        objDB.OpenConnection()
        sup = objDB.ExecuteSupply(strSql, True)
        sb.Append("<table class=""detailtable"" >" & vbCrLf)
        strCurrentControls = ""
        blnFirst = True
        ' objPC must be assigned before CreateSingleControl runs, because every rendering helper
        ' reads the current definition from that field.
        While sup.Read
            objPC = sup.GetCurrentRow()
            strControlname = objPC.GetItemValue("ControlName")
            ' Names already rendered are kept space-delimited, for example " naam  adres ".
            ' Searching with spaces around the name means "naam" is not matched inside
            ' "achternaam", and a second row with the same ControlName is skipped.
            If InStr(strCurrentControls, " " & strControlname & " ") <= 0 Then
                sb.Append(CreateSingleControl(objPC.GetItemValue("ControlType"), blnFirst))
                strCurrentControls &= " " & strControlname & " "
                ' Cleared only after a control has actually been rendered. The FREE FORM layout
                ' uses it so that no "</tr>" is written before the first row.
                blnFirst = False
            End If
        End While
        ' Closes the row that the FREE FORM layout leaves open after the last control, since
        ' CreateSingleControl only closes a row when the next one starts.
        sb.Append("</tr>")
        ' Only entry and dialog forms get a submit button, labelled from the mldOpslaan or
        ' mldKiezen setting. Both buttons call validateForm(), which the hosting page must define.
        If strFormType = "ENTRY FORM" Then
            sb.Append("<tr><td colspan=""2"" ><div align=""center""  ><input type=""button"" id=""Opslaan"" name=""Opslaan"" value=" & SOLVERELHelperClass.ProcessLanguage(ConfigurationManager.AppSettings.Item("mldOpslaan")) & " onclick=""javascript:validateForm();""></DIV></td></tr>" & vbCrLf)
        End If
        If strFormType = "DIALOG FORM" Then
            sb.Append("<tr><td colspan=""2"" ><div align=""center"" ><input type=""button"" id=""Opslaan"" name=""Opslaan"" value=" & SOLVERELHelperClass.ProcessLanguage(ConfigurationManager.AppSettings.Item("mldKiezen")) & " onClick=""javascript:validateForm();""></DIV></td></tr>" & vbCrLf)
        End If

        sb.Append("</table>" & vbCrLf)
        ' The script runs once after the table markup, so controleerControls and sizeAllTextareas
        ' see every rendered field. Both functions must exist on the page.
        sb.Append("<script language=""javascript"">" & vbCrLf)
        sb.Append("controleerControls();" & vbCrLf)
        sb.Append("sizeAllTextareas();" & vbCrLf)
        sb.Append("</script>" & vbCrLf)

        objDB.CloseConnection()
        ' The removal below is an exact string match, so only empty rows with precisely that
        ' markup are dropped.
        MakeControls = sb.ToString
        'verwijder lege rows
        MakeControls = MakeControls.Replace("<tr><td>&nbsp;</td><td colspan=""1"" ></tr>", "")

    End Function
    ''' <summary>
    ''' Builds the quarter-width label cell from ControlLabel, turning CRLF into &lt;br&gt;. An
    ''' asterisk is appended only when ControlRequired is exactly "1".
    ''' </summary>
    Private Function MakeLabel() As String
        Dim sb As StringBuilder

        sb = New System.Text.StringBuilder
        sb.Append("<td valign=""top"" width=""25%"" >" & Replace(objPC.GetItemValue("ControlLabel"), vbCrLf, "<br>"))
        If objPC.GetItemValue("ControlRequired") = "1" Then
            sb.Append("*")
        End If
        sb.Append("</td>")
        MakeLabel = sb.ToString
    End Function

    ''' <summary>
    ''' With a data row, returns that column's value, or "" when the row has no such key. Without a
    ''' row, runs the control's default query. "NULL" in any casing is turned into "", so callers
    ''' only need to test for an empty string.
    ''' </summary>
    Private Function SetControlValue(ByVal strName As String) As String
        Dim strResult As String

        strResult = ""
        If blnHasRow Then
            If objFormPC.FindKey(strName) Then
                strResult = objFormPC.GetItemValue(strName)
            End If
        Else
            strResult = MakeDefaultValue()
        End If
        If strResult.ToUpper = "NULL" Then strResult = ""
        Return strResult
    End Function

    ''' <summary>
    ''' Treats the initvalue column of the current definition as a query and returns the first
    ''' column of the last row it yields. Earlier rows are overwritten, and the result is "" when
    ''' there are no rows. It uses a separate connection, because the main one is busy with the
    ''' outer reader.
    ''' </summary>
    Private Function MakeDefaultValue() As String
        Dim strResult As String
        Dim objDb As SOLVERELDatabase
        Dim strSql As String
        Dim sup As SOLVERELSupplier
        Dim objRow As SolverelParameterContainer

        objDb = New SOLVERELDatabase(strConnection)
        strSql = objPC.GetItemValue("initvalue")
        strResult = ""
        ' Values of four characters or fewer are not run. That covers "" and "NULL", which is
        ' exactly 4 characters, so the result stays "".
        If strSql.Length > 4 Then
            objDb.OpenConnection()
            strSql = SOLVERELHelperClass.ProcessSQL(strSql)
            sup = objDb.ExecuteSupply(strSql, True)
            While sup.Read
                objRow = sup.GetCurrentRow
                ' Items are addressed from 1, matching the 1-to-GetItemCount loops in
                ' MakeTableGroupBox, so this takes the first column whatever its name.
                strResult = objRow.GetItemValue(objRow.GetItemName(1))
            End While
            objDb.CloseConnection(False)
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Renders the cells for one control according to its type, then wraps them in row markup
    ''' according to the form type. A type that matches no Case yields empty cells. For non-free
    ''' forms it still produces an empty "&lt;tr&gt;&lt;/tr&gt;".
    ''' </summary>
    Private Function CreateSingleControl(ByVal strControlType As String, ByVal blnFirst As Boolean) As String
        Dim strChecked As String
        Dim sb As StringBuilder
        Dim strValue As String
        Dim blnHiddenFound As Boolean
        Dim strTD As String

        blnHiddenFound = False
        sb = New System.Text.StringBuilder

        ' The type is upper-cased, so the Case labels match regardless of how the type is stored.
        Select Case strControlType.ToUpper
            Case "LABEL"
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " >")
                sb.Append(objPC.GetItemValue("ControlLabel").Replace(vbCrLf, "<br />") & vbCrLf)
                sb.Append("</td>" & vbCrLf)

            ' These display-only types render nothing at all when the value is empty, because
            ' blnHiddenFound makes the method return "". HTMLLABEL gets no label cell and its
            ' value is inserted as raw HTML, while DATALABEL and DATALIST values are encoded.
            Case "DATALABEL", "DATALIST", "HTMLLABEL"
                strValue = SetControlValue(objPC.GetItemValue("controlname"))
                If SetControlValue(objPC.GetItemValue("controlname")).Length = 0 Then
                    blnHiddenFound = True
                Else
                    If strControlType.ToUpper <> "HTMLLABEL" And strControlType.ToUpper <> "H1DATALABEL" Then
                        sb.Append(MakeLabel)
                    End If

                    sb.Append("<td colspan=""" & objPC.GetItemValue("Colspan") & """ >")


                    Select Case strControlType.ToUpper

                        ' The stored value is a comma list. "-999" entries are removed first; that
                        ' is the value of the hidden field MakeCheckBoxList emits. For example,
                        ' "-999,rood,blauw" becomes "rood,blauw" and then
                        ' <ul><li>rood</li><li>blauw</li></ul>. Encoding happens before splitting,
                        ' which is fine because HtmlEncode leaves commas unchanged.
                        Case "DATALIST"
                            Dim strList As String
                            strList = SetControlValue(objPC.GetItemValue("controlname"))
                            strList = strList.Replace("-999,", "")
                            strList = strList.Replace("-999", "")
                            strList = System.Net.WebUtility.HtmlEncode(strList)
                            strList = strList.Replace(",", "</li><li>")
                            sb.Append("<ul><li>" & strList & "</li></ul>")

                        Case Else
                            If strControlType.ToUpper = "HTMLLABEL" Then
                                sb.Append(Replace(SetControlValue(objPC.GetItemValue("controlname")), vbCrLf, "<br />"))
                            Else
                                sb.Append(Replace(System.Net.WebUtility.HtmlEncode(SetControlValue(objPC.GetItemValue("controlname"))), vbCrLf, "<br />"))
                            End If
                    End Select
                    sb.Append("</td>")
                End If

            ' For NUMBERSLE a decimal comma becomes a period, so "3,5" is shown as 3.5, which a
            ' number input accepts.
            Case "SINGLELINEEDIT", "DATESLE", "NUMBERSLE", "CALENDARSLE", "EMAILSLE", "TIJDSLE"
                Dim strOrgValue As String
                strOrgValue = SetControlValue(objPC.GetItemValue("controlname"))
                If strControlType.ToUpper = "NUMBERSLE" Then strOrgValue = strOrgValue.Replace(",", ".")

                sb.Append(MakeLabel)
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " ><input type= ")
                Select Case strControlType.ToUpper
                    Case "DATESLE", "CALENDARSLE"
                        sb.Append("""date""")
                        ' Only values of exactly 10 characters are reordered. Empty or differently
                        ' sized values pass through unchanged.
                        If strOrgValue.Length = 10 Then
                            'tijdelijke hack voor sqlserverdatums 31-12-2017 wordt 2017-12-31
                            strOrgValue = strOrgValue.Substring(6, 4) & "-" & strOrgValue.Substring(3, 2) & "-" & strOrgValue.Substring(0, 2)
                        End If

                    Case "NUMBERSLE"
                        sb.Append("""number""")
                    Case "EMAILSLE"
                        sb.Append("""email""")
                    Case "TIJDSLE"
                        sb.Append("""time""")

                    Case Else
                        sb.Append("""text""")
                End Select
                sb.Append(" style=""width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" ")
                ' id and name are both ControlName, so the posted field and page scripts refer to
                ' the same identifier.
                sb.Append(" id=""" & objPC.GetItemValue("ControlName") & """")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """")

                ' Adds the browser's required check; MakeLabel marks the same rule with an
                ' asterisk.
                If objPC.GetItemValue("controlrequired").ToUpper = "1" Then
                    sb.Append(" required ")
                End If
                ' The value is encoded so that quotes or angle brackets in the data cannot end the
                ' attribute early.
                sb.Append(" value=""" & System.Net.WebUtility.HtmlEncode(strOrgValue) & """")

                sb.Append(MakeHelpTekst)
                sb.Append(" >")
                sb.Append("</td>")

            ' Unlike the other single-line edits, the password field has no id and no required
            ' flag. It is prefilled with the current value and re-runs controleerControls on
            ' change.
            Case "PASSWORDSLE"
                sb.Append(MakeLabel)
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " ><input type= ""password""")
                sb.Append(" style=""width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" ")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """")
                sb.Append(" value=""" & System.Net.WebUtility.HtmlEncode(SetControlValue(objPC.GetItemValue("controlname"))) & """")
                sb.Append(" onchange=""controleerControls();"" ")
                sb.Append(MakeHelpTekst)
                sb.Append(" ></td>")

            ' The visible box, named P_ plus the control name, only drives the hidden input that
            ' carries ControlName. Its onclick writes '1' or '0' there. The box starts checked for
            ' "1" or any casing of "true". The label text follows the box inside the same cell
            ' instead of in a MakeLabel cell.
            Case "CHECKBOX"
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " >")
                sb.Append("<input type=""checkbox"" name=""P_" & objPC.GetItemValue("ControlName") & """ ")
                strChecked = SetControlValue(objPC.GetItemValue("controlname"))
                If strChecked = "1" Or strChecked.ToUpper = "TRUE" Then
                    sb.Append(" checked ")
                End If
                sb.Append(" onClick= ""javascript:if(this.checked){ document.forms[0]." & objPC.GetItemValue("ControlName") & ".value='1'}")
                sb.Append(" else {document.forms[0]." & objPC.GetItemValue("ControlName") & ".value='0' };controleerControls(); """)
                sb.Append(MakeHelpTekst)
                sb.Append(" > ")
                sb.Append("<input type= ""hidden""")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """")
                sb.Append(" onchange='controleerControls();' ")
                sb.Append(" value=""" & System.Net.WebUtility.HtmlEncode(SetControlValue(objPC.GetItemValue("controlname"))) & """ >")
                sb.Append(Replace(objPC.GetItemValue("ControlLabel"), vbCrLf, "<br />"))
                sb.Append("</td>")

            Case "CHECKBOXLIST"
                'Een serie checkboxen met denzelfde naam
                'Waarde als komma gescheiden lijst
                'Geen vakje OK
                sb.Append(MakeLabel)
                sb.Append("<td colspan='" & objPC.GetItemValue("Colspan") & "' >")
                ' Passes the lookup query, the field name and the current comma-list value, so
                ' that stored items come back pre-checked.
                sb.Append(MakeCheckBoxList(objPC.GetItemValue("ControlSQL"), objPC.GetItemValue("ControlName"), SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</td>")
            ' Emits only a hidden field inside a cell, with no label, so the value round-trips
            ' without being shown.
            Case "HIDDEN"
                sb.Append("<td><input type= ""hidden""")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """")
                sb.Append(" value=""" & System.Net.WebUtility.HtmlEncode(SetControlValue(objPC.GetItemValue("controlname"))) & """")
                sb.Append("></td>")

            Case "MULTILINEEDIT", "HTML EDITOR"
                'Geval geval behandeling omdat teksteditor werd opgelost uit #12462
                sb.Append(MakeLabel)
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " ><textarea ")
                ' For MULTILINEEDIT, a ControlHeight above "0" fixes the pixel size. Otherwise the
                ' textarea gets 5 rows by 40 columns and grows through sizeTextarea on each key
                ' release. HTML EDITOR always uses the fixed size plus the htmlarea class.
                If strControlType.ToUpper = "MULTILINEEDIT" Then
                    If objPC.GetItemValue("ControlHeight") > "0" Then
                        sb.Append(" style='width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                        sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px' ")
                    Else
                        sb.Append(" rows='5' cols='40' ")
                        sb.Append(" onKeyUp='sizeTextarea(this);' ")
                    End If
                Else
                    sb.Append(" style='width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                    sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px' ")
                    sb.Append(" class=""htmlarea"" ")
                End If
                sb.Append(MakeHelpTekst)
                sb.Append(" onchange='controleerControls();' ")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """>")
                ' The current text is encoded between the tags, so stored markup is shown as text
                ' rather than parsed.
                sb.Append(System.Net.WebUtility.HtmlEncode(SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</textarea> </td>")

            ' A height of up to 25 pixels renders a one-line drop-down. Taller controls add
            ' size='2', making a list box. MakeOptionList supplies the options and marks the
            ' current value.
            Case "COMBOBOX", "LISTBOX"
                sb.Append(MakeLabel)
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " ><select ")
                sb.Append(" style=""width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                If objPC.GetItemValue("ControlHeight") <= 25 Then
                    sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" ")
                Else
                    sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" size='2' ")
                End If
                sb.Append(MakeHelpTekst)
                sb.Append(" onchange='controleerControls();' ")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """>")
                sb.Append(MakeOptionList(objPC.GetItemValue("ControlSQL"), SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</select></td>")

            ' Same layout as the combo box, but the options are the image files found by
            ' MakeImageList rather than the rows of a query.
            Case "IMAGECOMBOBOX"
                sb.Append(MakeLabel)
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " ><select ")
                sb.Append(" style=""width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                If objPC.GetItemValue("ControlHeight") <= 25 Then
                    sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" ")
                Else
                    sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px"" size=2 ")
                End If
                sb.Append(MakeHelpTekst)
                sb.Append(" onchange='controleerControls();' ")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """>")
                sb.Append(MakeImageList(SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</select></td>")


            ' The 0 passed as intVertical keeps the radio buttons on one line; the vertical
            ' variant passes 1 to put a break after each.
            Case "HORIZONTAL GROUPBOX"
                sb.Append(MakeLabel)
                sb.Append("<td colspan='" & objPC.GetItemValue("Colspan") & "' >")
                sb.Append(MakeGroupBoxList(objPC.GetItemValue("ControlName"), 0, objPC.GetItemValue("ControlSQL"), SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</td>")

            Case "VERTICAL GROUPBOX"
                sb.Append(MakeLabel)
                sb.Append("<td colspan='" & objPC.GetItemValue("Colspan") & "' >")
                sb.Append(MakeGroupBoxList(objPC.GetItemValue("ControlName"), 1, objPC.GetItemValue("ControlSQL"), SetControlValue(objPC.GetItemValue("controlname"))))
                sb.Append("</td>")

            ' The current table is closed before the grouping table is emitted and reopened
            ' afterwards, so the grouping table is not nested inside a table cell.
            Case "TABLE GROUPBOX", "TABEL GROUPBOX"
                sb.Append("</table>")
                sb.Append(MakeTableGroupBox(objPC.GetItemValue("ControlName"), objPC.GetItemValue("ControlSQL"), SetControlValue(objPC.GetItemValue("controlname")), objPC.GetItemValue("ControlLabel")))
                sb.Append("<table>")

            ' The report is produced from the whole current definition row through MakeHtmlReport,
            ' not from the field value.
            Case "HTML LIST REPORT", "HTML DETAIL REPORT", "HTML LABEL REPORT", "HTML HTML REPORT"
                sb.Append("<td colspan=" & objPC.GetItemValue("Colspan") & " >")
                sb.Append(MakeHtmlReport)
                sb.Append("</td>")

            ' A first empty cell lines the link up with the label column. The class comes from the
            ' form type with spaces replaced, for example "ENTRY FORM" gives ENTRY_FORM. A usable
            ' LinkFormId links to the formmanager setting with ?webformid=; otherwise LinkName is
            ' used as the address.
            Case "HYPERLINK", "WINDOWHYPERLINK"
                sb.Append("<td class=" & strFormType.Replace(" ", "_") & " ></td><td colspan='" & objPC.GetItemValue("Colspan") & "' class='" & strFormType.Replace(" ", "_") & "' ><a href=""")
                If objPC.GetItemValue("LinkFormId").Length > 0 And objPC.GetItemValue("LinkFormId").ToUpper <> "NULL" Then
                    sb.Append(ConfigurationManager.AppSettings.Item("formmanager") & "?webformid=" & objPC.GetItemValue("LinkFormID"))
                Else
                    sb.Append(objPC.GetItemValue("LinkName"))
                End If
                sb.Append(""" ")
                If strControlType.ToUpper = "WINDOWHYPERLINK" Then sb.Append(" target=""_blank"" ")
                sb.Append(MakeHelpTekst)
                sb.Append(" >")
                sb.Append(objPC.GetItemValue("ControlLabel"))
                sb.Append("</a></td>" & vbCrLf)

            ' Nothing is rendered when there is no value. Otherwise the value becomes the link
            ' address, with the fixed text "Open bestand".
            Case "DATAHYPERLINK"
                strValue = SetControlValue(objPC.GetItemValue("controlname"))

                If strValue = "NULL" Or strValue = "" Then
                Else
                    sb.Append(MakeLabel)
                    sb.Append("<td colspan='" & objPC.GetItemValue("Colspan") & "' class='" & strFormType.Replace(" ", "_") & "' ><a href=""")
                    sb.Append(System.Net.WebUtility.HtmlEncode(strValue))
                    sb.Append(""" ")
                    sb.Append(MakeHelpTekst)
                    sb.Append(" >")
                    sb.Append("Open bestand")
                    sb.Append("</a></td>" & vbCrLf)
                End If


            Case "IMAGE"
                sb.Append("<td></td><td colspan='" & objPC.GetItemValue("ColSpan") & "' class='" & strFormType.Replace(" ", "_") & "' ><img src=""")
                ' The src attribute is only given a value, and closed, when LinkName is not
                ' "NULL".
                If objPC.GetItemValue("LinkName").ToUpper <> "NULL" Then
                    sb.Append(objPC.GetItemValue("LinkName") & """")
                End If
                sb.Append(" alt=""" & objPC.GetItemValue("ControlLabel") & """")
                sb.Append(" />")

            ' Each button calls a page function named run plus ControlName. For example,
            ' ControlName Bereken calls runBereken(), which the page must define.
            Case "BUTTON", "YESNOBUTTON", "HYPERBUTTON"

                sb.Append("<td colspan='" & objPC.GetItemValue("Colspan") & "' ><button")
                sb.Append(" name=""" & objPC.GetItemValue("ControlName") & """")
                sb.Append(" style='width: " & objPC.GetItemValue("ControlWidth") & "px; ")
                sb.Append(" height: " & objPC.GetItemValue("ControlHeight") & "px' ")
                sb.Append(MakeHelpTekst)
                sb.Append(" onclick=""javascript:run" & objPC.GetItemValue("ControlName") & "();""")
                sb.Append(" >")
                sb.Append(objPC.GetItemValue("ControlLabel"))
                sb.Append("</button></td>")

            ' Ends the current detail table and opens a div whose id and class are ControlName,
            ' with a new table inside. Every BEGIN CONDITIE needs a later EINDE CONDITIE, which
            ' closes the div and reopens an outer detail table, or the markup is left unbalanced.
            Case "BEGIN CONDITIE"
                sb.Append("<td></td></tr></table  >")
                sb.Append("<div id='" & objPC.GetItemValue("ControlName") & "' class='" & objPC.GetItemValue("ControlName") & "' >")
                sb.Append("<table class=""detailtable"" ><tr><td></td>" & vbCrLf)

            Case "EINDE CONDITIE"
                sb.Append("<td></td></tr></table>")
                sb.Append("</DIV>")
                sb.Append("<table class=""detailtable"" ><tr><td width='25%'></td>" & vbCrLf)

        End Select
        strTD = ""
        ' Data controls with no value contribute nothing, not even row markup.
        If blnHiddenFound Then
            'Geen speciale acties
            strTD = ""
        Else
            ' In free forms a ControlOrder divisible by 10 starts a new row, and other orders join
            ' the current row. For example, orders 10, 15 and 20 give <tr>c10 c15</tr><tr>c20. A
            ' "NULL" order drops the control. A non-numeric order makes Convert.ToInt16 throw
            ' FormatException, and an order above 32767 throws OverflowException.
            If strFormType = "FREE FORM" Then
                Dim strOrder As String
                strOrder = objPC.GetItemValue("ControlOrder")
                If strOrder <> "NULL" Then
                    If Convert.ToInt16(strOrder) Mod 10 = 0 Then
                        If blnFirst = False Then strTD += "</tr>"
                        strTD += "<tr>"
                    End If
                    strTD += sb.ToString
                End If
            Else
                ' Outside free forms, every control occupies its own row.
                strTD += "<tr>" & sb.ToString & "</tr>"

            End If

        End If
        Return strTD

    End Function
    ''' <summary>
    ''' Returns a title attribute for a tooltip, with a leading space so it can be appended straight
    ''' into an open tag. When controlhelptext is "NULL" it returns "".
    ''' </summary>
    Private Function MakeHelpTekst() As String
        Dim strResult As String
        strResult = ""
        If objPC.GetItemValue("controlhelptext") <> "NULL" Then
            strResult = " title =""" & objPC.GetItemValue("controlhelptext") & """"
        End If
        Return strResult

    End Function

    ''' <summary>
    ''' Renders one radio button per lookup row from the Value and Display columns, all named p_
    ''' plus strName. A hidden input named strName carries the chosen value, and each onclick copies
    ''' into it. A button starts checked only when its Value equals strVal exactly. The method opens
    ''' and closes its own connection.
    ''' </summary>
    Public Function MakeGroupBoxList(ByVal strName As String, ByVal intVertical As Integer, ByVal strSql As String, ByVal strVal As String) As String
        Dim objDb As SOLVERELDatabase
        Dim sup As SOLVERELSupplier
        Dim col As Collection
        Dim sb As System.Text.StringBuilder

        objDb = New SOLVERELDatabase(strConnection)

        sb = New StringBuilder

        objDb.OpenConnection()
        strSql = SOLVERELHelperClass.ProcessSQL(strSql)
        sup = objDb.ExecuteSupply(strSql, True)

        While sup.Read
            col = sup.GetCurrentRowAsLookup()
            sb.Append("<input type=""radio"" name=""p_" & strName & """ ")
            sb.Append(" value=""" & CStr(col.Item("Value")) & """")
            If CStr(col.Item("Value")) = strVal Then
                sb.Append(" checked ")
            End If
            sb.Append(" onclick='javascript:document.forms[0]." & strName & ".value=this.value;controleerControls();' ")
            sb.Append(" >" & CStr(col.Item("Display")))
            If intVertical > 0 Then sb.Append("<br />" & vbCrLf)
        End While
        ' The hidden field is written after the loop, so its initial value is strVal even when no
        ' lookup row matches.
        sb.Append("<input type=""hidden"" name='" & strName & "' value=""" & System.Net.WebUtility.HtmlEncode(strVal) & """ >")
        If intVertical > 0 Then sb.Append("<br />" & vbCrLf)
        objDb.CloseConnection()

        MakeGroupBoxList = sb.ToString
    End Function


    ''' <summary>
    ''' Renders the query result as a table. The first column holds a radio button whose value is
    ''' that column's value; the remaining columns are plain text. A hidden input named strName
    ''' stores the selection. The header and wrapper are only written once a row exists, so an empty
    ''' result yields a "Geen gegevens gevonden voor" message instead.
    ''' </summary>
    Public Function MakeTableGroupBox(ByVal strName As String, ByVal strSql As String, ByVal strVal As String, ByVal strLabel As String) As String
        Dim blnFirst As Boolean
        Dim sup As SOLVERELSupplier
        Dim objDb As SOLVERELDatabase
        Dim strId As String
        Dim sb As System.Text.StringBuilder
        ' This local declaration shadows the class field, so reading rows here does not change the
        ' definition the caller is rendering.
        Dim objPC As SolverelParameterContainer

        blnFirst = True

        sb = New StringBuilder
        sb.Append("<input type=""hidden"" name='" & strName & "' value=""" & System.Net.WebUtility.HtmlEncode(strVal) & """ >")
        objDb = New SOLVERELDatabase(strConnection)
        objDb.OpenConnection()
        strSql = SOLVERELHelperClass.ProcessSQL(strSql)
        sup = objDb.ExecuteSupply(strSql, True)
        While sup.Read
            objPC = sup.GetCurrentRow
            If blnFirst Then
                sb.Append("<h2>" & strLabel & "</h2>")
                sb.Append("<div class='groupbox' >")
                sb.Append("<table class='groupbox' >" & vbCrLf)
                sb.Append("<tr>")
                For i As Integer = 1 To objPC.GetItemCount
                    sb.Append("<th>")
                    ' Every "_id" is removed before underscores become spaces. For example,
                    ' "klant_id" gives "klant" and "post_code" gives "post code".
                    strId = objPC.GetItemName(i).Replace("_id", "")
                    sb.Append(strId.Replace("_", " "))

                    sb.Append("</th>")
                Next
                sb.Append("</tr>")
                blnFirst = False
            End If
            sb.Append("<tr>")

            For i As Integer = 1 To objPC.GetItemCount()
                strId = objPC.GetItemValue(objPC.GetItemName(i))
                sb.Append("<td>")
                ' Only the first column becomes the radio button. It is checked when its value
                ' equals strVal exactly.
                If i = 1 Then
                    sb.Append("<input type=""radio"" name='p_" & strName & "'")
                    sb.Append(" value=""" & strId & """")
                    If strId = strVal Then sb.Append(" checked ")
                    sb.Append(" onClick='javascript:document.forms[0]." & strName & ".value=this.value;controleerControls();' > ")
                Else
                    ' "NULL" values are shown as a non-breaking space, so the cell keeps its
                    ' height.
                    If strId.ToUpper = "NULL" Then
                        sb.Append("&nbsp;")
                    Else
                        sb.Append(strId)
                    End If
                    sb.Append("</td>")
                End If
            Next
            sb.Append("</tr>")

        End While
        If blnFirst Then
            sb.Append("Geen gegevens gevonden voor " & strLabel & "<br />")
        Else
            sb.Append("</table>")
            sb.Append("</div>")
        End If
        objDb.CloseConnection()
        MakeTableGroupBox = sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current definition row into a new SOLVERELControl and runs the report with an
    ''' empty parameter container, returning the report's output as HTML.
    ''' </summary>
    Public Function MakeHtmlReport() As String
        Dim objParameters As SolverelParameterContainer
        Dim objReport As HTMLReport

        objParameters = New SolverelParameterContainer
        objReport = New HTMLReport
        objReport.Control = New SOLVERELControl
        objReport.Control.Parameters2Control(objPC)
        Return objReport.VerwerkReport(objParameters)
    End Function

    ''' <summary>
    ''' Starts with a placeholder option whose value is -9999 and whose text comes from the
    ''' mldMaakKeuze setting. The current value is then selected by rewriting the built markup.
    ''' Because the search includes the quotes, value "3" marks value="3" but not value="13". When
    ''' nothing matches, the placeholder stays first.
    ''' </summary>
    Private Function MakeOptionList(ByVal strSql As String, ByVal strValue As String) As String


        Dim sb As System.Text.StringBuilder
        Dim objDb As SOLVERELDatabase
        Dim sup As SOLVERELSupplier
        Dim col As Collection

        objDb = New SOLVERELDatabase(strConnection)

        sb = New StringBuilder

        objDb.OpenConnection()
        strSql = SOLVERELHelperClass.ProcessSQL(strSql)
        sup = objDb.ExecuteSupply(strSql, True)

        sb.Append("<option value=""-9999"" >" & SOLVERELHelperClass.ProcessLanguage(ConfigurationManager.AppSettings.Item("mldMaakKeuze")) & "</option>")
        While sup.Read
            col = sup.GetCurrentRowAsLookup()
            sb.Append("<option value=""" & CStr(col.Item("Value")) & """")
            sb.Append(">")
            sb.Append(CStr(col("Display")) & "</option>" & vbCrLf)
        End While

        ' This check only decides whether the rewrite runs; the quoted pattern in the Replace
        ' decides which option is actually selected.
        If sb.ToString.Contains(strValue) Then
            sb.Replace(" value=""" & strValue & """", " selected value=""" & strValue & """")
        End If
        objDb.CloseConnection()
        MakeOptionList = sb.ToString
    End Function

    ''' <summary>
    ''' Lists the files in the physical image folder, GetImageMap(True). The folder prefix is
    ''' rewritten to GetImageMap(False) plus "/", and the result is lower-cased. Only paths
    ''' containing a listed extension are kept. The option text is the path, so the stored value
    ''' must equal that lower-cased web path for the option to be selected.
    ''' </summary>
    Private Function MakeImageList(ByVal strValue As String) As String
        Dim sb As System.Text.StringBuilder
        Dim lst() As String  'Dit wordt het array met #items
        Dim strItem As String 'Dit wordt een entry uit het array
        Dim blnOK As Boolean
        Dim strExtension As String
        Dim arrExtensions() As String = {".jpg", ".jpeg", ".gif", ".png"}

        sb = New Text.StringBuilder
        lst = IO.Directory.GetFiles(SOLVERELHelperClass.GetImageMap(True))

        For Each strItem In lst
            strItem = strItem.Replace(SOLVERELHelperClass.GetImageMap(True) & IO.Path.DirectorySeparatorChar, SOLVERELHelperClass.GetImageMap(False) & "/")
            strItem = strItem.ToLower
            blnOK = False
            For Each strExtension In arrExtensions
                ' The test uses IndexOf rather than an end-of-string check, so the extension only
                ' has to occur after the first character of the path.
                If strItem.IndexOf(strExtension) > 0 Then
                    blnOK = True
                    Exit For
                End If
            Next

            If blnOK Then
                If strValue = strItem Then
                    sb.Append("<option selected >" & strItem & "</option>")
                Else
                    sb.Append("<option>" & strItem & "</option>")
                End If
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Emits a hidden field with the same name and value '-999', so the field is always posted even
    ''' when no box is ticked. The checkbox ending in But inverts every element of that name. A box
    ''' starts checked when its Value text occurs anywhere within the current value string. The
    ''' method uses its own connection.
    ''' </summary>
    Private Function MakeCheckBoxList(ByVal strSql As String, ByVal strName As String, ByVal strValue As String) As String
        Dim sb As System.Text.StringBuilder
        Dim objDb As SOLVERELDatabase
        Dim sup As SOLVERELSupplier
        Dim col As Collection

        objDb = New SOLVERELDatabase(strConnection)

        sb = New StringBuilder

        objDb.OpenConnection()
        strSql = SOLVERELHelperClass.ProcessSQL(strSql)
        sup = objDb.ExecuteSupply(strSql, True)

        sb.Append("<input type=""hidden"" name=""" & strName & """ value='-999' > ")
        sb.Append("<input type=""checkbox"" name=""" & strName & "But"" id=""" & strName & "But"" onclick='javascript:for (i=0; i<document.forms[0]." & strName & ".length; i++){ document.forms[0]." & strName & "[i].checked=!document.forms[0]." & strName & "[i].checked };' >(De)selecteer alle items<br />")
        While sup.Read
            col = sup.GetCurrentRowAsLookup()
            If strValue.Contains(CStr(col("Value"))) Then
                sb.Append("<input type=""CHECKBOX"" checked name=""" & strName & """ id=""" & strName & """ value=""" & CStr(col("Value")) & """ >")
            Else
                sb.Append("<input type=""CHECKBOX"" name=""" & strName & """ id=""" & strName & """ value=""" & CStr(col("Value")) & """ >")

            End If
            ' Display text follows each box with a line break, so the boxes stack vertically.
            sb.Append(CStr(col("Display")) & "<br />")
        End While
        objDb.CloseConnection()

        Return sb.ToString
    End Function


End Class
End Namespace
