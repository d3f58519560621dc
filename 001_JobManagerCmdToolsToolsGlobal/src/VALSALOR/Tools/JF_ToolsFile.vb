Namespace Global.VALSALOR.Tools

    Public Module JF_ToolsFile

        ''' <summary>
        ''' The full path of the first file named FileName_p in Dir_p, else in its folders below
        ''' (in name order, depth first); "" when there is none or Dir_p does not exist.
        ''' </summary>
        Public Function FileFindFirstFileInSubDir(ByVal Dir_p As String, ByVal FileName_p As String) As String
            If Not IO.Directory.Exists(Dir_p) Then Return ""

            Dim File_loc As String = IO.Path.Combine(Dir_p, FileName_p)
            If IO.File.Exists(File_loc) Then Return IO.Path.GetFullPath(File_loc)

            Dim SubDirs_loc As String() = IO.Directory.GetDirectories(Dir_p)
            Array.Sort(SubDirs_loc, StringComparer.Ordinal)
            For Each SubDir_loop In SubDirs_loc
                File_loc = FileFindFirstFileInSubDir(SubDir_loop, FileName_p)
                If File_loc <> "" Then Return File_loc
            Next
            Return ""
        End Function

    End Module

End Namespace
