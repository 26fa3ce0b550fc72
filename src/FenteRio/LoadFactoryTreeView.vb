' Fills a TreeView for the form-factory explorer with lists of records from the WEB tables.
' LoadRootTree adds one root node per list item whose value is found in strElements. On a
' postback, PopulateNode hands a node to LoadPostbackNodes, which picks a query by the node's
' value and passes it to LoadDefaultNode together with DISPLAY and INSERT links to
' FormFactoryExplorer.aspx. Every query filters its text column with a LIKE on strFilter, after
' SqlText has doubled any quotes.
Imports System.Web.UI.WebControls


Namespace FenteRio


    Public Class LoadFactoryTreeView
        Inherits SOLVERELLoadTree


        ''' <summary>
        ''' Adds nothing on the first request; children are loaded only when blnPostBack is true.
        ''' </summary>
        Public Sub PopulateNode(oNode As TreeNode, blnPostBack As Boolean)

            If blnPostBack Then
                LoadPostbackNodes(oNode)
            End If

        End Sub

        Private Sub LoadPostbackNodes(rootNode As TreeNode)

            ' Dispatches on the node's Value, not its Text, and a value not listed here adds no
            ' children. The key column is aliased as ffid, and usually the text column as display,
            ' so the column names passed next match the select list.
            Select Case rootNode.Value
                Case "Formulier"
                    ' The filter sits inside '%...%', so an empty strFilter matches every title. A
                    ' Nothing strFilter passes through SqlText unchanged and becomes an empty
                    ' string in the interpolation.
                    LoadDefaultNode("SELECT webformid as ffid, formtitle as display FROM WEBFORM  " &
                                    $"WHERE formtitle LIKE '%{SqlText(strFilter)}%' ORDER BY 2",
                             "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webform&ffid=", "FormFactoryExplorer.aspx?entity=webform&mode=INSERT", rootNode)

                Case "Control"
                    ' LIKE runs on formtitle + controlname joined together, so a filter can match
                    ' across the boundary: form 'Aanvraag' with control 'Naam' gives
                    ' 'AanvraagNaam', which matches the filter 'vraagNa'. ORDER BY 2, 4 sorts by
                    ' formtitle and then by controlorder, not by the shown name.
                    LoadDefaultNode("SELECT webcontrolid as ffid, formtitle, controlname as display, controlorder FROM WEBFORM, WEBCONTROL WHERE WEBFORM.webformid = WEBCONTROL.webformid " &
                                $"AND formtitle + controlname LIKE '%{SqlText(strFilter)}%' ORDER BY 2, 4",
                         "ffid", "formtitle", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webcontrol&ffid=", "FormFactoryExplorer.aspx?entity=webcontrol&mode=INSERT", rootNode)


                Case "Conditie"
                    LoadDefaultNode("SELECT webconditionid as ffid, formtitle, webcondition_name as display FROM WEBFORM, WEBCONDITION WHERE WEBFORM.webformid = WEBCONDITION.webformid " &
                                $"AND formtitle + webcondition_name LIKE '%{SqlText(strFilter)}%' ORDER BY 2, 3",
                          "ffid", "formtitle", "display", "FormFactoryExplorer.aspx?entity=webcondition&mode=DISPLAY&ffid=", "FormFactoryExplorer.aspx?entity=webcondition&mode=INSERT", rootNode)

                Case "Opzoeklijst"
                    ' [section] and [description] are selected without aliases, so those raw names
                    ' are passed where other cases pass formtitle and display.
                    LoadDefaultNode("SELECT webcodelistid as ffid, [section], [description] FROM WEBCODELIST WHERE [description] + [section] LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2,3",
                    "ffid", "section", "description", "FormFactoryExplorer.aspx?entity=webcodelist&mode=DISPLAY&ffid=", "FormFactoryExplorer.aspx?entity=webcodelist&mode=INSERT", rootNode)

                Case "Menu"
                    LoadDefaultNode("SELECT webmenuid as ffid, menu_caption as display FROM WEBMENU WHERE menu_caption LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                          "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webmenu&ffid=", "FormFactoryExplorer.aspx?entity=webmenu&mode=INSERT", rootNode)
                Case "Content"
                    LoadDefaultNode("SELECT webcontentid as ffid, pagetitle as display FROM WEBCONTENT " &
                         "WHERE pagetitle LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                   "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webcontent&ffid=", "FormFactoryExplorer.aspx?entity=webcontent&mode=INSERT", rootNode)
                Case "Cursus"
                    LoadDefaultNode("SELECT webcourseid as ffid, pagetitle as display FROM WEBCOURSE " &
                        "WHERE pagetitle LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                  "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webcourse&ffid=", "FormFactoryExplorer.aspx?entity=webcourse&mode=INSERT", rootNode)
                Case "Gebruiker"
                    LoadDefaultNode("SELECT webloginid as ffid, loginname as display FROM WEBLOGIN WHERE loginname LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                    "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=weblogin&ffid=", "FormFactoryExplorer.aspx?entity=weblogin&mode=INSERT", rootNode)
                Case "Niveau"
                    LoadDefaultNode("SELECT weblevelid as ffid, weblevel as display FROM WEBLEVEL WHERE weblevel LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                     "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=weblevel&ffid=", "FormFactoryExplorer.aspx?entity=weblevel&mode=INSERT", rootNode)
                Case "Mailing"
                    LoadDefaultNode("SELECT webmailingid as ffid, email as display FROM WEBMAILING WHERE email LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                     "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webmailing&ffid=", "FormFactoryExplorer.aspx?entity=webmailing&mode=INSERT", rootNode)
                Case "Deelnemer"
                    LoadDefaultNode("SELECT webmemberid as ffid, email as display FROM WEBMEMBER WHERE email LIKE '%" & SqlText(strFilter) & "%' ORDER BY 2",
                     "ffid", "display", "FormFactoryExplorer.aspx?mode=DISPLAY&entity=webmember&ffid=", "FormFactoryExplorer.aspx?entity=webmember&mode=INSERT", rootNode)
            End Select

        End Sub

        Public Sub LoadRootTree(oNode As TreeNode, items As ListItemCollection)

            ' item has no declared type, so item.value and item.Text are resolved at run time on
            ' each ListItem.
            For Each item In items
                If strElements.IndexOf(item.value) > -1 Then
                    oNode.ChildNodes.Add(GetRootItem(item.Text, item.Value))
                End If
            Next
            ' The parent is expanded after its children are added, so the entity list shows
            ' without a click.
            oNode.Expand()
        End Sub

        ''' <summary>
        ''' Doubles single quotes so a value stays inside its quoted SQL literal: O'Brien becomes
        ''' O''Brien. Nothing is returned unchanged.
        ''' </summary>
        Private Shared Function SqlText(strValue As String) As String
            If strValue Is Nothing Then Return strValue
            Return strValue.Replace("'", "''")
        End Function

    End Class
End Namespace
