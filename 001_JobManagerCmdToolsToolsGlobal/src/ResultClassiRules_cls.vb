''' <summary>
''' The rule set as it is kept in the XML file.
''' </summary>
Public Class ResultClassiRules_cls
    Public Property ResultClassiRules_Obj As List(Of ResultClassiRule_cls) = New List(Of ResultClassiRule_cls)
End Class
