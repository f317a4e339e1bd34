' Keeps a registry of Document objects keyed by file name and passes open, run, save, refresh,
' close, import and export requests to them. The registry and the instance counter are
' module-level values shared by every instance, and the first constructor call creates them. Most
' public methods reset the error state through ClearError, then leave a code in mErrorCode and
' sometimes text in mErrorDes, which callers read back through ErrorCode and ErrorDescription.
' GetDocument is the central path: it returns a registered document or registers and opens a new
' one, and the app-object, import and export methods build on it. List and unit-of-measure lookups
' use the service of the first registered document, or a new ATVService when none is registered.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ATVDataServer
''' <summary>
''' Exposed to COM under the three identifiers below and this ProgId; because the document registry
''' is module-level, several COM instances see the same documents.
''' </summary>
<ComClass(JALDEVIKApp.ClassId, JALDEVIKApp.InterfaceId, JALDEVIKApp.EventsId), ProgId("JALNERO.JALDEVIKApp")> Public Class JALDEVIKApp

    Public Const ClassId As String = "13242371-a633-48ae-8870-3cd2342d00c9"
    Public Const InterfaceId As String = "9f75de1e-1fbe-4229-bd29-77e649c96f9a"
    Public Const EventsId As String = "860aecaf-d8c0-40e5-bf3f-b029764c4392"

    ''' <summary>
    ''' Result of the last operation; ClearError sets it to jaldevikErrNoError, and it is read back
    ''' through ErrorCode and ErrorDescription.
    ''' </summary>
    Private mErrorCode As Integer

    Private ReadOnly mAppPath As String
    Private ReadOnly mVersion As String

    Private mLanguage As Integer

    Private mUomSet As Integer

    ''' <summary>
    ''' Free text that ErrorDescription shows only for jaldevikErrCalculationAbort and for codes it
    ''' has no fixed message for.
    ''' </summary>
    Private mErrorDes As String

    Public Sub New()
        MyBase.New()
        ' Only the first instance, while the registry is still unset, creates the collection and
        ' zeroes the counter; later instances reuse both.
        If gDocuments Is Nothing Then
            gDocuments = New Collection
            gJALDEVIKAppCount = 0
        End If
        ' FindAppPath goes through GetService, so when no document is registered yet a new
        ' ATVService answers the lookup.
        mAppPath = FindAppPath()
        gJALDEVIKAppCount = gJALDEVIKAppCount + 1
        ClearError()
        mUomSet = 1
        mLanguage = 1
        mVersion = "38.0.0.380"
        ' Each document created later receives this same version string in CreateNewDoc.
        SetVerVB(mVersion)
    End Sub

    ''' <summary>
    ''' Passes the object to every registered document in registry order.
    ''' </summary>
    Sub AttachForeignApp(ByRef objForeignApp As Object)
        Dim tempDocument As Document
        For Each tempDocument In gDocuments
            tempDocument.AttachForeignApp(objForeignApp)
        Next tempDocument
    End Sub

    Function Run(Optional ByVal AppName As String = "", Optional ByVal FileName As String = "") As Integer
        Dim tempDocument As Document
        Dim nRunCode As Integer
        ClearError()
        If FileName <> "" Then
            tempDocument = GetDocument(FileName)
            ' GetDocument's own error code is overwritten here, so a file that could not be opened
            ' reports jaldevikErrNoSuchDocument.
            If tempDocument Is Nothing Then
                mErrorCode = ErrorCodeEnum.jaldevikErrNoSuchDocument
                Run = mErrorCode
            Else
                mErrorCode = tempDocument.Run(AppName)
                Run = mErrorCode
            End If
        Else
            ' Every document is run even after a failure. Each failing code and file name is
            ' appended to mErrorDes, and the returned code becomes
            ' jaldevikErrCalculationAbort.
            For Each tempDocument In gDocuments
                nRunCode = tempDocument.Run(AppName)
                If nRunCode <> ErrorCodeEnum.jaldevikErrNoError Then
                    mErrorCode = ErrorCodeEnum.jaldevikErrCalculationAbort
                    mErrorDes = mErrorDes & vbCrLf & "Error code = " & nRunCode & " during " & tempDocument.FileName & "  " & AppName & " run."
                End If
            Next tempDocument
            ' Remains jaldevikErrNoError when every document succeeds, including when no document
            ' is registered, since ClearError ran first.
            Run = mErrorCode
        End If
    End Function

    ''' <summary>
    ''' For example, after GetDocument fails to open a file, mErrorCode holds the service's
    ''' execution error number; unless that number matches a listed case, the service text saved in
    ''' mErrorDes is returned.
    ''' </summary>
    ReadOnly Property ErrorDescription() As String
        Get
            Select Case mErrorCode
                Case ErrorCodeEnum.jaldevikErrNoSuchAppObject
                    ErrorDescription = "The document doesn't contained the specified application object."
                Case ErrorCodeEnum.jaldevikErrFileNotOpened
                    ErrorDescription = "The specified file doesn't exist or can not be opened."
                Case ErrorCodeEnum.jaldevikErrNoSuchDocument
                    ErrorDescription = "The specified document object doesn't exist."
                Case ErrorCodeEnum.jaldevikErrFileSaveError
                    ErrorDescription = "Error occurred while saving the B-JAC document."
                Case ErrorCodeEnum.jaldevikErrFileReloadingError
                    ErrorDescription = "Error occurred while reloading the B-JAC document."
                Case ErrorCodeEnum.jaldevikErrCreateAppObj
                    ErrorDescription = "Can't create the application object."
                Case ErrorCodeEnum.jaldevikErrCalculationAbort
                    ErrorDescription = "Following error(s) occurred during the calculation:" & vbCrLf & mErrorDes
                Case ErrorCodeEnum.jaldevikErrNoError
                    ErrorDescription = "Normal operation."
                Case Else
                    ErrorDescription = mErrorDes
            End Select
        End Get
    End Property

    ReadOnly Property ErrorCode() As Integer
        Get
            ErrorCode = mErrorCode
        End Get
    End Property

    Property UomSet() As Integer
        Get
            UomSet = mUomSet
        End Get
        Set(value As Integer)
            ' Values outside 1 to 6 are ignored, so setting 7 right after construction leaves 1;
            ' registered documents are not updated, only documents created afterwards.
            If value > 0 And value < 7 Then
                mUomSet = value
            End If
        End Set
    End Property

    Property Language() As Integer
        Get
            Language = mLanguage
        End Get
        Set(ByVal Value As Integer)
            ' No range check; the value is copied into documents created afterwards.
            mLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared collection itself, so adding or removing through it affects every
    ''' instance.
    ''' </summary>
    ReadOnly Property Documents() As Collection
        Get
            Documents = gDocuments
        End Get
    End Property

    Function CreateAppObjectForConsole(ByVal EDRfile As String, ByVal BlockName As String, ByVal AppName As String, ByRef ConsoleMode As Short, ByRef AspenApp As Object, Optional ByVal VaporizerType As String = "") As Object
        Dim appObject As ATVApp
        Dim dlArgs As ATVList
        Dim sBlockName As String
        appObject = CreateAppObject(EDRfile, AppName)
        ' The result stays Nothing, and mErrorCode shows whether the document or the app object
        ' failed.
        If appObject Is Nothing Then Exit Function

        'Create ATVList object just for CreateAppObjectForConsole()
        dlArgs = appObject.ATVService.CreateDynaList("dynalistHysysArgs")
        Call dlArgs.Add("2", 1, "ConsoleMode")

        'Aspen Hysys uses Dynamic Nozzle Solid Port solution which was introduced from V8.0 (XDF=2008)
        'Need to send an ATVList object to ATVApp object which contains XDFFile and ATVModel etc.
        'Need to send ConsoleMode info to ATVApp object which is used to create Dynamic App object
        'Set all of these information to ATVApp object here.

        If Not AspenApp Is Nothing Then
            ' Four characters from position 12 of the name; a name of 11 characters or fewer
            ' yields an empty string, giving a context such as "HX1[]".
            sBlockName = Mid(AspenApp.Name, 12, 4)
        Else
            sBlockName = ""
        End If

        ' The context name is the block name with the extracted part in brackets, e.g. "HX1" and
        ' "0001" give "HX1[0001]".
        Call appObject.SetAspenAppContext(AspenApp, BlockName & "[" & sBlockName & "]", VaporizerType)
        Call appObject.ImportPSF(23)

        If appObject.IsComplete Then
            CreateAppObjectForConsole = appObject
        Else
            CreateAppObjectForConsole = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True whenever the app object exists; the outcome of ImportPSF(99) does not affect
    ''' the result.
    ''' </summary>
    Function ResetDataExtract(ByVal FileName As String, ByVal AppName As String) As Boolean
        Dim appObject As Object
        ResetDataExtract = False
        appObject = GetAppObject(FileName, AppName)
        If Not appObject Is Nothing Then
            Call appObject.ImportPSF(99)
            ResetDataExtract = True
            appObject = Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike GetAppObject this asks the document to create the app; the document comes from
    ''' CreateDocument, so an unregistered file is registered and opened first.
    ''' </summary>
    Function CreateAppObject(ByVal FileName As String, ByVal AppName As String) As Object
        Dim tempDocument As Document
        Dim tempAppObj As Object
        CreateAppObject = Nothing
        tempDocument = CreateDocument(FileName)
        If Not tempDocument Is Nothing Then
            tempAppObj = tempDocument.CreateApp(AppName)
            If tempAppObj Is Nothing Then
                ' Only this branch sets jaldevikErrCreateAppObj; when the document itself fails,
                ' the code left by GetDocument stands.
                mErrorCode = ErrorCodeEnum.jaldevikErrCreateAppObj
                tempDocument = Nothing
            Else
                CreateAppObject = tempAppObj
                tempAppObj = Nothing
                tempDocument = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Goes through GetDocument with OpenFile True, so an unknown file is still registered and
    ''' opened, and a known one is refreshed before the lookup.
    ''' </summary>
    Function GetAppObject(ByVal FileName As String, ByVal AppName As String) As Object
        Dim tempDocument As Document
        Dim tempAppObj As Object
        ClearError()
        GetAppObject = Nothing
        tempDocument = GetDocument(FileName)
        If Not tempDocument Is Nothing Then
            tempAppObj = tempDocument.GetApp(AppName)
            If tempAppObj Is Nothing Then
                mErrorCode = ErrorCodeEnum.jaldevikErrNoSuchAppObject
            Else
                GetAppObject = tempAppObj
            End If
        End If
        tempAppObj = Nothing
        tempDocument = Nothing
    End Function

    Function CreateDocument(ByVal FileName As String) As Object
        CreateDocument = Nothing
        Call ClearError()
        ' GetDocument already creates a document when the name is absent, so this adds only the
        ' extra ClearError.
        CreateDocument = GetDocument(FileName)
    End Function

    ''' <summary>
    ''' Builds a document from the current unit set, language and version, registers it under
    ''' FileName, and first removes every registered document whose service is missing or holds no
    ''' apps.
    ''' </summary>
    Private Function CreateNewDoc(ByRef FileName As String) As Document
        CreateNewDoc = Nothing
        ' A True result from ValidateFile counts as failure here, and the registry is left
        ' untouched.
        If ValidateFile(FileName) Then
            mErrorCode = ErrorCodeEnum.jaldevikErrFileNotOpened
            Exit Function
        End If
        Dim tempDocument As New Document
        Dim ReleasingDoc As Document
        tempDocument.UomSet = mUomSet
        tempDocument.Language = mLanguage
        tempDocument.Version = mVersion
        tempDocument.FileName = FileName
        Dim lstReleasingDocument As List(Of Document) = New List(Of Document)()
        ' Candidates are gathered in one pass and removed in a second.
        For Each ReleasingDoc In gDocuments
            If ReleasingDoc.Service Is Nothing OrElse ReleasingDoc.Service.Apps.Count = 0 Then
                lstReleasingDocument.Add(ReleasingDoc)
            End If
        Next
        ' A closed document has no service and so no file name; it is removed by its place.
        For Each ReleasingDoc In lstReleasingDocument
            ' Scans from the end so that removing an item does not shift the indexes still to be
            ' checked.
            For nIndex As Integer = gDocuments.Count To 1 Step -1
                If gDocuments.Item(nIndex) Is ReleasingDoc Then gDocuments.Remove(nIndex)
            Next
        Next

        ' Adding a key that is already present throws, but GetDocument calls this only for a name
        ' not in the registry.
        gDocuments.Add(tempDocument, FileName)
        CreateNewDoc = tempDocument
        tempDocument = Nothing
    End Function

    ''' <summary>
    ''' A known file is returned and, with OpenFile, refreshed first, and the refresh result is
    ''' ignored; an unknown file is registered through CreateNewDoc and opened when it exists on
    ''' disk.
    ''' </summary>
    Function GetDocument(ByVal FileName As String, Optional ByVal OpenFile As Boolean = True) As Document
        Dim tempDocument As Document
        ClearError()
        GetDocument = Nothing
        ' With OpenFile False, an unknown file is neither created nor opened; Nothing is
        ' returned with jaldevikErrFileNotOpened.
        If gDocuments.Contains(FileName) Then
            tempDocument = gDocuments.Item(FileName)
            If OpenFile Then
                tempDocument.FileRefresh()
            End If
        Else
            tempDocument = Nothing
            If Not OpenFile Then
                mErrorCode = ErrorCodeEnum.jaldevikErrFileNotOpened
                GoTo ExitHere
            End If
        End If
        ' Reached only for an unknown file with OpenFile True.
        If tempDocument Is Nothing Then
            tempDocument = CreateNewDoc(FileName)
            If tempDocument Is Nothing Then
                mErrorCode = ErrorCodeEnum.jaldevikErrFileNotOpened
                GetDocument = Nothing
                Exit Function
            End If
            ' A name Dir does not find still returns the new, unopened document with no error
            ' code.
            If Dir(FileName) <> "" Then
                If tempDocument.OpenDoc(FileName) Is Nothing Then
                    ' The document stays registered even though Nothing is returned; the code and
                    ' text come from its service.
                    mErrorCode = tempDocument.Service.GetExecErrorNum
                    mErrorDes = tempDocument.Service.GetExecError(mErrorCode, FileName)
                    GetDocument = Nothing
                    Exit Function
                End If
            End If
        End If
ExitHere:

        GetDocument = tempDocument
        tempDocument = Nothing
    End Function

    Function FileOpen(ByVal FileName As String) As Boolean
        ' On failure the reason is left in ErrorCode and ErrorDescription.
        If GetDocument(FileName) Is Nothing Then
            FileOpen = False
        Else
            FileOpen = True
        End If
    End Function

    ''' <summary>
    ''' Saves each unsaved document and carries on after a failure; the result is False if any save
    ''' failed, and mErrorDes is not cleared.
    ''' </summary>
    Function FileSave() As Boolean
        Dim tempDocument As Document
        mErrorCode = ErrorCodeEnum.jaldevikErrNoError
        FileSave = True
        For Each tempDocument In gDocuments
            If Not tempDocument.IsSaved Then
                If Not tempDocument.FileSave() Then
                    mErrorCode = ErrorCodeEnum.jaldevikErrFileSaveError
                    FileSave = False
                End If
            End If
        Next tempDocument
        tempDocument = Nothing
    End Function

    ''' <summary>
    ''' Documents remain registered after closing; CreateNewDoc later removes those whose service is
    ''' gone.
    ''' </summary>
    Public Sub FileClose()
        Dim tempDocument As Document
        mErrorCode = ErrorCodeEnum.jaldevikErrNoError
        For Each tempDocument In gDocuments
            tempDocument.FileClose()
        Next tempDocument
    End Sub

    ''' <summary>
    ''' Refreshes every document and carries on after a failure; False if any refresh failed.
    ''' </summary>
    Function FileRefresh() As Boolean
        Dim tempDocument As Document
        mErrorCode = ErrorCodeEnum.jaldevikErrNoError
        FileRefresh = True
        For Each tempDocument In gDocuments
            If Not tempDocument.FileRefresh Then
                mErrorCode = ErrorCodeEnum.jaldevikErrFileReloadingError
                FileRefresh = False
            End If
        Next tempDocument
    End Function

    ''' <summary>
    ''' With no document registered, each call creates a separate ATVService.
    ''' </summary>
    Private Function GetService() As ATVDataServer.ATVService
        If gDocuments.Count > 0 Then
            GetService = gDocuments.Item(1).Service
        Else
            GetService = New ATVDataServer.ATVService
        End If
    End Function

    Function GetUomString(ByVal PQType As String, ByVal key As Object) As String
        GetUomString = GetService.GetUomString(PQType, key)
    End Function

    ''' <summary>
    ''' Joins items and indexes into strings with the separator only between entries, e.g. items A,
    ''' B and C with ";" give "A;B;C"; on service failure Items and Indeces are left unchanged and 0
    ''' is returned.
    ''' </summary>
    Function GetList(ByVal ListName As String, ByVal Separator As String, ByRef Items As String, ByRef Indeces As String) As Integer
        'Return the List Count
        Dim ItemCol As New List(Of String)()
        Dim IndexCol As New List(Of String)()
        If GetService.GetListCollection(ListName, ItemCol, IndexCol) = False Then
            GetList = 0
        Else
            Dim nCount As Short
            Dim lCount As Short
            Dim tempString As String
            lCount = ItemCol.Count
            tempString = ""
            For nCount = 1 To lCount
                tempString = tempString & ItemCol.Item(nCount - 1)
                If nCount <> lCount Then
                    tempString = tempString & Separator
                End If
            Next nCount
            Items = tempString
            ItemCol = Nothing

            tempString = ""
            For nCount = 1 To lCount
                tempString = tempString & IndexCol.Item(nCount - 1)
                If nCount <> lCount Then
                    tempString = tempString & Separator
                End If
            Next nCount
            Indeces = tempString
            IndexCol = Nothing
            GetList = lCount
        End If
    End Function

    Function GetListCollection(ByVal ListName As String, ByRef Items As Object, ByRef Indeces As Object) As Integer
        'Return the List Count
        ' When the service reports failure, Items and Indeces are returned as the service left
        ' them.
        If GetService.GetListCollection(ListName, Items, Indeces) = False Then
            GetListCollection = 0
        Else
            ' Count is read late-bound from whatever collection the service put into Items.
            GetListCollection = Items.Count
        End If
    End Function

    Function GetVersion() As String
        GetVersion = mVersion
    End Function

    ''' <summary>
    ''' mAppPath is taken to end with a separator: XeqPath drops its last character and the other
    ''' cases append to it, e.g. "C:\App\" gives "C:\App" and "C:\App\DAT\MDB\UOM.MDB".
    ''' </summary>
    Function GetFilePath(ByVal nFileID As Integer) As String
        Dim tmpPath As String

        tmpPath = String.Empty

        Select Case nFileID
            Case FileID.XeqPath
                tmpPath = Left(mAppPath, Len(mAppPath) - 1)
            Case FileID.XeqFile
                tmpPath = mAppPath & "XEQ"
            Case FileID.HelpFile
                tmpPath = mAppPath & "HELP"
            Case FileID.StaticListFile
                tmpPath = mAppPath & "DAT\MDB\STATICLIST.MDB"
            Case FileID.UOMFile
                tmpPath = mAppPath & "DAT\MDB\UOM.MDB"
        End Select

        ' For IDs above 9 a path that Dir cannot find becomes empty; an unmatched ID is empty
        ' anyway.
        If tmpPath <> "" And nFileID > 9 Then
            If Dir(tmpPath) = "" Then tmpPath = ""
        End If

        GetFilePath = tmpPath
    End Function

    ''' <summary>
    ''' True when every registered document is saved, and also when none is registered.
    ''' </summary>
    Function IsSaved() As Boolean
        Dim tempDocument As Document
        IsSaved = False
        For Each tempDocument In gDocuments
            If Not tempDocument.IsSaved Then Exit Function
        Next tempDocument
        IsSaved = True
    End Function

    Private Function FindAppPath() As String
        FindAppPath = GetService.FindAppPath()
    End Function

    Public Sub ReleaseObjects()
        Dim tempDocument As Document
        Dim tempApp As ATVApp
        ' Engines are shut down, but documents and application objects stay registered. A closed
        ' document has no Service and is skipped.
        For Each tempDocument In gDocuments
            If Not tempDocument.Service Is Nothing Then
                ' Every app held by the document's service is visited, and apps without an engine
                ' are skipped.
                For Each tempApp In tempDocument.Service.Apps.Values()
                    If Not tempApp.Engine Is Nothing Then
                        tempApp.Engine.Shutdown()
                    End If
                Next tempApp
            End If
        Next tempDocument
    End Sub

    Private Sub ClearError()
        mErrorCode = ErrorCodeEnum.jaldevikErrNoError
        mErrorDes = ""
    End Sub

    ''' <summary>
    ''' Points the service at FileNameToImport so that FileRefresh loads it, restores the original
    ''' name and saves under it, then reapplies the earlier temporary problem definition to the
    ''' named app with ImportPSF(11); True only when that last step runs.
    ''' </summary>
    Function FileImport(ByVal FileName As String, ByVal AppName As String, ByVal FileNameToImport As String) As Boolean
        Dim FileObj As Document
        Dim appObject As ATVApp
        Dim sharedProblemDefn As String
        Dim sharedProblemName As String
        ' With OpenFile False an unregistered file fails here instead of being opened.
        FileObj = GetDocument(FileName, False)
        If Not FileObj Is Nothing AndAlso Not FileObj.Service.psfFileGen Is Nothing Then
            ' Read before the refresh, so the value from before the import is what gets reapplied.
            sharedProblemDefn = FileObj.Service.psfFileGen.temppsffile
            sharedProblemName = FileObj.Service.FileName
            FileObj.Service.FileName = FileNameToImport
            FileImport = FileObj.FileRefresh
            FileObj.Service.FileName = sharedProblemName
            ' Saved under the original name whether or not the refresh succeeded.
            Call FileObj.Service.SaveApp(sharedProblemName)
            If FileImport = True Then
                appObject = FileObj.GetApp(AppName)
                'Check to see the app object and sharedProblemDefn exist
                If Not (appObject Is Nothing) Then
                    If Len(sharedProblemDefn) > 0 Then
                        Call appObject.SetAspenAppContext(Nothing, sharedProblemDefn)
                        Call appObject.ImportPSF(11)
                        Exit Function
                    End If
                End If
            End If
        End If
        FileImport = False
    End Function

    ''' <summary>
    ''' Returns False when the document cannot be obtained; otherwise the save result, after the
    ''' service file name has been set back to FileName.
    ''' </summary>
    Function FileExport(ByVal FileName As String, ByVal FileNameToExport As String) As Boolean
        Dim FileToSave As Document
        FileToSave = GetDocument(FileName)
        If FileToSave Is Nothing Then Exit Function
        FileExport = FileToSave.Service.SaveApp(FileNameToExport)
        FileToSave.Service.FileName = FileName
    End Function

    ''' <summary>
    ''' Same steps as CreateAppObjectForConsole without the console list, reporting only whether the
    ''' app object ends up complete.
    ''' </summary>
    Function ImportPFS(ByVal EDRfile As String, ByVal BlockName As String, ByVal AppName As String, ByRef AspenApp As Object, Optional ByVal VaporizerType As String = "") As Boolean
        Dim appObject As ATVApp
        Dim sBlockName As String
        appObject = CreateAppObject(EDRfile, AppName)
        If appObject Is Nothing Then
            ImportPFS = False
        Else
            If Not AspenApp Is Nothing Then
                sBlockName = Mid(AspenApp.Name, 12, 4)
            Else
                sBlockName = ""
            End If
            Call appObject.SetAspenAppContext(AspenApp, BlockName & "[" & sBlockName & "]", VaporizerType)
            Call appObject.ImportPSF(23)
            ImportPFS = appObject.IsComplete
        End If
    End Function

    ''' <summary>
    ''' Only removes the entry from the registry; the document is not closed here, and an unknown
    ''' name is ignored.
    ''' </summary>
    Sub RemoveDocument(ByVal EDRfile As String)
        If gDocuments.Contains(EDRfile) Then
            gDocuments.Remove(EDRfile)
        End If

    End Sub

End Class
