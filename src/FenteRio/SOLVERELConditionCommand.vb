Namespace FenteRio
Public Class SOLVERELConditionCommand

    Public Shared Function ProcessCommand(strCommand As String, Optional colPara As SolverelParameterContainer = Nothing) As String()

        Dim strConditionCommand As String() = {"</subcommand>"}

        strCommand = strCommand.Replace("<subcommand>", "")

        strCommand = strCommand.Replace("<condition>", "")

        Dim strReturn As String() = strCommand.Split(strConditionCommand, StringSplitOptions.None)

        'De returnwaarde is een array

        strReturn = ProcessCondition(strReturn, colPara)

        Return strReturn

    End Function

    Private Shared Function ProcessCondition(strCommands As String(), colPara As SolverelParameterContainer) As String()

        Const C_STR_SEP As String = "</condition>"

        Dim strConditionCommand As String() = {C_STR_SEP}

        Dim strCondition As String

        Dim i As Integer

        Dim strReturn As String()

        Dim strCommand As String

        For i = 1 To strCommands.Length

            strCommand = strCommands(i - 1)

            'Verwerk de condities

            If strCommand.IndexOf(C_STR_SEP) >= 0 Then

                strReturn = strCommand.Split(strConditionCommand, StringSplitOptions.None)

                strCondition = strReturn(0)
                If colPara IsNot Nothing Then strCondition = colPara.ProcessStatement(strCondition, False)
                strCommand = strReturn(1)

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

    Private Shared Function EvaluateCondition(strConditie As String) As Boolean

        Dim strConditionCommand As String() = {"=="}
        Dim strConditionCommand2 As String() = {"<>"}

        Dim Condition As String()

        Dim result As Boolean = False

        If strConditie.IndexOf("==") > 0 Then

            Condition = strConditie.Split(strConditionCommand, StringSplitOptions.None)

            result = Condition(0).Trim().ToLower() = Condition(1).Trim().ToLower()

        End If

        If strConditie.IndexOf("<>") > 0 Then

            Condition = strConditie.Split(strConditionCommand2, StringSplitOptions.None)

            result = Condition(0).Trim().ToLower() <> Condition(1).Trim().ToLower()

        End If

        Return result

    End Function

End Class
End Namespace
