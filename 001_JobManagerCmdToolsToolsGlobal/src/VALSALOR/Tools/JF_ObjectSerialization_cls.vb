Namespace Global.VALSALOR.Tools

    ''' <summary>
    ''' Writes and reads objects as XML files. Each call gets a new ReturnValues object, so a caller
    ''' that keeps the previous one is not changed by the next call.
    ''' </summary>
    Public Class JF_ObjectSerialization_cls
        Public Property ReturnValues As JF_Return_cls = New JF_Return_cls

        Public Sub WriteToXML_DPNE(ByVal Obj_p As Object, ByVal xml_DPNE_p As String)
            ReturnValues = New JF_Return_cls
            Try
                Using Writer_loc As New IO.StreamWriter(xml_DPNE_p)
                    Dim Serializer_loc As New XmlSerializer(Obj_p.GetType())
                    Serializer_loc.Serialize(Writer_loc, Obj_p)
                End Using
                ReturnValues.ResetResultValuesToOk()
            Catch ex As Exception
                ReturnValues.ReturnMsg = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing when the file is missing or broken; ReturnValues then holds the message.
        ''' </summary>
        Public Function ReadFromXML_DPNE(Of T)(ByVal xml_DPNE_p As String) As T
            ReturnValues = New JF_Return_cls
            Try
                Using Reader_loc As New IO.StreamReader(xml_DPNE_p)
                    Dim Serializer_loc As New XmlSerializer(GetType(T))
                    Dim Obj_loc As T = CType(Serializer_loc.Deserialize(Reader_loc), T)
                    ReturnValues.ResetResultValuesToOk()
                    Return Obj_loc
                End Using
            Catch ex As Exception
                ReturnValues.ReturnMsg = ex.Message
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
