Imports System.IO

Namespace BririVel.ChemProject.DocumentStorage

''' <summary>Checks on the folders that are zipped into a synthesis archive.</summary>
Public Class Compression

    ''' <summary>True when the folder exists, can be written and each of its files can be read.</summary>
    Public Function CanSaveArchiveFiles(folder As String) As Boolean
        If Not Directory.Exists(folder) Then Return False
        Try
            Dim probe = Path.Combine(folder, Guid.NewGuid().ToString("N"))
            File.WriteAllText(probe, "")
            File.Delete(probe)
            For Each f In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                Using File.OpenRead(f)
                End Using
            Next
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
    End Function
End Class

End Namespace
