''' <summary>
''' Manages two scratch directories, Tmp1 and Tmp2, under a parent path, and only one of them is
''' active at a time. GetActiveTmpPath returns the active directory, emptied of its files or newly
''' created. MoveFilesTo moves the active directory's files elsewhere, ChangeActiveTmp swaps the two
''' roles, and DeleteTmpDirs removes both directories.
''' </summary>
Class TmpShapes
    Private Const Prefix As String = "Tmp"
    Private ParentPath As String
    Private FlagActNmbIs0 As Integer
    Public Sub New(_ParentPath As String)
        ParentPath = _ParentPath
        ' -1 and 0 are the two values that Not alternates between; starting at -1 makes Tmp1 the
        ' first active directory.
        FlagActNmbIs0 = -1
    End Sub
    Public Function GetActiveTmpPath() As String
        Dim ResTmp As String = GetTmpPath(True)
        If IO.Directory.Exists(ResTmp) Then
            Clean()
        Else
            IO.Directory.CreateDirectory(ResTmp)
        End If
        Return ResTmp
    End Function
    Public Sub ChangeActiveTmp()
        FlagActNmbIs0 = Not FlagActNmbIs0
    End Sub
    Public Sub MoveFilesTo(ByVal ResPath As String)
        Dim ResTmp As String = GetTmpPath()
        If IO.Directory.Exists(ResTmp) Then
            For Each fullname As String In IO.Directory.GetFiles(ResTmp)
                ' Files keep their names, and IO.File.Move fails if ResPath already holds a file
                ' with the same name.
                IO.File.Move(fullname, ResPath & "\" & IO.Path.GetFileName(fullname))
            Next
        End If
    End Sub
    Public Sub DeleteTmpDirs()
        DeleteTmp(True)
        DeleteTmp(False)
    End Sub

    Private Sub Clean(Optional FlagActive As Boolean = True)
        Dim ResTmp As String = GetTmpPath(FlagActive)
        If IO.Directory.Exists(ResTmp) Then
            For Each fullname As String In IO.Directory.GetFiles(ResTmp)
                IO.File.Delete(fullname)
            Next
        End If
    End Sub

    Private Sub DeleteTmp(Optional FlagActive As Boolean = True)
        ' Files are removed first because IO.Directory.Delete without the recursive flag only
        ' removes an empty directory.
        Clean(FlagActive)
        Dim ResTmp As String = GetTmpPath(FlagActive)
        If IO.Directory.Exists(ResTmp) Then
            IO.Directory.Delete(ResTmp)
        End If
    End Sub

    Private Function GetTmpPath(Optional ByVal FlagActive As Boolean = True)
        ' Worked example: a flag of -1 gives Tmp1 as active and Tmp2 as inactive; after one
        ' ChangeActiveTmp the flag is 0 and the two names swap.
        Dim FlagTmp = FlagActNmbIs0 <> 0
        If Not FlagActive Then
            FlagTmp = Not FlagTmp
        End If
        Dim ss = Prefix
        If FlagTmp Then
            ss = ss & "1"
        Else
            ss = ss & "2"
        End If
        Return ParentPath & "\" & ss
    End Function

End Class
