''' <summary>
''' Tests the rule engine end to end: writing the template and reading it back, finding the rules
''' file by search when no path is given, and failing reads of missing or broken files.
''' ValueInDeltaRange and StringMatch are each checked for first-match order, skipped inactive
''' rules, open and inclusive bounds, and placeholder filling. Rules are built with the shared Rule
''' helper, whose Key doubles as ResultCode so either can be asserted.
''' </summary>
Public Class ResultClassificationEngineTests

    ''' <summary>
    ''' Nothing for Min_p or Max_p leaves that bound open.
    ''' </summary>
    Private Shared Function Rule(ByVal Key_p As String, Optional ByVal Min_p As Double? = Nothing, Optional ByVal Max_p As Double? = Nothing) As ResultClassiRule_cls
        Return New ResultClassiRule_cls With {.Key = Key_p, .ResultCode = Key_p, .ConditionNumber_Min = Min_p, .ConditionNumber_MaxDoub = Max_p}
    End Function

    <Fact>
    Public Sub TemplateIsWrittenAndReadBack()
        ' GetTempFileName creates an empty file; WriteXmlTemplate overwrites it.
        Dim Path_loc As String = IO.Path.GetTempFileName()
        Dim Writer_loc As New ResultClassificationEngine_cls()
        Writer_loc.WriteXmlTemplate(Path_loc)
        Assert.True(Writer_loc.DataWriteStatus.ReturnOk)

        Dim Reader_loc As New ResultClassificationEngine_cls(Path_loc)
        Assert.True(Reader_loc.DataReadStatus.ReturnOk)
        Dim Rules_loc = Reader_loc.ResultClassi_Obj.ResultClassiRules_Obj
        Assert.Equal({"100", "110"}, Rules_loc.Select(Function(r) r.ResultCode))
        Assert.Equal("Exception", Rules_loc(1).ConditionTextContainsKey)
        Assert.True(Rules_loc(1).Activ)
        Assert.Null(Rules_loc(1).ConditionNumber_Min)
    End Sub

    <Fact>
    Public Sub ReadXmlWithoutPathFindsTheFileBelowTheResourcesFolder()
        ' The file is placed one folder below JobManagerCmdTools_Resources next to the assembly,
        ' so finding it needs the subfolder search.
        Dim AppDir_loc As String = IO.Path.GetDirectoryName(GetType(ResultClassificationEngine_cls).Assembly.Location)
        Dim Dir_loc As String = IO.Path.Combine(AppDir_loc, "JobManagerCmdTools_Resources", "sub")
        IO.Directory.CreateDirectory(Dir_loc)
        Call New ResultClassificationEngine_cls().WriteXmlTemplate(IO.Path.Combine(Dir_loc, "ResultClassification.xml"))

        Dim Engine_loc As New ResultClassificationEngine_cls()
        ' An empty path makes the engine search for ResultClassification.xml rather than open a
        ' file.
        Engine_loc.ReadXml("")
        Assert.True(Engine_loc.DataReadStatus.ReturnOk)
        Assert.Equal(2, Engine_loc.ResultClassi_Obj.ResultClassiRules_Obj.Count)

        ' A later call with a path reads that file, not the one found before.
        Dim Other_loc As New ResultClassificationEngine_cls()
        Other_loc.ResultClassi_Obj.ResultClassiRules_Obj.Add(Rule("other"))
        Other_loc.WriteXml(IO.Path.Combine(Dir_loc, "Other.xml"))
        Engine_loc.ReadXml(IO.Path.Combine(Dir_loc, "Other.xml"))
        Assert.Equal("other", Engine_loc.ResultClassi_Obj.ResultClassiRules_Obj.Single().Key)
    End Sub

    <Fact>
    Public Sub MissingOrBrokenFileGivesNotOkAndNoRules()
        ' A fresh Guid name guarantees the file does not exist.
        Dim Missing_loc As New ResultClassificationEngine_cls(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml"))
        Assert.False(Missing_loc.DataReadStatus.ReturnOk)
        Assert.NotEqual("", Missing_loc.DataReadStatus.ReturnMsg)
        Assert.Empty(Missing_loc.ResultClassi_Obj.ResultClassiRules_Obj)

        Dim Broken_loc As String = IO.Path.GetTempFileName()
        ' Truncated XML makes deserialization fail.
        IO.File.WriteAllText(Broken_loc, "<ResultClassiRules_cls><broken")
        Dim Engine_loc As New ResultClassificationEngine_cls(Broken_loc)
        Assert.False(Engine_loc.DataReadStatus.ReturnOk)
        Assert.Empty(Engine_loc.ResultClassi_Obj.ResultClassiRules_Obj)
    End Sub

    <Fact>
    Public Sub ValueInDeltaRangeTakesTheFirstActiveRuleWithInclusiveOpenBounds()
        Dim Inactive_loc = Rule("inactive", 0, 100)
        Inactive_loc.Activ = False
        Dim Low_loc = Rule("low", Nothing, 10)
        Low_loc.ResultMsg = "#Value# <= #Num.Max# #Num.Min#"
        ' Order matters: the first active match wins. Value 10 fits both low (max 10) and mid (min
        ' 10) because bounds are inclusive, and low comes first.
        Dim Rules_loc As New List(Of ResultClassiRule_cls) From {Inactive_loc, Low_loc, Rule("mid", 10, 20), Rule("high", 20, Nothing)}

        Dim Result_loc = ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, 10)
        Assert.Equal("low", Result_loc.Key)
        ' #Value# becomes 10 formatted as {0,6:F6}, #Num.Max# becomes 10, and #Num.Min# stays as
        ' text because that bound is Nothing.
        Assert.Equal(String.Format("{0,6:F6}", 10.0) & " <= 10 #Num.Min#", Result_loc.ResultMsg)
        ' The stored rule keeps its placeholders, so the result is a filled-in copy.
        Assert.Equal("#Value# <= #Num.Max# #Num.Min#", Low_loc.ResultMsg)
        Assert.Equal("mid", ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, 10.5).Key)
        Assert.Equal("high", ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, 1000000.0).Key)
        ' An open lower bound accepts any small value.
        Assert.Equal("low", ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, -1000000.0).Key)
    End Sub

    <Fact>
    Public Sub StringMatchIgnoresCaseAndSkipsInactiveRulesAndEmptyKeys()
        Dim Inactive_loc = Rule("inactive")
        Inactive_loc.ConditionTextContainsKey = "exception"
        Inactive_loc.Activ = False
        Dim Match_loc = Rule("match")
        Match_loc.ConditionTextContainsKey = "EXCEPTION"
        Match_loc.ResultMsg = "#Key#: #Value#"
        ' Rule("empty") has a "" text key; it is expected to be skipped, since "" would otherwise
        ' match any text.
        Dim Rules_loc As New List(Of ResultClassiRule_cls) From {Inactive_loc, Rule("empty"), Match_loc}

        ' "EXCEPTION" matching "Exception" shows the comparison ignores case.
        Dim Result_loc = ResultClassificationEngine_cls.StringMatch(Rules_loc, "An Exception was thrown")
        Assert.Equal("match", Result_loc.Key)
        Assert.Equal("match: An Exception was thrown", Result_loc.ResultMsg)
    End Sub

    <Fact>
    Public Sub NoMatchGivesTheNotFoundRule()
        Dim Rules_loc As New List(Of ResultClassiRule_cls) From {Rule("only", 0, 1)}
        ' 2 lies outside [0, 1], and the only rule has no text key, so neither search finds a
        ' match and each gives ResultCode "-1".
        For Each Result_loop In {ResultClassificationEngine_cls.ValueInDeltaRange(Rules_loc, 2),
                                 ResultClassificationEngine_cls.StringMatch(Rules_loc, "text")}
            Assert.Equal("-1", Result_loop.ResultCode)
            Assert.Equal(ResultStatus_enum.UNK, Result_loop.ResultStatus)
        Next
    End Sub

    <Fact>
    Public Sub EnvironmentValueInResultMsgIsFilledIn()
        ' The variable is set for this process, so %RESULTCLASSI_TEST% in ResultMsg expands to it.
        Environment.SetEnvironmentVariable("RESULTCLASSI_TEST", "from env")
        Dim Rule_loc = Rule("env", 0, 1)
        Rule_loc.ResultMsg = "%RESULTCLASSI_TEST%!"
        Dim Result_loc = ResultClassificationEngine_cls.ValueInDeltaRange(New List(Of ResultClassiRule_cls) From {Rule_loc}, 1)
        Assert.Equal("from env!", Result_loc.ResultMsg)
    End Sub

End Class
