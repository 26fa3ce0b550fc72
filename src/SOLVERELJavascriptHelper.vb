' Produces the client-side validation script block for a web form, identified either by a numeric
' webformid or by its form title. MakeJavascripts is the public entry and delegates to
' MakeValidationScript, which opens the database, runs the WEBCONTROL query and returns the script
' text. Any exception yields an empty string.
Imports System
Imports System.Web.UI
Imports System.Configuration
Imports FenteRio.FenteRio
Imports System.Text

Public Class SOLVERELJavascriptHelper

    Public Shared Function MakeJavascripts(strFormid As String) As String
        Return MakeValidationScript(strFormid)
    End Function

    Private Shared Function MakeValidationScript(strFormId As String) As String
        Dim strScript As String
        Dim objDatabase As New SOLVERELDatabase(ConfigurationManager.AppSettings("connectionstring"))
        Try
            Dim intFormId As Integer
            Dim sql As String
            ' An id that parses as Int32 is inserted unquoted. Anything else is matched against
            ' WEBFORM.formtitle through the join, with its quotes doubled.
            If Int32.TryParse(strFormId, intFormId) Then
                sql = $"SELECT * FROM WEBCONTROL WHERE webformid = {strFormId} "
            Else
                sql = $"SELECT * FROM WEBCONTROL, WEBFORM WHERE WEBCONTROL.webformid = WEBFORM.webformid AND  WEBFORM.formtitle = '{SqlText(strFormId)}' "
            End If
            sql = SOLVERELHelperClass.ProcessSQL(sql, False, False)

            objDatabase.OpenConnection(False)

            Dim objSupplier As SOLVERELSupplier = objDatabase.ExecuteSupply(sql, True)

            Dim build As New StringBuilder

            ' valideer() clears earlier messages, then either enables all controls and returns
            ' true or shows the collected messages and returns false. validateForm() submits the
            ' first form only on true. The helper functions it calls are expected to exist on the
            ' page.
            build.Append("<script type='text/javascript' >" + vbCrLf)
            build.Append("function valideer()" + vbCrLf)
            build.Append("{" + vbCrLf)
            build.Append("clearValidatie();" + vbCrLf)
            build.Append("alert('Hoi');" + vbCrLf)
            build.Append("if (getValidatieStatus()==true)" + vbCrLf)
            ' No line break follows the closing brace, so 'else' lands on the same line as '}',
            ' which JavaScript accepts.
            build.Append("  {  enableAllControls(); " + vbCrLf + "    return true;  }")
            build.Append("else" + vbCrLf)
            build.Append("  {  getValidatieMeldingen(); " + vbCrLf + "     return false;  }" + vbCrLf)
            build.Append("}" + vbCrLf)

            build.Append("function validateForm()" + vbCrLf)
            build.Append("{" + vbCrLf)
            build.Append("alert('Hoi2');" + vbCrLf)
            build.Append("   if(valideer()){" + vbCrLf)
            build.Append("     document.forms[0].submit(); }" + vbCrLf)
            build.Append("}" + vbCrLf)

            build.Append("</script>" + vbCrLf)

            objDatabase.CloseConnection(True)

            strScript = build.ToString()
        Catch ex As Exception
            strScript = ""
        End Try
        Return strScript

    End Function
    Private Shared Function VerwerkJavascriptConditie(strControl As String) As String
        strControl = strControl.Replace("[", "document.forms[0].")
        strControl = strControl.Replace("]", ".value")
        ' Only the exact spaced forms are replaced, case-sensitively: ' And ' becomes '&&' and '
        ' Or ' becomes '||' without spaces, and ' = ' becomes ' == '. Text such as 'a=b' or ' AND
        ' ' is left as it is.
        strControl = strControl.Replace(" And ", "&&")
        strControl = strControl.Replace(" Or ", "||")
        strControl = strControl.Replace(" = ", " == ")
        Return strControl
    End Function

    Private Shared Function SqlText(strValue As String) As String
        If strValue Is Nothing Then Return strValue
        Return strValue.Replace("'", "''")
    End Function


End Class
