Namespace Global.VALSALOR.Tools

    ''' <summary>
    ''' How the last action went: not ok until an action succeeds.
    ''' </summary>
    Public Class JF_Return_cls
        Public Property ReturnOk As Boolean = False
        Public Property ReturnMsg As String = ""

        Public Sub ResetResultValuesToOk()
            ReturnOk = True
            ReturnMsg = ""
        End Sub
    End Class

End Namespace
