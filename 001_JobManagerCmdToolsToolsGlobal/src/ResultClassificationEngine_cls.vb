' Loads, writes and applies result classification rules, a list of rules that turns a number or a
' text result into a result code and message. ReadXml fills ResultClassi_Obj from a given XML path
' or, when the path is empty, from the first such file found under two folders relative to the
' executable. The shared ValueInDeltaRange and StringMatch functions pick the first active rule
' that matches. They return a copy whose message fields have had their placeholders expanded by
' ResultMsgInterprete. One serializer object does all reads and writes, and its ReturnValues are
' copied into DataReadStatus or DataWriteStatus after each operation.
Imports System.Xml.Serialization

Public Class ResultClassificationEngine_cls

    ' ------------------------------------------------------------------------
    ' Results
    ' ------------------------------------------------------------------------
    Public Sub New()
        DataReadStatus.ResetResultValuesToOk()
    End Sub

    ''' <summary>
    ''' The path must not be Nothing, because ReadXml calls Equals on it; an empty string starts the
    ''' default file search.
    ''' </summary>
    Public Sub New(ByVal ResultClassification_DPNE_p As String)

        ReadXml(ResultClassification_DPNE_p)
    End Sub


    Public Property ResultClassi_Obj As ResultClassiRules_cls = New ResultClassiRules_cls

    Public Property DataReadStatus As VALSALOR.Tools.JF_Return_cls = New VALSALOR.Tools.JF_Return_cls
    Public Property DataWriteStatus As VALSALOR.Tools.JF_Return_cls = New VALSALOR.Tools.JF_Return_cls


    ' ------------------------------------------------------------------------
    ' File Handling Write, Read
    ' ------------------------------------------------------------------------
    <XmlIgnore()> _
    Private ObjectSerialization_Obj As VALSALOR.Tools.JF_ObjectSerialization_cls = New VALSALOR.Tools.JF_ObjectSerialization_cls

    ''' <summary>
    ''' Discards any rules already loaded and writes a file holding only these two sample rules.
    ''' </summary>
    Public Sub WriteXmlTemplate(ByVal xml_DPNE_p As String)

        ResultClassi_Obj = New ResultClassiRules_cls

        Dim Rule_whitelist As ResultClassiRule_cls = New ResultClassiRule_cls With
            {
                .ConditionTextContainsKey = "f.not found",
                .ConditionTextMatchesKey = "not found",
                .ResultCode = "100",
                .ResultMsg = "File not found"
                }
        ResultClassi_Obj.ResultClassiRules_Obj.Add(Rule_whitelist)

        Dim Rule_blacklist As ResultClassiRule_cls = New ResultClassiRule_cls With
            {
                .ConditionTextContainsKey = "Exception",
                .ConditionTextMatchesKey = "",
                .ResultCode = "110",
                .ResultMsg = "Exception happend on reading data"
                }
        ResultClassi_Obj.ResultClassiRules_Obj.Add(Rule_blacklist)

        WriteXml(xml_DPNE_p)
    End Sub


    Public Sub WriteXml(ByVal xml_DPNE_p As String)

        ObjectSerialization_Obj.WriteToXML_DPNE(ResultClassi_Obj, xml_DPNE_p)
        ' The serializer is shared with ReadXml, so its ReturnValues describe only the latest
        ' operation and must be copied straight after the write.
        DataWriteStatus = ObjectSerialization_Obj.ReturnValues

    End Sub

    Public Sub ReadXml(ByVal ResultClassification_DPNE_p As String)

        ' Each call resolves its own path; an empty path searches for the default file.
        Dim Dir As String

        Dim FileName_text As String = "ResultClassification.xml"
        Dim DirSearch_RESOURCES As String = "JobManagerCmdTools_Resources"
        Dim DirSearch_RELEASE As String = "..\10-src\JobManager.CmdTools\03." & DirSearch_RESOURCES

        Dir = ResultClassification_DPNE_p
        ' With an empty path the resources folder beside the executable is searched first, e.g.
        ' <appdir>\JobManagerCmdTools_Resources, then
        ' <appdir>\..\10-src\JobManager.CmdTools\03.JobManagerCmdTools_Resources.
        If Dir.Equals("") Then
            DirSearch_RESOURCES = System.IO.Path.Combine(My.Application.Info.DirectoryPath, DirSearch_RESOURCES)
            Dir = VALSALOR.Tools.JF_ToolsFile.FileFindFirstFileInSubDir(DirSearch_RESOURCES, FileName_text)
            If Dir = "" Then
                DirSearch_RELEASE = System.IO.Path.Combine(My.Application.Info.DirectoryPath, DirSearch_RELEASE)
                Dir = VALSALOR.Tools.JF_ToolsFile.FileFindFirstFileInSubDir(DirSearch_RELEASE, FileName_text)
            End If
        End If

        If Dir <> "" Then
            ' DataReadStatus changes only when a file was found; with no file the rules are
            ' cleared and the status keeps its previous value.
            ResultClassi_Obj = ObjectSerialization_Obj.ReadFromXML_DPNE(Of ResultClassiRules_cls)(Dir)
            DataReadStatus = ObjectSerialization_Obj.ReturnValues
        Else
            ResultClassi_Obj.ResultClassiRules_Obj.Clear()
        End If

        ' Guarantees callers a non-Nothing rules object even if deserialization returned Nothing.
        If ResultClassi_Obj Is Nothing Then
            ResultClassi_Obj = New ResultClassiRules_cls
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the first active rule whose inclusive range holds the value, or
    ''' ResultClassiRuleNotFound. With rules 0..10 and then 10..open, the value 10 matches the
    ''' first, so list order decides overlaps.
    ''' </summary>
    Public Shared Function ValueInDeltaRange(ByVal ResultClassiRules_Obj_p As List(Of ResultClassiRule_cls),
                                 ByVal value_p As Double
                                 ) As ResultClassiRule_cls

        For Each Rule_loop In ResultClassiRules_Obj_p
            With Rule_loop
                If Not .Activ Then Continue For

                Dim minValue As Double? = .ConditionNumber_Min
                Dim MaxValue As Double? = .ConditionNumber_MaxDoub
                ' A missing bound leaves that side open by using the extreme Double value.
                If .ConditionNumber_Min Is Nothing Then minValue = Double.MinValue
                If .ConditionNumber_MaxDoub Is Nothing Then MaxValue = Double.MaxValue

                ' A NaN value fails both comparisons, so it matches no rule.
                If value_p >= minValue AndAlso value_p <= MaxValue Then
                    Dim ResultClassiRule_loc As ResultClassiRule_cls = ResultClassiRule_cls.copy(Rule_loop)
                    ResultMsgInterprete(ResultClassiRule_loc, value_p)
                    Return ResultClassiRule_loc
                End If
            End With
        Next

        Return ResultClassiRuleNotFound
    End Function


    ''' <summary>
    ''' Case-insensitive substring test against each active rule's ConditionTextContainsKey; rules
    ''' with an empty key are skipped. With the template rules, "System.IO.IOException" matches the
    ''' "Exception" rule and yields code 110. The value must not be Nothing.
    ''' </summary>
    Public Shared Function StringMatch(ByVal ResultClassiRules_Obj_p As List(Of ResultClassiRule_cls),
                                 ByVal value_p As String
                                 ) As ResultClassiRule_cls

        For Each Rule_loop In ResultClassiRules_Obj_p
            With Rule_loop
                If Not .Activ Then Continue For

                If .ConditionTextContainsKey <> "" _
                    AndAlso value_p.ToUpper.Contains(.ConditionTextContainsKey.ToUpper) Then
                    Dim ResultClassiRule_loc As ResultClassiRule_cls = ResultClassiRule_cls.copy(Rule_loop)
                    ' Passing the text lets #Value# in the messages show the matched input.
                    ResultMsgInterprete(ResultClassiRule_loc, Nothing, value_p)
                    Return ResultClassiRule_loc
                End If
            End With
        Next

        Return ResultClassiRuleNotFound
    End Function

    ''' <summary>
    ''' A new object is built on every Get, so a caller that edits the returned rule does not change
    ''' the value seen by other callers.
    ''' </summary>
    Public Shared ReadOnly Property ResultClassiRuleNotFound() As ResultClassiRule_cls
        Get
            Return New ResultClassiRule_cls() With
                {
                    .ResultCode = "-1",
                    .ResultMsg = "ResCLR.n.f",
                    .ResultMsgExtData = "NON of the Result Classification Rules did match!",
                    .ResultStatus = ResultStatus_enum.UNK
                }
        End Get
    End Property



    ''--------------------------------------------------------------------------


    Public Shared Sub ResultMsgInterprete(ByRef ResultClassiRule_pr As ResultClassiRule_cls,
                                    Optional ByVal valueDouble_p As Double? = Nothing,
                                    Optional ByVal valueString_p As String = Nothing
                                    )
        ' ResultMsg and ResultMsgExtData are expanded before Description, so a #Description#
        ' inside them inserts the unexpanded description text.
        ResultClassiRule_pr.ResultMsg = ResultMsgInterpreteMsg(ResultClassiRule_pr.ResultMsg, valueDouble_p, valueString_p, ResultClassiRule_pr)
        ResultClassiRule_pr.ResultMsgExtData = ResultMsgInterpreteMsg(ResultClassiRule_pr.ResultMsgExtData, valueDouble_p, valueString_p, ResultClassiRule_pr)
        ResultClassiRule_pr.Description = ResultMsgInterpreteMsg(ResultClassiRule_pr.Description, valueDouble_p, valueString_p, ResultClassiRule_pr)
    End Sub


    Private Shared Function ResultMsgInterpreteMsg(ByVal Msg_p As String,
                                    ByVal valueDouble_p As Double?,
                                    ByVal valueString_p As String,
                                    ByRef ResultClassiRule_pr As ResultClassiRule_cls
                                    ) As String

        ' "{0,6:F6}" gives six decimals, e.g. 3.5 becomes "3.500000". If both values are given,
        ' the number replaces #Value# first, so the string has nothing left to replace.
        If valueDouble_p IsNot Nothing Then Msg_p = Msg_p.Replace("#Value#", String.Format("{0,6:F6}", valueDouble_p))
        If valueString_p IsNot Nothing Then Msg_p = Msg_p.Replace("#Value#", valueString_p)
        Msg_p = Msg_p.Replace("#Key#", ResultClassiRule_pr.Key)
        Msg_p = Msg_p.Replace("#Name#", ResultClassiRule_pr.Name)
        Msg_p = Msg_p.Replace("#Description#", ResultClassiRule_pr.Description)

        ' These placeholders stay as literal text when the bound is Nothing. CStr uses the current
        ' culture, so 2.5 may appear as "2.5" or "2,5".
        If ResultClassiRule_pr.ConditionNumber_Min IsNot Nothing Then Msg_p = Msg_p.Replace("#Num.Min#", CStr(CDbl(ResultClassiRule_pr.ConditionNumber_Min)))
        If ResultClassiRule_pr.ConditionNumber_MaxDoub IsNot Nothing Then Msg_p = Msg_p.Replace("#Num.Max#", CStr(CDbl(ResultClassiRule_pr.ConditionNumber_MaxDoub)))

        ' Each Now call reads the clock separately.
        Msg_p = Msg_p.Replace("#Date#", Now.ToString("yyyy-MM-dd"))
        Msg_p = Msg_p.Replace("#Date_yyyy#", Now.ToString("yyyy"))
        Msg_p = Msg_p.Replace("#Date_MM#", Now.ToString("MM"))
        Msg_p = Msg_p.Replace("#Date_dd#", Now.ToString("dd"))
        Msg_p = Msg_p.Replace("#Time#", Now.ToString("HH:mm:ss"))
        Msg_p = Msg_p.Replace("#Time_HH#", Now.ToString("HH"))
        Msg_p = Msg_p.Replace("#Time_mm#", Now.ToString("mm"))
        Msg_p = Msg_p.Replace("#Time_ss#", Now.ToString("ss"))

        ' Runs last, so it sees the text after every # placeholder has been replaced.
        Msg_p = VALSALOR.Tools.JF_ToolsString.StringEnvironValuesGet(Msg_p)

        Return Msg_p
    End Function

End Class
