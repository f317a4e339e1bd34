Option Strict Off
Option Explicit On

''' <summary>
''' Each test takes its file names from TempFile so that ApiTest's Dispose removes the documents
''' again. Counts of Api.Documents are taken as a difference from a count read at the start, so
''' documents that other tests registered don't change the result.
''' </summary>
Public Class DocumentTests
    Inherits ApiTest

    <Fact>
    Public Sub OpenRegistersNewAndExistingDocuments()
        Dim newFile As String = TempFile("new.dat")
        Dim oldFile As String = DataFile("old.dat", "EHT", "Duty=150")
        Dim count As Integer = Api.Documents.Count

        ' FileOpen on a path that doesn't exist still registers a document. The next assert checks
        ' that opening alone writes nothing to disk.
        Assert.True(Api.FileOpen(newFile))
        Assert.False(File.Exists(newFile))
        Assert.True(Api.FileOpen(oldFile))
        Assert.Equal(0, Api.ErrorCode)
        Assert.Equal(count + 2, Api.Documents.Count)

        ' With False as its second argument, GetDocument only looks the file up. CreateDocument on
        ' the same file must hand back that same document rather than register a second one.
        Dim document As Object = Api.GetDocument(oldFile, False)
        Assert.Same(document, Api.CreateDocument(oldFile))
        ' The "150" comes from the "Duty=150" line that DataFile wrote, so the application was
        ' read from disk when the file was opened.
        Assert.Equal("150", document.GetApp("EHT").Scalars("Duty"))
    End Sub

    <Fact>
    Public Sub OpenReportsUnknownAndForeignFiles()
        Assert.Null(Api.GetDocument(TempFile("unknown.dat"), False))
        Assert.Equal(ErrorCodeEnum.jaldevikErrFileNotOpened, Api.ErrorCode)

        Dim foreign As String = TempFile("foreign.txt")
        File.WriteAllText(foreign, "not a data file")
        Assert.False(Api.FileOpen(foreign))
        ' 2002 is the data server's code for a file whose first line isn't its format mark. The
        ' test expects that code to reach ErrorCode unchanged, and the description to name the
        ' file, as GetExecError's texts do.
        Assert.Equal(2002, Api.ErrorCode)
        Assert.Contains(foreign, Api.ErrorDescription)
    End Sub

    <Fact>
    Public Sub AppObjectsAreCreatedOnceAndFound()
        Dim fileName As String = TempFile("apps.dat")
        Dim created As Object = Api.CreateAppObject(fileName, "EHT")
        ' A second CreateAppObject for the same file and name gives back the first object instead
        ' of making another.
        Assert.Same(created, Api.CreateAppObject(fileName, "EHT"))
        Assert.Same(created, Api.GetAppObject(fileName, "EHT"))

        Dim applications As Object = Api.GetDocument(fileName).Applications
        Assert.Equal(1, applications.Count)
        ' The Applications collection is indexed from 1.
        Assert.Same(created, applications(1))

        Assert.Null(Api.GetAppObject(fileName, "ACOL"))
        Assert.Equal(ErrorCodeEnum.jaldevikErrNoSuchAppObject, Api.ErrorCode)
        Assert.Null(Api.CreateAppObject(fileName, ""))
        Assert.Equal(ErrorCodeEnum.jaldevikErrCreateAppObj, Api.ErrorCode)

        ' An application that another program saved to the document's file is loaded from it.
        Dim later As String = TempFile("later.dat")
        ' The file is written only after FileOpen registered it, so Duty can only come from
        ' reading the file when CreateApp is called.
        Api.FileOpen(later)
        File.WriteAllLines(later, {"ATVDATA 1", "[EHT]", "Duty=150"})
        Assert.Equal("150", Api.GetDocument(later, False).CreateApp("EHT").Scalars("Duty"))
    End Sub

    <Fact>
    Public Sub RunCalculatesOneFileOrEveryDocument()
        Dim complete As String = TempFile("complete.dat")
        Api.CreateAppObject(complete, "EHT").Scalars("Duty") = "150"
        ' The application has one input value, so the data server's Run returns 0. Code 0 is
        ' expected to come with the description "Normal operation.".
        Assert.Equal(0, Api.Run("EHT", complete))
        Assert.Equal("Normal operation.", Api.ErrorDescription)
        Assert.Equal(0, Api.GetDocument(complete).Run())

        Dim incomplete As String = TempFile("incomplete.dat")
        Api.CreateAppObject(incomplete, "ACOL")
        ' ACOL has no input values, so the data server reports its own incomplete code (3001). Run
        ' with no arguments runs every document and is expected to report CalculationAbort (1007)
        ' instead. The description names only the file that failed.
        Assert.Equal(ErrorCodeEnum.jaldevikErrCalculationAbort, Api.Run())
        Assert.Contains("during " & incomplete, Api.ErrorDescription)
        Assert.DoesNotContain(complete, Api.ErrorDescription)

        Dim foreign As String = TempFile("foreign.txt")
        File.WriteAllText(foreign, "not a data file")
        ' A file in another format gives NoSuchDocument (1003) here, not the server's 2002.
        Assert.Equal(ErrorCodeEnum.jaldevikErrNoSuchDocument, Api.Run("EHT", foreign))
    End Sub

    <Fact>
    Public Sub SaveWritesUnsavedDocumentsThatLoadAgain()
        Dim saved As String = TempFile("saved.dat")
        Api.CreateAppObject(saved, "EHT").Scalars("Duty") = "150"
        Assert.True(Api.FileSave())
        ' saved.dat is overwritten after it was saved. If the next FileSave wrote this document
        ' again, the assert after it would fail.
        ChangeOnDisk(saved, "written by another program")
        Dim changed As String = TempFile("changed.dat")
        Api.CreateAppObject(changed, "ACOL").Scalars("Area") = "12"
        ' Only changed.dat is unsaved, because making its application sets IsDirty.
        Assert.False(Api.IsSaved())

        Assert.True(Api.FileSave())
        Assert.True(Api.IsSaved())
        Assert.Equal("written by another program", File.ReadAllText(saved).Trim())

        Dim copy As String = TempFile("copy.dat")
        Assert.True(Api.GetDocument(changed, False).FileSaveAs(copy))
        ' changed.dat is removed first, so "12" can only come from reading the copy from disk.
        Api.RemoveDocument(changed)
        Assert.Equal("12", Api.GetAppObject(copy, "ACOL").Scalars("Area"))
    End Sub

    <Fact>
    Public Sub RefreshReloadsChangedFiles()
        Dim fileName As String = DataFile("refresh.dat", "EHT", "Duty=150")
        Dim app As Object = Api.GetAppObject(fileName, "EHT")
        ' ChangeOnDisk moves the write time one minute later. FileRefresh is expected to reload
        ' such a file into the same application object that was already handed out.
        ChangeOnDisk(fileName, "ATVDATA 1", "[EHT]", "Duty=200")
        Assert.True(Api.FileRefresh())
        Assert.Equal("200", app.Scalars("Duty"))

        ChangeOnDisk(fileName, "not a data file")
        Assert.False(Api.FileRefresh())
        ' When the changed file is no longer a data file, the reload fails with FileReloadingError
        ' (1005).
        Assert.Equal(ErrorCodeEnum.jaldevikErrFileReloadingError, Api.ErrorCode)
    End Sub

    <Fact>
    Public Sub CloseReleasesAndRemovesDocuments()
        Dim fileName As String = TempFile("close.dat")
        Dim app As Object = Api.CreateAppObject(fileName, "EHT")
        app.Scalars("Duty") = "150"
        Api.Run("EHT", fileName)
        ' Run in the data server marks the engine as running. ReleaseObjects is expected to shut
        ' it down.
        Assert.True(app.Engine.IsRunning)
        Api.ReleaseObjects()
        Assert.False(app.Engine.IsRunning)

        Dim document As Object = Api.GetDocument(fileName, False)
        Dim service As Object = document.Service
        Dim count As Integer = Api.Documents.Count
        Api.FileClose()
        Assert.Null(document.Applications)
        Assert.Equal(0, service.Apps.Count)
        Assert.Equal("", service.Filename)
        ' After FileClose the document has no applications and its service has no file name. It
        ' still stays registered, so the count doesn't change.
        Assert.Equal(count, Api.Documents.Count)
        Api.ReleaseObjects()
        ' The closed document no longer counts as unsaved, and running every document gives 0.
        Assert.True(Api.IsSaved())
        Assert.Equal(0, Api.Run())

        ' Registering another file drops the closed document.
        Dim other As String = TempFile("other.dat")
        Assert.True(Api.FileOpen(other))
        Assert.Null(Api.GetDocument(fileName, False))
        ' Opening other.dat adds one document and drops the closed one, so the count stays the
        ' same.
        Assert.Equal(count, Api.Documents.Count)
        Api.RemoveDocument(other)
        Assert.Equal(count - 1, Api.Documents.Count)
    End Sub
End Class
