Option Strict Off
Option Explicit On

''' <summary>
''' Makes the API object as a COM client does and a temporary folder for the test's files; at the
''' end every document the test named is removed again, since gDocuments is shared.
''' </summary>
Public MustInherit Class ApiTest
    Implements IDisposable

    Protected ReadOnly Api As Object = CreateObject("JALNERO.JALDEVIKApp")
    Private ReadOnly mFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly mNames As New List(Of String)

    Protected Function TempFile(ByVal name As String) As String
        Dim fileName As String = Path.Combine(mFolder, name)
        mNames.Add(fileName)
        Return fileName
    End Function

    ''' <summary>Writes a file in the data server's format with one application and its values.</summary>
    Protected Function DataFile(ByVal name As String, ByVal appName As String, ByVal ParamArray values() As String) As String
        Dim fileName As String = TempFile(name)
        File.WriteAllLines(fileName, {"ATVDATA 1", "[" & appName & "]"}.Concat(values))
        Return fileName
    End Function

    ''' <summary>Changes a file on disk as another program would, always with a later write time.</summary>
    Protected Shared Sub ChangeOnDisk(ByVal fileName As String, ByVal ParamArray lines() As String)
        Dim written As Date = File.GetLastWriteTime(fileName)
        File.WriteAllLines(fileName, lines)
        File.SetLastWriteTime(fileName, written.AddMinutes(1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each fileName As String In mNames
            Api.RemoveDocument(fileName)
        Next
        Directory.Delete(mFolder, True)
    End Sub
End Class
