Imports FenteRio.FenteRio
Imports System
Imports System.Text
Imports System.Web

Namespace FenteRio


''' <summary>
''' Holds one form control's settings as strings, filled either by the defaults in New or by
''' Parameters2Control. CreateControlHTML renders the control by dispatching on ControlType. Report
''' and viewer types are built by the Make* methods. Other types fill the placeholders of
''' ControlTypeTemplate. Each database-backed builder opens its own connection and runs ControlSQL
''' through SOLVERELHelperClass.ProcessSQL first.
''' </summary>
Public Class SOLVERELControl

    Public ControlName As String
    Public ControlHeight As String
    Public ControlWidth As String
    Public ControlColSpan As String
    Public ControlRequired As String
    Public ControlType As String
    ''' <summary>
    ''' Kept private and reached through SetControlSQL and GetControlSQL. It is the query behind the
    ''' option list, checkbox list, radio groups and all three viewers.
    ''' </summary>
    Private ControlSQL As String
    Public ControlText As String
    Public ControlLinkForm_id As String
    Public ControlHyperlink As String
    Public ControlInitialValueSQL As String
    Public ControlWebLevel As String
    Public ControlHelpText As String
    Public ControlMaxLength As String
    Public ControlConnectionString As String
    Public ControlLanguage As String
    ''' <summary>
    ''' Parameters2Control does not assign this, so it stays "" from New until SetInitialValue or a
    ''' caller sets it. CreateControlHTML reads it for #controlvalue#, #controlchecked#,
    ''' #initialvalue# and the preselected list items.
    ''' </summary>
    Public ControlValue As String
    Public ControlOrder As String
    Public ControlHTML As String
    Public ControlHTMLHeader As String
    Public ControlHTMLFooter As String
    Public ControlTypeTemplate As String
    Public ControlTypeHeader As String
    Public ControlTypeFooter As String
    ''' <summary>
    ''' Handed to HTMLReport by MakeHtmlReport; nothing else in this class reads it.
    ''' </summary>
    Public Property FormFactory As FormFactory2018


    'Copies the relevant values from the parametercontainer into the Control object
    Public Function Parameters2Control(ByVal ParameterContainer As SolverelParameterContainer) As Boolean
        ' Each setting is read from the container by key and passed through NullIsEmpty before it
        ' is stored. The keys are lower case except the HTML and template keys, which keep their
        ' mixed case.
        ControlColSpan = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("colspan"))
        ControlHeight = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlheight"))
        ControlText = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controllabel"))
        ControlName = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlname"))
        ' Stored upper-cased, so "asc" from the container is kept as "ASC".
        ControlOrder = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlorder")).ToUpper
        ControlType = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controltype"))
        ControlRequired = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlrequired"))
        SetControlSQL(SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlsql")))
        ControlWebLevel = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("weblevelid"))
        ControlInitialValueSQL = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("initvalue"))
        ControlWidth = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlwidth"))
        ControlHelpText = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("controlhelptext"))
        ControlLanguage = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("languagecode"))
        ControlHyperlink = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("linkname"))
        ControlLinkForm_id = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("linkformid"))
        ControlHTML = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlHTML"))
        ControlHTMLHeader = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlHTMLHeader"))
        ControlHTMLFooter = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlHTMLFooter"))
        ' Each single quote, and each run of two consecutive double quotes, becomes "||" before
        ' the template is stored. For example, a template containing it's is stored as it||s.
        ControlTypeTemplate = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlTypeTemplate")).Replace("'", "||").Replace("""""", "||")
        ControlTypeHeader = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlTypeHeader"))
        ControlTypeFooter = SOLVERELHelperClass.NullIsEmpty(ParameterContainer.GetItemValue("ControlTypeFooter"))
        ' A missing ("" ) or literal "NULL" connection setting falls back to the key
        ' "connectionstring". The value is used later as an AppSettings key, not as a connection
        ' string itself.
        If ParameterContainer.GetItemValue("controlconnection") = "NULL" Or ParameterContainer.GetItemValue("controlconnection") = "" Then
            ControlConnectionString = "connectionstring"
        Else
            ControlConnectionString = ParameterContainer.GetItemValue("controlconnection")
        End If

    End Function
    Public Sub SetControlSQL(ByVal statement As String)
        ControlSQL = statement
    End Sub
    Public Function GetControlSQL() As String
        Return ControlSQL
    End Function

    'gives default values to all properties
    Public Sub New()
        ' Text fields start as "" rather than Nothing, because CreateControlHTML and the builders
        ' call Length, ToUpper and Replace on them without null checks.
        ControlName = ""
        ControlType = ""
        ControlSQL = ""
        ControlText = ""
        ControlLinkForm_id = ""
        ControlHyperlink = ""
        ControlInitialValueSQL = ""
        ControlHelpText = ""
        ControlValue = ""
        ControlOrder = ""
        ControlHTML = ""
        ControlHTMLHeader = ""
        ControlHTMLFooter = ""
        ControlTypeTemplate = ""
        ControlTypeHeader = ""
        ControlTypeFooter = ""

        ' Numeric settings are kept as strings and inserted verbatim into templates. For example,
        ' #controlwidth# becomes 500 unless Parameters2Control overwrites it.
        ControlHeight = "25"
        ControlWidth = "500"
        ControlColSpan = "1"
        ControlRequired = "0"
        ControlWebLevel = "1"
        ' Parameters2Control never assigns ControlMaxLength, so it keeps this value unless a
        ' caller sets the public field.
        ControlMaxLength = "-1"
        ControlConnectionString = "ConnectionString"
        ControlLanguage = "NL"
    End Sub

    'set the initial value
    Public Function SetInitialValue() As Boolean
        ' Runs ControlInitialValueSQL and stores the first column of the first returned row in
        ' ControlValue. Returns True only when a row was read. Any exception is logged and the
        ' method returns False, because boolRead is set only after ControlValue is assigned.
        Dim SQL As String
        Dim supply As SOLVERELSupplier
        Dim db As SOLVERELDatabase
        Dim boolRead As Boolean = False
        Dim ParameterContainer As New SolverelParameterContainer

        Try
            db = SOLVERELHelperClass.GetConnection()
            SQL = ControlInitialValueSQL
            ' Queries of five characters or fewer are skipped, so "" or "NULL" (4 characters)
            ' leave ControlValue untouched and return False.
            If SQL.Length > 5 Then
                SQL = SOLVERELHelperClass.ProcessSQL(SQL, False, False)
                db.OpenConnection(False)
                supply = db.ExecuteSupply(SQL, True)
                If supply.Read Then
                    ParameterContainer = supply.GetCurrentRow
                    supply.CloseReader()
                    ' Column names are indexed from 1, so GetItemName(1) picks the first column,
                    ' whatever it is named.
                    ControlValue = ParameterContainer.GetItemValue(ParameterContainer.GetItemName(1))
                    db.CloseConnection(True)
                    boolRead = True
                End If
            End If
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
        Return boolRead

    End Function

    'makes the html for a single control
    Public Function CreateControlHTML(ByVal ControlTemplate As String, Optional ByVal IsBootstrap As Boolean = False) As String
        Dim strHTML As String
        strHTML = ControlTypeTemplate
        Dim strSub As String
        Dim ct As String

        ct = ControlType.ToUpper
        Select Case ct
            ' The report builder's output is returned as is, with no wrapper and no label.
            Case "TEMPLATE REPORT"
                strHTML = MakeHtmlReport()
            Case "LIST REPORT", "DETAIL REPORT", "LABEL REPORT"
                strSub = MakeHtmlReport()
                ' Output of 25 characters or fewer counts as empty and is returned without the
                ' wrapper. In Bootstrap mode the label is prepended directly, with no separator.
                ' For example, a report that returns "" yields just ControlText in Bootstrap mode
                ' and "" otherwise.
                If strSub.Length > 25 And Not String.IsNullOrEmpty(ControlTemplate) Then
                    strHTML = ControlTemplate.Replace("#controllabel#", ControlText).Replace("#control#", strSub)
                Else
                    strHTML = IIf(IsBootstrap, ControlText, "") + strSub
                End If

            Case "LISTVIEW"
                ' MakeListViewer returns "" when the query yields no rows, so this case then falls
                ' through to the unwrapped branch.
                strSub = MakeListViewer()
                If strSub.Length > 25 And Not String.IsNullOrEmpty(ControlTemplate) Then
                    strHTML = ControlTemplate.Replace("#controllabel#", ControlText).Replace("#control#", strSub)
                Else
                    strHTML = IIf(IsBootstrap, ControlText, "") + strSub
                End If

            Case "BULLETLISTVIEW"
                strSub = MakeBulletListviewer()
                If strSub.Length > 25 And Not String.IsNullOrEmpty(ControlTemplate) Then
                    strHTML = ControlTemplate.Replace("#controllabel#", ControlText).Replace("#control#", strSub)
                Else
                    strHTML = strSub
                End If
            Case "DETAILVIEW"
                ' MakeDetailviewer always starts with a 40-character table tag. Its output
                ' therefore always passes the 25-character test, and the wrapper is used whenever
                ' ControlTemplate is non-empty.
                strSub = MakeDetailviewer()
                If strSub.Length > 25 And Not String.IsNullOrEmpty(ControlTemplate) Then
                    strHTML = ControlTemplate.Replace("#controllabel#", ControlText).Replace("#control#", strSub)
                Else
                    strHTML = strSub
                End If

            Case Else
                ' Compares the original-case ControlType, not ct. It rewrites the ControlValue
                ' field itself: each comma followed by a space becomes a dot, so "3, 5" becomes
                ' "3.5".
                If ControlType = "NUMBERSLE" Then
                    ControlValue = ControlValue.Replace(", ", ".")
                End If

                ' Only #controlvalue# is HTML-encoded; name, label, width, height and help text
                ' are inserted raw. The name is lower-cased, matching the names used by the list
                ' builders below.
                strHTML = strHTML.Replace("#controlname#", ControlName.ToLower)
                strHTML = strHTML.Replace("#colspan#", ControlColSpan)
                strHTML = strHTML.Replace("#controllabel#", ControlText)
                strHTML = strHTML.Replace("#controltext#", ControlText)
                strHTML = strHTML.Replace("#controlwidth#", ControlWidth)
                strHTML = strHTML.Replace("#controlheight#", ControlHeight)
                strHTML = strHTML.Replace("#controlhelptext#", ControlHelpText)
                strHTML = strHTML.Replace("#controlvalue#", HttpUtility.HtmlEncode(ControlValue))
                ' ControlHTML acts as placeholder content only while the control has no value.
                ' With ControlValue "" and ControlHTML "n/a", #initialvalue# becomes n/a; once a
                ' value exists it becomes "".
                If ControlHTML.Length > 0 And ControlValue.Length = 0 Then
                    strHTML = strHTML.Replace("#initialvalue#", ControlHTML)
                Else
                    strHTML = strHTML.Replace("#initialvalue#", "")
                End If
                If strHTML.IndexOf("#controlchecked#") > 0 Then
                    ' "1" or "true" in any case produces checked; every other value, including "",
                    ' clears the placeholder.
                    If ControlValue = "1" Or ControlValue.ToUpper = "TRUE" Then
                        strHTML = strHTML.Replace("#controlchecked#", "checked")
                    Else
                        strHTML = strHTML.Replace("#controlchecked#", "")
                    End If

                End If

                ' A form link is applied before a hyperlink. Replace removes every #url#, so when
                ' both are set the hyperlink finds nothing left and the form link wins. The URL is
                ' the "formmanager" app setting plus ?webformid= and the id.
                If ControlLinkForm_id.Length > 0 And ControlLinkForm_id.ToUpper <> "NULL" Then
                    strHTML = strHTML.Replace("#url#", System.Configuration.ConfigurationManager.AppSettings("formmanager") + "?webformid=" + ControlLinkForm_id)

                End If
                If ControlHyperlink.Length > 0 And ControlHyperlink.ToUpper <> "NULL" Then
                    strHTML = strHTML.Replace("#url#", ControlHyperlink)

                End If


                ' Each list placeholder triggers its own database query on ControlSQL, and only
                ' when that placeholder appears in the template.
                If strHTML.IndexOf("#listboxoptions#") > 0 Then
                    strHTML = strHTML.Replace("#listboxoptions#", MakeOptionList(ControlSQL, ControlValue))
                End If
                If strHTML.IndexOf("#checkboxlistoptions#") > 0 Then
                    strHTML = strHTML.Replace("#checkboxlistoptions#", MakeCheckBoxList(ControlSQL, ControlName.ToLower, ControlValue))
                End If
                If strHTML.IndexOf("#hgroupboxoptions#") > 0 Then
                    ' The second argument selects the layout: 0 keeps the radio buttons on one
                    ' line, 1 puts a <br /> after each.
                    strHTML = strHTML.Replace("#hgroupboxoptions#", MakeGroupBoxList(ControlName.ToLower, 0, ControlSQL, ControlValue))
                End If
                If strHTML.IndexOf("#vgroupboxoptions#") > 0 Then
                    strHTML = strHTML.Replace("#vgroupboxoptions#", MakeGroupBoxList(ControlName.ToLower, 1, ControlSQL, ControlValue))
                End If

                ' This is a substring test on the comma-joined text. Any upper-cased type that
                ' occurs inside it, such as "HIDDEN", "TON" or an empty type, skips the required
                ' marker and the wrapping below.
                If Not "LABEL,HIDDEN,HYPERLINK,BUTTON".Contains(ControlType.ToUpper) Then
                    Dim strTemp As String = " "
                    ' "1" appends "*" to the label and inserts the required attribute before every
                    ' "name=" in the template. "2" appends "!". Any other value appends a space.
                    Select Case ControlRequired
                        Case "1"
                            strTemp = "*"
                            strHTML = strHTML.Replace("name=", "required name=")
                        Case "2"
                            strTemp = "!"
                        Case Else
                            strTemp = " "
                    End Select
                    ' Outside Bootstrap, the filled template is wrapped in ControlTemplate with
                    ' the marker after the label. In Bootstrap mode the filled template is
                    ' returned unwrapped and the marker is dropped.
                    If Not IsBootstrap Then
                        strHTML = ControlTemplate.Replace("#controllabel#", ControlText + strTemp).Replace("#control#", strHTML)
                    End If
                End If
        End Select

        Return strHTML + vbCrLf + vbCrLf

    End Function


    'Makes a radiobutton list with pre-selected item
    Public Function MakeGroupBoxList(ByVal strName As String, ByVal intVertical As Integer, ByVal strSql As String, ByVal strVal As String) As String

        ' ControlConnectionString is looked up in AppSettings to obtain the actual connection
        ' string for this control.
        Dim db As New SOLVERELDatabase(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        Dim supply As SOLVERELSupplier
        Dim row As Collection
        Dim sb As New StringBuilder

        db.OpenConnection(False)
        strSql = SOLVERELHelperClass.ProcessSQL(strSql, False, False)

        ' ProcessSQL runs after the connection is opened; the query text comes from the caller,
        ' which passes ControlSQL.
        supply = db.ExecuteSupply(strSql, True)

        Do While supply.Read
            row = supply.GetCurrentRowAsLookup
            sb.Append("<input type=""radio"" name=""" + strName + """ ")
            sb.Append(" value=""" & HttpUtility.HtmlEncode(row("Value")) & """")
            If CStr(row("Value")) = strVal Then
                sb.Append(" checked ")
            End If
            sb.Append(" >" & HttpUtility.HtmlEncode(row("Display")))
            If intVertical > 0 Then sb.Append("<br />" + vbCrLf)
        Loop
        If intVertical > 0 Then sb.Append("<br />" + vbCrLf)
        db.CloseConnection(True)
        Return sb.ToString
    End Function


    Public Function MakeHtmlReport() As String
        Dim ParameterContainer As New SolverelParameterContainer
        Dim Verslag As HTMLReport
        ' Line breaks are removed from the three HTML fields on the object itself, so later calls
        ' see the stripped values too.
        ControlHTMLFooter = ControlHTMLFooter.Replace(vbCrLf, "")
        ControlHTMLHeader = ControlHTMLHeader.Replace(vbCrLf, "")
        ControlHTML = ControlHTML.Replace(vbCrLf, "")

        ' The report gets this control through its Control property and is processed with an empty
        ' parameter container.
        Verslag = New HTMLReport(FormFactory)
        Verslag.Control = Me
        Return Verslag.VerwerkReport(ParameterContainer)
    End Function


    ''' <summary>
    ''' Builds &lt;option&gt; elements from "Value" and "Display" columns. The first entry has value
    ''' -9999 and text taken from ProcessLanguage applied to the "mldMaakKeuze" app setting.
    ''' </summary>
    Private Function MakeOptionList(ByVal strSql As String, ByVal strValue As String) As String

        Dim db As New SOLVERELDatabase(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        Dim supply As SOLVERELSupplier
        Dim row As Collection
        Dim sb As New StringBuilder

        db.OpenConnection(False)

        strSql = SOLVERELHelperClass.ProcessSQL(strSql, False, False)

        supply = db.ExecuteSupply(strSql, True)
        sb.Append("<option value=""-9999"" >" + SOLVERELHelperClass.ProcessLanguage(System.Configuration.ConfigurationManager.AppSettings("mldMaakKeuze")) + "</option>")
        Do While supply.Read
            row = supply.GetCurrentRowAsLookup
            sb.Append("<option value=""" & HttpUtility.HtmlEncode(row("Value")) & """ >")
            sb.Append(HttpUtility.HtmlEncode(row("Display")) & "</option>" & vbCrLf)
        Loop
        ' Selection is applied afterwards by text replacement on the encoded value. With strValue
        ' "7", every occurrence of value="7" becomes selected value="7", so more than one option
        ' can end up selected.
        Dim strEncodedValue As String = HttpUtility.HtmlEncode(strValue)
        If sb.ToString.Contains(strEncodedValue) Then sb.Replace(" value=""" + strEncodedValue + """", " selected value=""" + strEncodedValue + """")
        db.CloseConnection(True)
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Lists each file in the physical image folder as an option. The physical folder prefix plus
    ''' backslash is rewritten to the GetImageMap(False) form plus a forward slash, then the whole
    ''' path is lower-cased. An option is selected when strValue equals that lower-case path
    ''' exactly.
    ''' </summary>
    Private Function MakeImageList(ByVal strValue As String) As String
        Dim sb As New StringBuilder
        Dim images As String() = System.IO.Directory.GetFiles(SOLVERELHelperClass.GetImageMap(True))
        Dim sMap As String
        Dim boolImage As Boolean
        Dim strExt() As String = {".jpg", ".jpeg", ".gif", ".png"}
        Dim strExtension As String
        For Each image As String In images
            sMap = image
            sMap = sMap.Replace(SOLVERELHelperClass.GetImageMap(True) + "\", SOLVERELHelperClass.GetImageMap(False) + "/")
            sMap = sMap.ToLower
            boolImage = False
            For Each strExtension In strExt
                If sMap.IndexOf(strExtension) > 0 Then
                    boolImage = True
                    Exit For
                End If
            Next
            If strValue = sMap Then
                sb.Append("<option selected >" + sMap + "</option>")
            Else
                sb.Append("<option>" + sMap + "</option>")
            End If
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Emits a toggle checkbox named strName plus "But" first. Its inline script inverts the
    ''' checked state of every element named strName in the page's first form. All item checkboxes
    ''' share the same name and id.
    ''' </summary>
    Private Function MakeCheckBoxList(ByVal strSql As String, ByVal strName As String, ByVal strValue As String) As String

        Dim db As New SOLVERELDatabase(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        Dim supply As SOLVERELSupplier
        Dim row As Collection
        Dim sb As New StringBuilder
        db.OpenConnection(False)
        strSql = SOLVERELHelperClass.ProcessSQL(strSql, False, False)

        supply = db.ExecuteSupply(strSql, True)
        sb.Append("<input type=""checkbox"" name=""" + strName + "But"" id=""" + strName + "But"" onclick='javascript:for (i=0; i<document.forms[0]." + strName + ".length; i++){ document.forms[0]." + strName + "[i].checked=!document.forms[0]." + strName + "[i].checked };' >(De)selecteer alle items<br />")
        Do While supply.Read
            row = supply.GetCurrentRowAsLookup
            ' Checking uses a substring test on strValue. With strValue "12,3", rows with values
            ' "1", "2", "12" and "3" are all checked.
            If strValue.Contains(CStr(row("Value"))) Then
                sb.Append("<input type=""CHECKBOX"" checked name=""" + strName + """ id=""" + strName + """ value=""" & HttpUtility.HtmlEncode(row("Value")) & """ >")

            Else
                sb.Append("<input type=""CHECKBOX"" name=""" + strName + """ id=""" + strName + """ value=""" & HttpUtility.HtmlEncode(row("Value")) & """ >")
            End If
            sb.Append(HttpUtility.HtmlEncode(row("Display")) & "<br />")
        Loop
        db.CloseConnection(True)
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Renders the query result as a table, taking the header from the first row's column names.
    ''' Underscores become spaces and each word is title-cased, so "first_name" becomes "First
    ''' Name". With no rows it returns "", with neither table nor &lt;hr&gt;.
    ''' </summary>
    Public Function MakeListViewer() As String

        Dim sb As New StringBuilder
        Dim db As SOLVERELDatabase
        Dim supply As SOLVERELSupplier
        Dim IsFirstRow As Boolean
        Dim ParameterContainer As SolverelParameterContainer
        Dim Value As String
        Dim teller As Integer
        Dim strSql As String = ""
        strSql = SOLVERELHelperClass.ProcessSQL(ControlSQL, False, False)
        db = SOLVERELHelperClass.GetConnection(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        db.OpenConnection(False)
        supply = db.ExecuteSupply(strSql, True)

        IsFirstRow = True
        teller = 1
        Do While supply.Read
            ParameterContainer = supply.GetCurrentRow
            If IsFirstRow Then
                sb.Append("<table><tr>")
                ' When a hyperlink is set, column 1 becomes the link target and column 2 the link
                ' text. Headers therefore start at column 2, so the header count matches the cell
                ' count: one link cell plus columns 3 onward. The "NULL" check here is
                ' case-sensitive.
                If ControlHyperlink.Length > 0 And ControlHyperlink <> "NULL" Then
                    teller = 2
                Else
                    teller = 1
                End If
                Do While teller <= ParameterContainer.GetItemCount
                    sb.Append("<th>")
                    sb.Append(System.Globalization.CultureInfo.CurrentUICulture.TextInfo.ToTitleCase(ParameterContainer.GetItemName(teller).Replace("_", " ")))
                    sb.Append("</th>")
                    teller += 1
                Loop
                sb.Append("</tr>")
                IsFirstRow = False
            End If
            sb.Append("<tr>")
            If ControlHyperlink.Length > 0 And ControlHyperlink <> "NULL" Then
                ' The target is ControlHyperlink with the HTML-encoded first column appended
                ' directly, so ControlHyperlink must end where the key belongs, for example in
                ' "page.aspx?id=".
                sb.Append("<td><a href=""" + ControlHyperlink + HttpUtility.HtmlEncode(ParameterContainer.GetItemValue(ParameterContainer.GetItemName(1))) + """ >" + HttpUtility.HtmlEncode(ParameterContainer.GetItemValue(ParameterContainer.GetItemName(2))) + "</a></td>")
                teller = 3
            Else
                teller = 1
            End If
            Do While teller <= ParameterContainer.GetItemCount
                sb.Append("<td>")
                Value = ParameterContainer.GetItemValue(ParameterContainer.GetItemName(teller))
                ' Values equal to "NULL" in any case render as a non-breaking space, which keeps
                ' the cell visible.
                If Value.ToUpper = "NULL" Then
                    sb.Append("&nbsp;")
                Else
                    sb.Append(HttpUtility.HtmlEncode(Value))
                End If
                sb.Append("</td>")
                teller += 1
            Loop
            sb.Append("</tr>")
        Loop
        If Not IsFirstRow Then
            sb.Append("</table>" & vbCrLf)
            sb.Append("<hr>")
        End If
        db.CloseConnection(True)
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Groups rows by their first column and emits a header template whenever that value changes,
    ''' compared case-insensitively with the previous row. Rows of one group must be adjacent, or
    ''' the header repeats. Each template goes through the current row's ProcessStatement.
    ''' </summary>
    Public Function MakeBulletListviewer() As String

        Dim sb As New StringBuilder
        Dim strSql As String
        Dim db As SOLVERELDatabase
        Dim supply As SOLVERELSupplier
        Dim IsFirstRow As Boolean = True
        Dim ParameterContainer As SolverelParameterContainer = Nothing
        Dim strOldValue As String
        Dim strGroepHeader As String = "<hr><h4>#groep#</h4><br><ul>"
        Dim strGroepFooter As String = "</ul><hr>"
        Dim strUsersListed As String = "<li>#link#</li>"

        ' Each non-empty HTML field overrides its built-in default: ControlHTMLHeader for the
        ' group header, ControlHTMLFooter for the group footer and ControlHTML for each row.
        If ControlHTMLHeader.Length > 0 Then
            strGroepHeader = ControlHTMLHeader
        End If
        If ControlHTMLFooter.Length > 0 Then
            strGroepFooter = ControlHTMLFooter
        End If
        If ControlHTML.Length > 0 Then
            strUsersListed = ControlHTML
        End If
        strSql = SOLVERELHelperClass.ProcessSQL(ControlSQL, False, False)
        db = SOLVERELHelperClass.GetConnection(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        db.OpenConnection(False)
        supply = db.ExecuteSupply(strSql, True)
        ' Starting sentinel for the group comparison, so the first row normally opens a header.
        strOldValue = "Groepsnaam"
        sb.Append("<div class=""row"" >")
        Do While supply.Read
            ParameterContainer = supply.GetCurrentRow
            Dim strX As String = ParameterContainer.GetItemValue(ParameterContainer.GetItemName(1))
            If strX.ToLower <> strOldValue.ToLower Then
                ' A footer closes the previous group before the next header opens. The last
                ' group's footer is added after the loop, using the last row's values.
                If Not IsFirstRow Then
                    sb.Append(ParameterContainer.ProcessStatement(strGroepFooter, False))
                End If
                sb.Append(ParameterContainer.ProcessStatement(strGroepHeader, False))
                strOldValue = strX
            End If
            IsFirstRow = False
            sb.Append(ParameterContainer.ProcessStatement(strUsersListed, False))
        Loop
        If Not IsFirstRow Then
            sb.Append(ParameterContainer.ProcessStatement(strGroepFooter, False))
        End If
        sb.Append("</div>")
        db.CloseConnection(True)
        ' Removes every case-sensitive occurrence of "NULL" across the whole output, including
        ' inside data. For example, "NULLIFY" becomes "IFY".
        sb.Replace("NULL", "")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Lists every column of every row as a name/value table row, using the same title-cased names
    ''' as MakeListViewer. Columns whose value is "NULL" in any case are skipped. Several rows are
    ''' concatenated into one table with no separator between them.
    ''' </summary>
    Public Function MakeDetailviewer() As String

        Dim sb As New StringBuilder
        Dim strSql As String
        Dim db As SOLVERELDatabase
        Dim supply As SOLVERELSupplier
        Dim ParameterContainer As SolverelParameterContainer
        Dim Value As String
        Dim teller As Integer
        strSql = SOLVERELHelperClass.ProcessSQL(ControlSQL, False, False)
        db = SOLVERELHelperClass.GetConnection(System.Configuration.ConfigurationManager.AppSettings(ControlConnectionString))
        db.OpenConnection(False)
        supply = db.ExecuteSupply(strSql, True)
        sb.Append("<table class='table table-hover'><tbody>")
        Dim rowtemplate As String
        Dim boolNoRows As Boolean = True
        Do While supply.Read
            boolNoRows = False
            ParameterContainer = supply.GetCurrentRow
            teller = 1
            Do While teller <= ParameterContainer.GetItemCount
                rowtemplate = "<tr><td>#name#</td><td>#value#</td></tr>"
                Value = ParameterContainer.GetItemValue(ParameterContainer.GetItemName(teller))
                If Value.ToUpper <> "NULL" Then
                    sb.Append(rowtemplate.Replace("#value#", HttpUtility.HtmlEncode(Value)).Replace("#name#", System.Globalization.CultureInfo.CurrentUICulture.TextInfo.ToTitleCase(ParameterContainer.GetItemName(teller).Replace("_", " "))))
                End If
                teller += 1
            Loop
        Loop
        sb.Append("</tbody></table>")
        ' With no rows, the empty table is still returned, followed by a fixed notice heading, so
        ' the caller always gets non-empty HTML.
        If boolNoRows Then
            sb.Append("<h2>Geen gegevens gevonden, mogelijk vanwege autorisatiebeperkingen</h2>")
        End If
        db.CloseConnection(True)
        Return sb.ToString
    End Function


End Class
End Namespace
