Namespace Global.VALSALOR.Tools

    Public Module JF_ToolsString

        ''' <summary>
        ''' Fills in %NAME% with the environment value NAME; unknown names stay as they are.
        ''' </summary>
        Public Function StringEnvironValuesGet(ByVal Text_p As String) As String
            Return Environment.ExpandEnvironmentVariables(Text_p)
        End Function

    End Module

End Namespace
