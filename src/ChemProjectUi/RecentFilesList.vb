Imports System.Collections.Specialized

Namespace ChemProjectUi
''' <summary>
''' The recent files, newest first, at most SetMaxNumOfEntries of them. The path given to
''' SetLastFilePath (the demo sample) is the entry the list falls back to when it is empty and
''' that file exists.
''' </summary>
Friend Class RecentFilesList

    Private mFiles As New List(Of String)
    Private mMaxEntries As Integer = 10
    Private mLastFilePath As String = ""

    Public Sub New(files As StringCollection)
        If files IsNot Nothing Then
            For Each f In files
                If Not mFiles.Contains(f) Then mFiles.Add(f)
            Next
        End If
    End Sub

    Public Sub SetMaxNumOfEntries(n As Integer)
        mMaxEntries = n
        If mFiles.Count > n Then mFiles.RemoveRange(n, mFiles.Count - n)
    End Sub

    Public Sub SetLastFilePath(path As String)
        mLastFilePath = path
        AddFallback()
    End Sub

    ''' <summary>
    ''' Puts the path at the top; a path already listed moves there.
    ''' </summary>
    Public Sub AddFile(path As String)
        mFiles.Remove(path)
        mFiles.Insert(0, path)
        SetMaxNumOfEntries(mMaxEntries)
    End Sub

    Public Sub RemoveFile(path As String)
        mFiles.Remove(path)
        AddFallback()
    End Sub

    Public Function GetRecentFiles() As StringCollection
        Dim files As New StringCollection
        files.AddRange(mFiles.ToArray)
        Return files
    End Function

    ''' <summary>
    ''' The file names without folder, in the order of GetRecentFiles.
    ''' </summary>
    Public Function GetRecentFileNames() As List(Of String)
        Return mFiles.Select(Function(f) IO.Path.GetFileName(f)).ToList
    End Function

    Private Sub AddFallback()
        If mFiles.Count = 0 AndAlso mLastFilePath <> "" AndAlso IO.File.Exists(mLastFilePath) Then mFiles.Add(mLastFilePath)
    End Sub

End Class
End Namespace
