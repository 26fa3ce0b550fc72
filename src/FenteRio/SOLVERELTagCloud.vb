Imports System.Collections.Generic
Imports System.Web

Namespace FenteRio
Public Class SOLVERELTagCloud

    Protected strSql As String
    Protected strLink As String
    Protected strField As String
    Protected TargetBlank As Boolean = False

    ''' <summary>
    ''' Maps each lowercased tag to its count. The sorted keys make the cloud alphabetical.
    ''' </summary>
    Protected objDict As SortedDictionary(Of String, Int16)

    ''' <summary>
    ''' Placeholders #class#, #url#, #key# and #titel# are filled per tag in ProcessDictionary.
    ''' </summary>
    Protected strTemplate As String = "<a class='#class#' href='#url#' >#titel#</a> "

    Public Sub SetTemplate(Template As String)
        strTemplate = Template
    End Sub
    Sub New(ByVal Sql As String, ByVal Field As String, ByVal Link As String, Optional ByVal IsBlank As Boolean = False)
        strSql = Sql
        strLink = Link
        strField = Field
        TargetBlank = IsBlank
        objDict = New SortedDictionary(Of String, Int16)

    End Sub

    ''' <summary>
    ''' Cookie placeholders are filled in the SQL before it runs, and strField is counted for every
    ''' row. On an error it is logged, and the cloud is built from whatever was counted.
    ''' </summary>
    Public Function Load() As String
        Dim objDB As New SOLVERELDatabase
        Try
            objDB.OpenConnection(False)

            strSql = SOLVERELSessionCookie.ProcessSql(strSql)
            Dim supItems As SOLVERELSupplier = objDB.ExecuteSupply(strSql, True)
            Dim objPara As SolverelParameterContainer

            Do While supItems.Read
                objPara = supItems.GetCurrentRow
                ProcessField(objPara.GetItemValue(strField))
            Loop
            objDB.CloseConnection(True)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        Finally
            objDB.CloseConnection(False)
        End Try

        Return ProcessDictionary()

    End Function
    Private Function ProcessDictionary() As String
        Dim strReturn As String = ""
        Dim strStyle As String
        Try
            For Each k As String In objDict.Keys
                ' Counts map to classes: 1 to tagcloud1, 2–3 to tagcloud2, 4–6 to tagcloud3, 7–10
                ' to tagcloud4, more to tagcloud5.
                Select Case objDict.Item(k)
                    Case 1
                        strStyle = "tagcloud1"
                    Case 2, 3
                        strStyle = "tagcloud2"
                    Case 4, 5, 6
                        strStyle = "tagcloud3"
                    Case 7, 8, 9, 10
                        strStyle = "tagcloud4"
                    Case Else
                        strStyle = "tagcloud5"
                End Select
                ' Tags of zero or one character are skipped, such as the empty entry a trailing
                ' comma produces.
                If k.Length > 1 Then

                    ' The title gets a capital first letter and the rest in lowercase, so "data
                    ' model" shows as "Data model". The link is strLink followed by the tag,
                    ' encoded.
                    Dim strItem As String = strTemplate.Replace("#class#", strStyle).Replace("#url#", HttpUtility.HtmlEncode(strLink & k)).Replace("#key#", HttpUtility.HtmlEncode(k)).Replace("#titel#", HttpUtility.HtmlEncode(k.Substring(0, 1).ToUpper & k.Substring(1).ToLower))
                    If TargetBlank = True Then
                        ' Only applies when the template contains " href=".
                        strItem = strItem.Replace(" href=", " target='_blank' href=")
                    End If

                    strReturn &= strItem
                End If
            Next
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Splits the field on commas and counts each trimmed, lowercased entry, so "SQL, sql,b" gives
    ''' sql 2 and b 1. The field must not be Nothing, since ToLower is called on it.
    ''' </summary>
    Private Sub ProcessField(strVeld As String)
        ' The literal text "null" adds nothing to the cloud.
        If strVeld.ToLower = "null" Then Exit Sub

        Dim arrItems() As String
        Dim strItem As String
        arrItems = strVeld.Split(",")

        For Each strItem In arrItems
            strItem = strItem.ToLower.Trim
            If objDict.ContainsKey(strItem) Then
                objDict.Item(strItem) += 1

            Else
                objDict.Add(strItem, 1)

            End If
        Next
    End Sub

End Class
End Namespace
