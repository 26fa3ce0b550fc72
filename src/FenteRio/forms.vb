Imports FenteRio.FenteRio
Imports System.Text
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.IO
Namespace FenteRio
''' <summary>
''' Turns the rows of a control's SQL query into HTML, RTF, tab-separated or XML output.
''' VerwerkReport or ReportControls2Text loads the rows into objSupplier, and each Report* method
''' then walks that cursor with Read until Read returns False.
''' </summary>
Public Class HTMLReport

    ''' <summary>
    ''' Cursor shared by all Report* methods. VerwerkReport or ReportControls2Text must load it
    ''' before any renderer runs, because the renderers only read it and never query by themselves.
    ''' </summary>
    Private objSupplier As SOLVERELSupplier
    ''' <summary>
    ''' Only ReportHtml uses this: when it is set, each row is passed to Control2Meta. It stays
    ''' Nothing when the parameterless constructor is used.
    ''' </summary>
    Private objForm As FormFactory2018
    ''' <summary>
    ''' Must be set before VerwerkReport or ReportHtml runs. Those methods read its type, SQL,
    ''' connection key and HTML templates.
    ''' </summary>
    Public Property Control As SOLVERELControl


    Public Sub New()
    End Sub
    Public Sub New(ByVal oForm As FormFactory2018)
        objForm = oForm
    End Sub

    ''' <summary>
    ''' Runs the control's SQL and returns the output of the renderer chosen by ControlType,
    ''' compared in upper case. A type not listed returns an empty string. objPC is read only in the
    ''' RTF case.
    ''' </summary>
    Public Function VerwerkReport(ByRef objPC As SolverelParameterContainer) As String
        Dim objD As SOLVERELDatabase
        Dim sbRep As New StringBuilder
        Dim strSQL As String = SOLVERELHelperClass.ProcessSQL(Control.GetControlSQL(), False, False)

        ' ControlConnectionString holds the name of an appSettings key; the value stored under
        ' that key is what goes to GetConnection.
        objD = SOLVERELHelperClass.GetConnection(System.Configuration.ConfigurationManager.AppSettings(Control.ControlConnectionString))
        objD.OpenConnection(False)
        Try
            ' Only the mailmerge XML type passes False as the second ExecuteSupply argument; every
            ' other type passes True. ReportMailmergeXML later reads this cursor as a DataSet.
            If (Control.ControlType.ToUpper = "MAILMERGE XMLREPORT") Then
                objSupplier = objD.ExecuteSupply(strSQL, False)
            Else
                objSupplier = objD.ExecuteSupply(strSQL, True)
            End If
            Select Case Control.ControlType.ToUpper
                Case "LIST REPORT"
                    sbRep.Append(ReportList())
                Case "GROUP REPORT"
                    sbRep.Append(ReportGroupList())
                Case "DOUBLE GROUP REPORT"
                    sbRep.Append(ReportDoubleGroupList())
                ' Several type names share one renderer. HTML LIST REPORT below uses the same list
                ' renderer but without the header row.
                Case "TEMPLATE REPORT", "HTML HTML REPORT"
                    sbRep.Append(ReportHtml())
                Case "HTML LIST REPORT"
                    sbRep.Append(ReportList(False))
                Case "LABEL REPORT", "HTML LABEL REPORT"
                    sbRep.Append(ReportLabel())
                Case "DETAIL REPORT", "HTML DETAIL REPORT"
                    sbRep.Append(ReportDetail())
                Case "MAILMERGE REPORT"
                    sbRep.Append(ReportMailmerge())
                Case "MAILMERGE XMLREPORT"
                    sbRep.Append(ReportMailmergeXML())
                Case "RTF REPORT"
                    ' formtitle selects the template file app_data/<formtitle>.rtf, and webformid
                    ' selects the controls embedded in it.
                    sbRep.Append(ReportRTF(objPC.GetItemValue("formtitle"), objPC.GetItemValue("webformid")))
            End Select
        Finally
            ' Finally closes the connection even when a renderer throws. The exception still
            ' reaches the caller.
            objD.CloseConnection(False)
        End Try
        Return sbRep.ToString

    End Function
    ''' <summary>
    ''' Replaces each #controlname# placeholder in strText with the rendered output of one control
    ''' of form strFormId, where the controls come from the sql_makecontrols query. Only HTML LIST,
    ''' DETAIL and LABEL types render; any other type empties its placeholder. Example: a control
    ''' "Orders" of type HTML LIST REPORT turns "#orders#" into a table with no header row.
    ''' </summary>
    Public Function ReportControls2Text(ByVal strText As String, ByVal strFormId As String, blnRTF As Boolean) As String
        Dim strRes As String = ""
        Dim strSQL2 As String
        Dim strSQL As String = System.Configuration.ConfigurationManager.AppSettings("sql_makecontrols")
        Dim objSP As SOLVERELSupplier
        Dim objSPControl As SOLVERELSupplier

        ' The form id is put into the SQL text before ProcessSQL runs.
        strSQL = strSQL.Replace("#webformid#", strFormId)

        strSQL = SOLVERELHelperClass.ProcessSQL(strSQL, False, False)
        ' Opens its own connection with the default constructor, separate from the one in
        ' VerwerkReport.
        Dim objD As New SOLVERELDatabase
        Dim strControl As String

        objD.OpenConnection(False)
        objSP = objD.ExecuteSupply(strSQL, True)
        While objSP.Read
            Dim objPC As SolverelParameterContainer = objSP.GetCurrentRow
            strSQL2 = SOLVERELHelperClass.ProcessSQL(objPC.GetItemValue("ControlSQL"), False, False)
            objSPControl = objD.ExecuteSupply(strSQL2, True)
            ' Overwrites the shared cursor with each control's rows. When ReportRTF calls this
            ' method, it has already finished its own row loop.
            objSupplier = objSPControl
            Select Case objPC.GetItemValue("ControlType").ToUpper
                Case "HTML LIST REPORT"
                    strRes = ReportList(False)
                Case "HTML DETAIL REPORT"
                    strRes = ReportDetail()
                Case "HTML LABEL REPORT"
                    strRes = ReportLabel()
                Case Else
                    strRes = ""
            End Select
            ' The control name is lower-cased and String.Replace is case-sensitive, so
            ' placeholders in the text only match when written in lower case.
            strControl = "#" & objPC.GetItemValue("ControlName").ToLower & "#"
            strText = strText.Replace(strControl, strRes)

        End While

        objD.CloseConnection(True)
        ' Converts the renderers' HTML into RTF control words: row ends become \par, cell ends
        ' become \tab, and the remaining tags are dropped. The combined "</TD></TR>" must be
        ' replaced before "</TR>" and "</TD>" alone; otherwise a row end would become a tab
        ' followed by a break. Only the upper-case tags these renderers emit are matched.
        If (blnRTF) Then
            strText = strText.Replace("</TH></TR>", vbCrLf & " \par ")
            strText = strText.Replace("</TD></TR>", vbCrLf & " \par ")
            strText = strText.Replace("</TR>", vbCrLf & " \par ")
            strText = strText.Replace("</TD>", " \tab ")
            strText = strText.Replace("</TH>", " \tab ")

            strText = strText.Replace("<TABLE>", "")
            strText = strText.Replace("</TABLE>", "")
            strText = strText.Replace("<TH>", "")
            strText = strText.Replace("<TR>", "")
            strText = strText.Replace("<TD>", "")
            ' The label renderer separates values with <BR> and closes with </P>, so both become
            ' RTF line breaks.
            strText = strText.Replace("<BR>", " \par ")
            strText = strText.Replace("</P>", " \par ")
            strText = strText.Replace("<P>", "")
        End If
        Return strText

    End Function
    ''' <summary>
    ''' Writes every row as a tab-separated line into a new .xls file under upload and returns an
    ''' HTML download link to it. The first line holds the column names, taken from the first row.
    ''' With no rows the file is empty, but the link is still returned.
    ''' </summary>
    Public Function ReportMailmerge() As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim strLine As String
        Dim strItemName As String
        Dim intI As Integer
        Dim blnFirst As Boolean
        Dim objPC As SolverelParameterContainer
        Dim strFileName As String
        Dim strfilePath As String
        ' The GUID in "N" format (32 hex digits) makes the name unique per call. The relative path
        ' is mapped against the current request.
        strFileName = "upload/download" & Guid.NewGuid().ToString("N") & ".xls"
        strfilePath = HttpContext.Current.Server.MapPath(strFileName)
        Dim fsTextSource As StreamWriter = File.CreateText(strfilePath)

        blnFirst = True

        While objSupplier.Read
            objPC = objSupplier.GetCurrentRow()
            If (blnFirst) Then
                strLine = ""
                intI = 1
                ' Columns are 1-based, so the loop runs intI from 1 to GetItemCount inclusive.
                While (Not intI > objPC.GetItemCount())
                    If (intI > 1) Then
                        strLine = strLine + vbTab
                    End If
                    strItemName = objPC.GetItemName(intI)
                    strLine = strLine + strItemName
                    intI = intI + 1
                End While
                fsTextSource.WriteLine(strLine)
                blnFirst = False
            End If

            strLine = ""
            intI = 1
            While (Not intI > objPC.GetItemCount())
                If (intI > 1) Then
                    strLine = strLine + vbTab
                End If
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                ' The text "NULL" in any case becomes an empty field. Example: the values Jan,
                ' NULL, 5 give "Jan<tab><tab>5".
                If (strValue.ToUpper = "NULL") Then
                    strLine = strLine & ""
                Else
                    strLine = strLine + strValue
                End If
                intI = intI + 1
            End While
            fsTextSource.WriteLine(strLine)
        End While
        fsTextSource.Close()
        sbRep.Append("<A HREF=""" & strFileName & """ download target='_blank' >Download bestand</A>" & vbCrLf)
        Return sbRep.ToString

    End Function
    ''' <summary>
    ''' Fills the RTF template app_data/&lt;strTitel&gt;.rtf with query values and embedded
    ''' controls, and writes the result to upload/&lt;guid&gt;.rtf. Depending on toonrtflink it then
    ''' returns a link or redirects to the file. If the template is missing or any step throws, it
    ''' returns a message text instead.
    ''' </summary>
    Public Function ReportRTF(ByVal strTitel As String, ByVal strFormid As String) As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim objPC As SolverelParameterContainer
        Dim strDest As String
        Dim strSource As String
        Dim fsTextDest As StreamWriter = Nothing
        Dim frSourceText As StreamReader
        Dim strFileNameDest As String
        Dim strFileNameSource As String
        Dim strGuid As String
        strFileNameSource = HttpContext.Current.Server.MapPath("app_data/" & strTitel & ".rtf")

        ' IsInFolder turns down a title that resolves outside app_data, such as one starting with
        ' "..\". Both that case and a missing file return the mapped path followed by the
        ' not-found text.
        If (Not IsInFolder(strFileNameSource, HttpContext.Current.Server.MapPath("app_data")) OrElse Not File.Exists(strFileNameSource)) Then
            sbRep.Append(strFileNameSource & " NIET gevonden")
            Return sbRep.ToString
        End If
        strGuid = Guid.NewGuid().ToString("N")
        strFileNameDest = "upload/" & strGuid & ".rtf"

        Try
            frSourceText = New StreamReader(strFileNameSource)
            strSource = frSourceText.ReadToEnd
            frSourceText.Close()

            strDest = HttpContext.Current.Server.MapPath(strFileNameDest)
            fsTextDest = File.CreateText(strDest)

            While objSupplier.Read
                objPC = objSupplier.GetCurrentRow()
                ' "@@" in a template is an alternative spelling of "#", so "@@naam@@" becomes the
                ' placeholder "#naam#".
                strSource = strSource.Replace("@@", "#")
                ' Every row replaces into the same text. Once the first row has filled a
                ' placeholder, later rows find nothing left to replace, so each column shows the
                ' first row's value. Column names must match the placeholders' case exactly.
                For i As Integer = 1 To objPC.GetItemCount
                    strValue = SOLVERELHelperClass.NullIsEmpty(objPC.GetItemValue(objPC.GetItemName(i)))
                    strSource = strSource.Replace("#" & objPC.GetItemName(i) & "#", strValue)
                Next
            End While
            ' Controls are inserted after the row values, with blnRTF True so that their table
            ' markup is turned into RTF.
            strSource = ReportControls2Text(strSource, strFormid, True)
            ' Replaces that character sequence with the euro sign plus a space. The lines after it
            ' map HTML paragraph, list and &nbsp; leftovers in the values to RTF breaks or spaces.
            strSource = strSource.Replace("â‚¬", "€ ")
            strSource = strSource.Replace("<BR>", " \par ")
            strSource = strSource.Replace("</p>", " \par ")
            strSource = strSource.Replace("<p>", " ")
            strSource = strSource.Replace("<li>", "* ")
            strSource = strSource.Replace("</li>", " \par ")
            strSource = strSource.Replace("<ul>", " ")
            strSource = strSource.Replace("</ul>", " ")
            strSource = strSource.Replace("&nbsp;", " ")
            ' "-999," is replaced before "-999" so that no comma is left behind.
            strSource = strSource.Replace("-999,", " ")
            strSource = strSource.Replace("-999", " ")
            strSource = strSource.Replace("é", "e")
            fsTextDest.Write(strSource)
            fsTextDest.Close()

        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
            sbRep.Append("Foutmelding " & ex.Message)
            Return sbRep.ToString
        Finally
            ' Closes the writer on the error path too; on success it was already closed, and a
            ' second Close on a StreamWriter has no effect.
            If fsTextDest IsNot Nothing Then fsTextDest.Close()
        End Try
        ' Only the exact value "Ja" shows a link; any other value, or a missing key, redirects.
        ' Redirect with False does not end the request, so the method still returns the empty
        ' text.
        If (ConfigurationManager.AppSettings("toonrtflink") = "Ja") Then
            sbRep.Append("<A HREF=""" & strFileNameDest & """ target='_blank' download >Download bestand</A>" & vbCrLf)
        Else
            HttpContext.Current.Response.Redirect(strFileNameDest, False)
        End If

        Return sbRep.ToString

    End Function
    ''' <summary>
    ''' Returns True only when strPath resolves to a location below strFolder. The trailing
    ''' separator stops a sibling folder such as app_data2 from matching app_data. The comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsInFolder(ByVal strPath As String, ByVal strFolder As String) As Boolean
        Dim strBase As String = Path.GetFullPath(strFolder)
        If (Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString())) Then
            strBase = strBase & Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(strPath).StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Writes the whole result set, schema included, as XML to a unique file under upload and
    ''' returns a download link. It depends on VerwerkReport having loaded the cursor with False for
    ''' this type.
    ''' </summary>
    Public Function ReportMailmergeXML() As String
        Dim sbRep As New StringBuilder
        Dim objDS As Data.DataSet
        Dim strFileName As String
        Dim strfilePath As String
        strFileName = "upload/download" & Guid.NewGuid().ToString("N") & ".xml"
        strfilePath = HttpContext.Current.Server.MapPath(strFileName)
        objDS = objSupplier.GetDataSet
        objDS.WriteXml(strfilePath, Data.XmlWriteMode.WriteSchema)
        sbRep.Append("<A HREF=""" & strFileName & """ target='_blank' download >Download bestand</A>" & vbCrLf)
        Return sbRep.ToString
    End Function

    Public Function ReportList() As String
        ' The parameterless form always includes the header row.
        Return ReportList(True)
    End Function
    ''' <summary>
    ''' Builds one HTML table. When blnHeader is True, the column names from the first row, with
    ''' underscores shown as spaces, form the header row. "NULL" cells become &amp;nbsp;. With no
    ''' rows the result is only the table tags.
    ''' </summary>
    Public Function ReportList(ByVal blnHeader As Boolean) As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim blnFirst As Boolean
        Dim intI As Integer
        blnFirst = True
        sbRep.Append("<TABLE>" & vbCrLf)
        While objSupplier.Read
            Dim objPC As SolverelParameterContainer = objSupplier.GetCurrentRow
            If (blnFirst) Then
                If (blnHeader) Then
                    sbRep.Append("<TR>")
                    For intI = 1 To objPC.GetItemCount
                        sbRep.Append("<TH>")
                        sbRep.Append(objPC.GetItemName(intI).Replace("_", " "))
                        sbRep.Append("</TH>")
                    Next
                    sbRep.Append("</TR>")
                End If
                blnFirst = False
            End If
            sbRep.Append("<TR>")
            For intI = 1 To objPC.GetItemCount
                sbRep.Append("<TD>")
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                If (strValue.ToUpper = "NULL") Then
                    sbRep.Append("&nbsp;")
                Else
                    sbRep.Append(strValue)
                End If
                sbRep.Append("</TD>")
            Next
            sbRep.Append("</TR>")
        End While
        sbRep.Append("</TABLE>")
        Return sbRep.ToString

    End Function
    ''' <summary>
    ''' Column 1 groups the rows. Whenever its value changes (compared case-insensitively), the
    ''' previous table is closed and an H1 heading plus a new table with headers for columns 2
    ''' onward is opened. Rows must come sorted by column 1, or a group appears more than once.
    ''' Example: groups A, a, B give two tables.
    ''' </summary>
    Public Function ReportGroupList() As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim intI As Integer
        Dim blnFirst As Boolean
        Dim objPC As SolverelParameterContainer
        Dim strOldGroup As String
        'First Column is Group
        strOldGroup = "XYZ"
        blnFirst = True
        While objSupplier.Read
            objPC = objSupplier.GetCurrentRow
            strValue = objPC.GetItemValue(objPC.GetItemName(1))
            If (strValue.ToUpper <> strOldGroup.ToUpper) Then
                ' The first group has no previous table to close; every later group closes the one
                ' before it.
                If (Not blnFirst) Then
                    sbRep.Append("</TABLE>")
                Else
                    blnFirst = False
                End If
                strOldGroup = strValue
                sbRep.Append("<H1>" & strOldGroup & "</H1>")
                sbRep.Append("<TABLE CLASS='sortable' ID='list' >" & vbCrLf)
                sbRep.Append("<TR>")
                For intI = 2 To objPC.GetItemCount
                    sbRep.Append("<TH>")
                    sbRep.Append(objPC.GetItemName(intI).Replace("_", " "))
                    sbRep.Append("</TH>")
                Next
                sbRep.Append("</TR>")
            End If
            sbRep.Append("<TR>")
            For intI = 2 To objPC.GetItemCount
                sbRep.Append("<TD VALIGN='top' >")
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                If (strValue.ToUpper = "NULL") Then
                    sbRep.Append("&nbsp;")
                Else
                    sbRep.Append(strValue)
                End If
                sbRep.Append("</TD>")
            Next
            sbRep.Append("</TR>")
        End While
        ' Closes the last group's table.
        sbRep.Append("</TABLE>")
        Return sbRep.ToString

    End Function

    ''' <summary>
    ''' Works like ReportGroupList but with a key of two columns: a change in column 1 or column 2
    ''' starts H1/H2 headings and a new table for columns 3 onward. Here the comparison is
    ''' case-sensitive. Example: the rows (A,x) and (A,y) give two tables, both headed A.
    ''' </summary>
    Public Function ReportDoubleGroupList() As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim intI As Integer
        Dim blnFirst As Boolean
        Dim objPC As SolverelParameterContainer
        Dim strOldGroup1 As String
        Dim strOldGroup2 As String
        'First two Columns are Groups
        strOldGroup1 = "XYZ"
        strOldGroup2 = "XYZ"
        blnFirst = True
        While objSupplier.Read
            objPC = objSupplier.GetCurrentRow
            If (objPC.GetItemValue(objPC.GetItemName(1)) <> strOldGroup1 Or objPC.GetItemValue(objPC.GetItemName(2)) <> strOldGroup2) Then
                If (Not blnFirst) Then
                    sbRep.Append("</TABLE>")
                Else
                    blnFirst = False
                End If
                strOldGroup1 = objPC.GetItemValue(objPC.GetItemName(1))
                strOldGroup2 = objPC.GetItemValue(objPC.GetItemName(2))
                sbRep.Append("<H1>" & strOldGroup1 & "</H1><H2>" & strOldGroup2 & "</H2>")
                sbRep.Append("<TABLE CLASS='sortable' ID='list' >" & vbCrLf)
                sbRep.Append("<TR>")
                For intI = 3 To objPC.GetItemCount
                    sbRep.Append("<TH>")
                    sbRep.Append(objPC.GetItemName(intI).Replace("_", " "))
                    sbRep.Append("</TH>")
                Next
                sbRep.Append("</TR>")
            End If
            sbRep.Append("<TR>")
            For intI = 3 To objPC.GetItemCount
                sbRep.Append("<TD VALIGN='top' >")
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                If (strValue.ToUpper = "NULL") Then
                    sbRep.Append("&nbsp;")
                Else
                    sbRep.Append(strValue)
                End If
                sbRep.Append("</TD>")
            Next
            sbRep.Append("</TR>")
        End While
        sbRep.Append("</TABLE>")
        Return sbRep.ToString
    End Function

    Public Function ReportHtml() As String
        Dim strResult As String
        Dim strReportResult As String = ""
        Dim strHtml As String = ""
        Dim i As Integer
        While objSupplier.Read()
            Dim objPC As SolverelParameterContainer = objSupplier.GetCurrentRow
            ' Called on each row before Control2Meta and before its values are read into the
            ' template.
            objPC.ProcessHTML()
            If (Not IsNothing(objForm)) Then
                objForm.Control2Meta(objPC)
            End If
            ' The template is fetched again for each row, so every row starts from an unfilled
            ' copy.
            strReportResult = IIf(Control.ControlHTML.Length > 10, Control.ControlHTML, Control.ControlTypeTemplate)
            strReportResult = strReportResult.Replace("@@", "#")
            For i = 1 To objPC.GetItemCount
                strResult = SOLVERELHelperClass.NullIsEmpty(objPC.GetItemValue(objPC.GetItemName(i)))
                strReportResult = strReportResult.Replace("#" & objPC.GetItemName(i) & "#", strResult)
            Next
            strHtml = strHtml & strReportResult
        End While
        ' No output means no header or footer. Example: zero rows returns "" even when both
        ' templates are set.
        If (strHtml.Length = 0) Then
            Return ""
        Else
            Return IIf(Control.ControlHTMLHeader.Length > 10, Control.ControlHTMLHeader, Control.ControlTypeHeader) + strHtml + IIf(Control.ControlHTMLFooter.Length > 10, Control.ControlHTMLFooter, Control.ControlTypeFooter)
        End If

    End Function

    ''' <summary>
    ''' Gives each row its own two-column table: the column name with underscores as spaces, then
    ''' the value, with "NULL" shown as &amp;nbsp;.
    ''' </summary>
    Public Function ReportDetail() As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim intI As Integer
        While objSupplier.Read
            Dim objPC As SolverelParameterContainer = objSupplier.GetCurrentRow
            sbRep.Append("<TABLE>")
            For intI = 1 To objPC.GetItemCount
                sbRep.Append("<TR><TD> ")
                sbRep.Append(objPC.GetItemName(intI).Replace("_", " ") & "</TD>")
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                If (strValue.ToUpper = "NULL") Then
                    strValue = "&nbsp;"
                End If
                sbRep.Append("<TD>" & strValue & "</TD></TR>" & vbCrLf)
            Next
            sbRep.Append("</TABLE>")
        End While
        Return sbRep.ToString
    End Function


    ''' <summary>
    ''' Puts all values of all rows one after another, each followed by &lt;BR&gt;. Every row opens
    ''' with &lt;P&gt;, and a single &lt;/P&gt; is added at the end.
    ''' </summary>
    Public Function ReportLabel() As String
        Dim sbRep As New StringBuilder
        Dim strValue As String
        Dim intI As Integer
        While objSupplier.Read()
            Dim objPC As SolverelParameterContainer = objSupplier.GetCurrentRow
            intI = 1
            sbRep.Append("<P>")
            While Not intI > objPC.GetItemCount
                strValue = objPC.GetItemValue(objPC.GetItemName(intI))
                If (strValue.ToUpper = "NULL") Then
                    sbRep.Append("&nbsp;")
                Else
                    sbRep.Append(strValue)
                End If
                sbRep.Append("<BR>")
                intI = intI + 1
            End While
        End While
        sbRep.Append("</P>")
        Return sbRep.ToString
    End Function
End Class

''' <summary>
''' Builds nested HTML list markup for a named menu in strStaticMenu. Each item fills a line
''' template whose #link#, #title#, #helptext#, #class# and #target# placeholders are replaced from
''' menu data and the settings below.
''' </summary>
Public Class MenuFactory

    Protected Menu As System.Web.UI.WebControls.Menu

    ''' <summary>
    ''' Read from the "connectionstring" setting. GetConnection uses the default database
    ''' constructor when it is empty.
    ''' </summary>
    Protected strConnectie As String
    Protected strweblevelid As String
    ''' <summary>
    ''' Holds the markup built so far. Load and ClearStaticMenu reset it, and GetStaticMenu returns
    ''' it.
    ''' </summary>
    Protected strStaticMenu As String
    ''' <summary>
    ''' strRequest is text searched for in each rendered item; when it is found, strClass replaces
    ''' #class# verbatim.
    ''' </summary>
    Protected strRequest As String
    Protected strClass As String
    Protected strTarget As String
    Protected strTemplate As String
    Public Sub SetTarget(ByVal strT As String)
        ' Stores a complete target="..." attribute, which is inserted where #target# stands.
        strTarget = "target=""" & strT & """"
    End Sub
    Public Sub SetTemplate(ByVal strT As String)
        strTemplate = strT
    End Sub
    Public Sub SetRequestClass(ByVal strR As String, ByVal strC As String)
        strRequest = strR
        strClass = strC
    End Sub
    Public Sub New()
        strStaticMenu = ""
        strRequest = ""
        strClass = ""
        strTarget = ""
        strTemplate = ""
        strConnectie = ConfigurationManager.AppSettings("connectionstring")
        strweblevelid = SOLVERELSessionCookie.GetLoginLevel()
        ' The default template overrides the empty value set above. A replacement template set
        ' later must use the same placeholder names.
        strTemplate = "<li><a href=""#link#"" title=""#helptext#"" #class# #target# >#title#</a></li>"
    End Sub
    Private Function GetConnection() As SOLVERELDatabase
        Dim objD As SOLVERELDatabase
        If (strConnectie.Length = 0) Then
            objD = New SOLVERELDatabase
        Else
            objD = New SOLVERELDatabase(strConnectie)
        End If
        Return objD
    End Function
    ''' <summary>
    ''' Clears the menu, runs sql_mainmenu for the given menu name, and renders each returned row as
    ''' an item through the row overload. Errors are logged and swallowed, so the menu built so far
    ''' is kept.
    ''' </summary>
    Public Sub Load(ByVal strName As String)
        Try
            strStaticMenu = ""
            Dim objD As SOLVERELDatabase = GetConnection()
            Dim strSQL As String = ConfigurationManager.AppSettings("sql_mainmenu")
            Dim objSupplier As SOLVERELSupplier
            Dim objPC As SolverelParameterContainer
            strSQL = strSQL.Replace("#menu_name#", strName)
            strSQL = SOLVERELHelperClass.ProcessSQL(strSQL, False, False)
            objD.OpenConnection(False)
            objSupplier = objD.ExecuteSupply(strSQL, True)
            While objSupplier.Read()
                objPC = objSupplier.GetCurrentRow
                LoadMenuItem(objPC)
            End While
            objD.CloseConnection(False)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
    End Sub
    Public Sub ClearStaticMenu()
        strStaticMenu = ""
    End Sub
    Public Function GetStaticMenu() As String
        Return strStaticMenu
    End Function
    ''' <summary>
    ''' Loads one item by id through sql_menudetail, renders it, and then renders its children from
    ''' sql_menuchild by calling itself for each child. The children are wrapped in a single
    ''' &lt;ul&gt;, added only when at least one child exists, and placed after the item's own
    ''' markup.
    ''' </summary>
    Private Sub LoadMenuItem(ByVal strItem As String)
        Try
            Dim objD As SOLVERELDatabase = GetConnection()
            Dim strSQL As String = ConfigurationManager.AppSettings("sql_menudetail")
            Dim objSupplier As SOLVERELSupplier
            Dim objPC As SolverelParameterContainer
            strSQL = strSQL.Replace("#webmenuid#", strItem)
            strSQL = SOLVERELHelperClass.ProcessSQL(strSQL, False, False)
            objD.OpenConnection(False)
            objSupplier = objD.ExecuteSupply(strSQL, True)
            ' Only the first detail row is read.
            objSupplier.Read()
            objPC = objSupplier.GetCurrentRow
            objD.CloseConnection(False)
            Dim strTemp As String = strTemplate
            strTemp = strTemp.Replace("#title#", objPC.GetItemValue("menu_caption"))
            ' Link precedence: a webformid turns #link# into the formmanager URL with ?webformid=,
            ' after which linkname finds no placeholder left. So webformid wins when both are set,
            ' and an item with neither gets "#".
            If (objPC.GetItemValue("webformid").ToUpper <> "NULL" Or objPC.GetItemValue("linkname").ToUpper <> "NULL") Then
                If (objPC.GetItemValue("webformid").ToUpper <> "NULL") Then
                    strTemp = strTemp.Replace("#link#", ConfigurationManager.AppSettings("formmanager") & "?webformid=" & objPC.GetItemValue("webformid"))
                End If
                If (objPC.GetItemValue("linkname").ToUpper <> "NULL") Then
                    strTemp = strTemp.Replace("#link#", objPC.GetItemValue("linkname"))
                End If
            End If
            strTemp = strTemp.Replace("#link#", "#")
            Dim strHelptext As String = objPC.GetItemValue("menu_helptext")
            If (strHelptext.ToUpper <> "NULL") Then
                strTemp = strTemp.Replace("#helptext#", strHelptext)
            Else
                strTemp = strTemp.Replace("#helptext#", "")
            End If
            strTemp = strTemp.Replace("#target#", strTarget)
            ' IndexOf must be greater than 0, so a match at position 0 does not count. With the
            ' default empty strRequest, IndexOf returns 0 and no class is ever applied.
            If strTemp.IndexOf(strRequest) > 0 Then
                strTemp = strTemp.Replace("#class#", strClass)
            Else
                strTemp = strTemp.Replace("#class#", "")
            End If
            strStaticMenu += strTemp
            objD = GetConnection()
            strSQL = ConfigurationManager.AppSettings("sql_menuchild")
            strSQL = strSQL.Replace("#webmenuid#", strItem)
            strSQL = SOLVERELHelperClass.ProcessSQL(strSQL, False, False)
            objD.OpenConnection(False)
            objSupplier = objD.ExecuteSupply(strSQL, True)
            ' Tracks whether the <ul> has been opened, so the list is opened once before the first
            ' child and closed only if it was opened.
            Dim blnFirst As Boolean = True
            While objSupplier.Read()
                If (blnFirst) Then
                    strStaticMenu += "<ul>"
                    blnFirst = False
                End If
                objPC = objSupplier.GetCurrentRow
                LoadMenuItem(objPC.GetItemValue("webmenuid"))
            End While
            If (Not blnFirst) Then
                strStaticMenu += "</ul>"
            End If
            objD.CloseConnection(False)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Renders a single item from a row that Load has already read, with the same link, help text,
    ''' target and class rules but no lookup of children.
    ''' </summary>
    Private Sub LoadMenuItem(ByVal objPC As SolverelParameterContainer)
        Try
            Dim strTemp As String = strTemplate
            strTemp = strTemp.Replace("#title#", objPC.GetItemValue("menu_caption"))
            If (objPC.GetItemValue("webformid").ToUpper <> "NULL" Or objPC.GetItemValue("linkname").ToUpper <> "NULL") Then
                If (objPC.GetItemValue("webformid").ToUpper <> "NULL") Then
                    strTemp = strTemp.Replace("#link#", ConfigurationManager.AppSettings("formmanager") & "?webformid=" & objPC.GetItemValue("webformid"))
                End If
                If (objPC.GetItemValue("linkname").ToUpper <> "NULL") Then
                    strTemp = strTemp.Replace("#link#", objPC.GetItemValue("linkname"))
                End If
            End If
            strTemp = strTemp.Replace("#link#", "#")
            Dim strHelptext As String = objPC.GetItemValue("menu_helptext")
            If (strHelptext.ToUpper <> "NULL") Then
                strTemp = strTemp.Replace("#helptext#", strHelptext)
            Else
                strTemp = strTemp.Replace("#helptext#", "")
            End If
            strTemp = strTemp.Replace("#target#", strTarget)
            ' Same position rule as the id overload: a match at index 0, or an empty strRequest,
            ' leaves #class# empty.
            If strTemp.IndexOf(strRequest) > 0 Then
                strTemp = strTemp.Replace("#class#", strClass)
            Else
                strTemp = strTemp.Replace("#class#", "")
            End If
            strStaticMenu += strTemp
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
    End Sub


End Class
End Namespace
