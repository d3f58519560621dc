''' <summary>
''' One classification rule. Every text is "" by default, because the placeholder code calls
''' Replace on them; an unset number bound (Nothing) is open.
''' </summary>
Public Class ResultClassiRule_cls
    Public Property Key As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Activ As Boolean = True

    Public Property ConditionTextContainsKey As String = ""
    Public Property ConditionTextMatchesKey As String = ""
    Public Property ConditionNumber_Min As Double?
    Public Property ConditionNumber_MaxDoub As Double?

    Public Property ResultCode As String = ""
    Public Property ResultStatus As ResultStatus_enum = ResultStatus_enum.UNK
    Public Property ResultMsg As String = ""
    Public Property ResultMsgExtData As String = ""

    Public Shared Function copy(ByVal ResultClassiRule_p As ResultClassiRule_cls) As ResultClassiRule_cls
        Return DirectCast(ResultClassiRule_p.MemberwiseClone(), ResultClassiRule_cls)
    End Function
End Class
