Namespace FenteRio
''' <summary>
''' Splits a command text into subcommands and blanks those whose condition is false. For example,
''' "&lt;subcommand&gt;&lt;condition&gt;a==a&lt;/condition&gt;x&lt;/subcommand&gt;y&lt;/subcommand&gt;"
''' yields { "x", "y", "" }; the final empty entry comes from the trailing closing tag.
''' </summary>
Public Class SOLVERELConditionCommand

    Public Shared Function ProcessCommand(strCommand As String, Optional colPara As SolverelParameterContainer = Nothing) As String()

        Dim arrSeparator As String() = {"</subcommand>"}

        strCommand = strCommand.Replace("<subcommand>", "")

        strCommand = strCommand.Replace("<condition>", "")

        Dim arrCommands As String() = strCommand.Split(arrSeparator, StringSplitOptions.None)

        'De returnwaarde is een array

        arrCommands = ProcessCondition(arrCommands, colPara)

        Return arrCommands

    End Function

    ''' <summary>
    ''' Rewrites the array in place and returns it. A subcommand whose condition fails becomes "",
    ''' so positions stay aligned with the input. Parameters from colPara are substituted only into
    ''' the condition, not into the command.
    ''' </summary>
    Private Shared Function ProcessCondition(strCommands As String(), colPara As SolverelParameterContainer) As String()

        Const C_STR_SEP As String = "</condition>"

        Dim arrSeparator As String() = {C_STR_SEP}

        Dim strCondition As String

        Dim i As Integer

        Dim arrParts As String()

        Dim strCommand As String

        For i = 1 To strCommands.Length

            strCommand = strCommands(i - 1)

            'Verwerk de condities

            If strCommand.IndexOf(C_STR_SEP) >= 0 Then

                arrParts = strCommand.Split(arrSeparator, StringSplitOptions.None)

                strCondition = arrParts(0)
                If colPara IsNot Nothing Then strCondition = colPara.ProcessStatement(strCondition, False)
                ' Only the text between the first and any second "</condition>" is kept as the
                ' command.
                strCommand = arrParts(1)

                'Verwerk de condities. Als aan de conditie is voldaan
                'wordt het commando verwerkt

                If EvaluateCondition(strCondition) Then

                    strCommands(i - 1) = strCommand.Trim

                Else

                    strCommands(i - 1) = ""

                End If

            Else

                strCommands(i - 1) = strCommand.Trim

            End If

        Next

        Return strCommands

    End Function

    ''' <summary>
    ''' Compares the trimmed, lower-cased sides of "==" or "&lt;&gt;". Because IndexOf must be above
    ''' 0, an operator at the very start is ignored. If both operators occur, the "&lt;&gt;" result
    ''' replaces the "==" one. With neither, the result is False.
    ''' </summary>
    Private Shared Function EvaluateCondition(strConditie As String) As Boolean

        Dim arrEqual As String() = {"=="}
        Dim arrNotEqual As String() = {"<>"}

        Dim arrParts As String()

        Dim result As Boolean = False

        If strConditie.IndexOf("==") > 0 Then

            arrParts = strConditie.Split(arrEqual, StringSplitOptions.None)

            result = arrParts(0).Trim().ToLower() = arrParts(1).Trim().ToLower()

        End If

        If strConditie.IndexOf("<>") > 0 Then

            arrParts = strConditie.Split(arrNotEqual, StringSplitOptions.None)

            result = arrParts(0).Trim().ToLower() <> arrParts(1).Trim().ToLower()

        End If

        Return result

    End Function

End Class
End Namespace
