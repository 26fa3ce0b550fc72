Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace FenteRio
Public Class SOLVERELMatrixPresentation
    ''' <summary>
    ''' Comma-joined "[V&lt;id&gt;H&lt;id&gt;]" keys filled by BuildCellsList. CreateCell tests
    ''' membership with Contains, and the closing bracket keeps "[V1H2]" from matching inside
    ''' "[V1H23]".
    ''' </summary>
    Protected strCells As String
    ''' <summary>
    ''' Every HTML fragment this class emits goes into this collection, so SetControls must run
    ''' before SetHeader, BuildHeader, CreateRowElement or SetFooter.
    ''' </summary>
    Protected Controls As ControlCollection
    ''' <summary>
    ''' GetOptions reads this prebuilt list of option tags, so it must hold text before GetOptions
    ''' is called.
    ''' </summary>
    Protected objSBOption As StringBuilder
    ''' <summary>
    ''' When True, each cell text comes from the t_connector query. When False, every cell gets "X",
    ''' which still only shows if the pair's key is in strCells.
    ''' </summary>
    Protected blnDisplayDetailAssociation As Boolean = True
    Protected verticals As String
    Protected blnCheckBox As Boolean = True
    ''' <summary>
    ''' Comma-separated column ids. CreateRowElement splits this list again for every row, so the
    ''' cells follow the order of this list.
    ''' </summary>
    Protected horizontals As String
    ''' <summary>
    ''' Only read back through Script.
    ''' </summary>
    Protected oSB As New Text.StringBuilder
    ''' <summary>
    ''' CreateRowElement sets this and strVertical_id for the cell in progress, and CreateCell
    ''' builds its lookup key from both.
    ''' </summary>
    Protected strHorizontal_id As String
    Protected strVertical_id As String
    ''' <summary>
    ''' Behaves exactly like SetHorizontals: only the column ids are replaced.
    ''' </summary>
    Public Sub SetElements(oH As String)
        horizontals = oH
    End Sub
    Public Sub SetVerticalsAndHorizontals(oV As String, oH As String)
        verticals = oV
        horizontals = oH
    End Sub
    Public Sub SetHorizontals(oH As String)
        horizontals = oH
    End Sub

    Public ReadOnly Property Script() As String
        Get
            Return oSB.ToString
        End Get
    End Property

    Public Sub SetControls(objC As ControlCollection)
        Controls = objC
    End Sub
    ''' <summary>
    ''' Closes the table opened by SetHeader. The expected order is SetHeader, BuildHeader, the
    ''' CreateRowElement calls, then SetFooter.
    ''' </summary>
    Protected Sub SetFooter()
        Controls.Add(New LiteralControl("</table><br />"))
    End Sub

    Protected Sub SetHeader()
        Controls.Add(New LiteralControl("<table class='table table-bordered  table-striped table-condensed' >"))
    End Sub

    ''' <summary>
    ''' Writes one row: an encoded title cell, then one cell per entry in horizontals whose id does
    ''' not contain "-999". BuildCellsList must already have run, because CreateCell reads strCells.
    ''' </summary>
    Protected Sub CreateRowElement(vertical_id As String, title As String)
        Controls.Add(New LiteralControl("<tr>"))
        Controls.Add(New LiteralControl("<td width='33%'>" & System.Web.HttpUtility.HtmlEncode(title) & "</td>"))
        strVertical_id = vertical_id.Trim
        ' An empty horizontals string splits into one empty entry. It fails TryParse and becomes
        ' -1 in the query.
        Dim arrH() As String = horizontals.Split(",")

        For Each strID In arrH
            strHorizontal_id = strID.Trim
            ' Ids containing "-999" produce no cell at all, so a row can have fewer cells than the
            ' header has columns.
            If strHorizontal_id.IndexOf("-999") = -1 Then
                If blnDisplayDetailAssociation Then
                    Dim lngVertical As Long
                    Dim lngHorizontal As Long
                    ' A non-numeric id becomes -1, so only Long values are written into the SQL
                    ' text below.
                    If Not Long.TryParse(strVertical_id, lngVertical) Then lngVertical = -1
                    If Not Long.TryParse(strHorizontal_id, lngHorizontal) Then lngHorizontal = -1
                    ' The UNION also finds the connector stored in the reverse direction and
                    ' writes its key with V and H swapped. For vertical 5 and horizontal 9, a row
                    ' with start 5/end 9 and a row with start 9/end 5 both give "[V5H9]".
                    Dim strSql As String = "SELECT '[V'  +  cast([start_object_id] as varchar(10))  +  'H'  +  cast([end_object_id] as varchar(10))  +  ']' as sleutels, [connector_type] as weergave FROM t_connector WHERE start_object_id = " & lngVertical.ToString & "  AND end_object_id  = " & lngHorizontal.ToString & " "
                    strSql &= " UNION SELECT '[V'  +  cast([end_object_id] as varchar(10))  +  'H'  +  cast([start_object_id] as varchar(10))  +  ']' as sleutels, [connector_type] as weergave FROM t_connector WHERE end_object_id = " & lngVertical.ToString & "  AND start_object_id  = " & lngHorizontal.ToString & "  "

                    Dim objDataItem As SolverelParameterContainer = ASPControlFactory.Statement2SingleRow(strSql, System.Configuration.ConfigurationManager.AppSettings("eap_connection"))
                    ' The connector_type value is only the cell text. Whether it appears still
                    ' depends on strCells.
                    CreateCell(objDataItem.GetItemValue("weergave"))
                Else
                    CreateCell("X")
                End If
            End If

        Next
        Controls.Add(New LiteralControl("</tr>"))
    End Sub
    ''' <summary>
    ''' Reads every remaining supplier row and appends its Sleutels value plus a comma. For keys
    ''' "[V1H2]" and "[V3H4]" this gives "[V1H2],[V3H4],".
    ''' </summary>
    Protected Sub BuildCellsList(objSupplier As SOLVERELSupplier)
        Dim sbCells As New StringBuilder
        Dim objDataItem As SolverelParameterContainer
        Do While objSupplier.Read
            objDataItem = objSupplier.GetCurrentRow

            sbCells.Append(objDataItem.GetItemValue("Sleutels") & ",")
        Loop
        strCells = sbCells.ToString

    End Sub
    ''' <summary>
    ''' Marks the option whose value begins with strValue as selected. The match is on a text
    ''' prefix, so "1" also marks value='10'.
    ''' </summary>
    Protected Function GetOptions(strValue As String) As String
        Dim strOption As String = objSBOption.ToString
        ' An empty value returns the list unchanged.
        If strValue.Length > 0 Then
            strOption = strOption.Replace(" value='" & strValue, " selected value='" & strValue)
        End If
        Return strOption
    End Function
    ''' <summary>
    ''' Adds one empty corner header cell, then one header cell per supplier row, read until the
    ''' supplier is exhausted.
    ''' </summary>
    Protected Sub BuildHeader(objSupplier As SOLVERELSupplier)
        Controls.Add(New LiteralControl(" <thead class=""thead-dark""><tr><th>&nbsp;</th>"))
        Dim objDataItem As SolverelParameterContainer
        Do While objSupplier.Read
            objDataItem = objSupplier.GetCurrentRow
            ' The <br> tags are inserted after encoding, so they stay markup. "Order_Line item"
            ' shows on three lines.
            Controls.Add(New LiteralControl("<th>" & System.Web.HttpUtility.HtmlEncode(objDataItem.GetItemValue("Title")).Replace("_", "<br>").Replace(" ", "<br>") & "</th>"))

        Loop
        Controls.Add(New LiteralControl("</tr></thead>"))
    End Sub
    ''' <summary>
    ''' Shows strWaarde only when the current vertical/horizontal pair is listed in strCells, and
    ''' "--" otherwise.
    ''' </summary>
    Private Sub CreateCell(strWaarde As String)
        Dim strVHKey As String = "[V" & strVertical_id & "H" & strHorizontal_id & "]"
        Controls.Add(New LiteralControl("<td align='center' >"))
        If strCells.Contains(strVHKey) Then
            Controls.Add(New LiteralControl(strWaarde))
        Else
            Controls.Add(New LiteralControl("--"))
        End If

        Controls.Add(New LiteralControl("</td>"))

    End Sub

    Public Sub New()
    End Sub
    Public Property DisplayDetailAssociation As Boolean
        Get
            Return blnDisplayDetailAssociation
        End Get
        Set(value As Boolean)
            blnDisplayDetailAssociation = value
        End Set
    End Property
End Class
End Namespace
