''' <summary>
''' Writes the rules template to the path given, reads it back, and prints the rule that matches
''' the text and the rule that matches the number.
''' Usage: ResultClassificationExample.exe rulesPath text number
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 3 Then
            Console.WriteLine("Usage: ResultClassificationExample.exe rulesPath text number")
            Return
        End If

        Call New ResultClassificationEngine_cls().WriteXmlTemplate(args(0))
        Dim Engine_loc As New ResultClassificationEngine_cls(args(0))

        Dim Rules_loc = Engine_loc.ResultClassi_Obj.ResultClassiRules_Obj
        Print("text", ResultClassificationEngine_cls.StringMatch(Rules_loc, args(1)))
        Print("number", ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, Double.Parse(args(2), Globalization.CultureInfo.InvariantCulture)))
    End Sub

    Private Sub Print(ByVal What_p As String, ByVal Rule_p As ResultClassiRule_cls)
        Console.WriteLine("{0}: ResultCode={1} ResultStatus={2} ResultMsg={3}", What_p, Rule_p.ResultCode, Rule_p.ResultStatus, Rule_p.ResultMsg)
    End Sub

End Module
