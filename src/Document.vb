' Wraps one ATVService as a COM-visible document that owns a set of named apps, and every instance
' starts with a UTILITIES app loaded by New. Callers open a file through OpenDoc, create or look
' up apps by name, run them, and save or refresh them. mFileDateTime holds the file's last-write
' ticks so that FileRefresh reloads the file only when it changed on disk. When AttachForeignApp
' receives an IHNode, the host application's events drive the cycle: the document saves before the
' host calculates or saves, and refreshes controls after calculation ends or stops. FileClose
' destroys every app and UnloadMe releases the service, after which members that check mService
' return early with their default values.
Option Strict Off
Option Explicit On

Imports ATVDataServer
Imports AspenTech.AspenPlus.Happ

''' <summary>
''' The three GUID constants fix the COM class, interface and event identities, and the ProgId is
''' the name clients use to create the object, so registered clients depend on all four staying as
''' they are.
''' </summary>
<ComClass(Document.ClassId, Document.InterfaceId, Document.EventsId), Runtime.InteropServices.ProgId("JALNERO.Document")> Public Class Document
    ' Document
    '
    ' This class implements the Document object of the JALDEVIK API.

#Region "COM GUIDs"

    Public Const ClassId As String = "145afd01-91aa-4dd9-947e-6f8ab0541b5b"
    Public Const InterfaceId As String = "ca176cef-0558-4790-ab3a-0f85f766b664"
    Public Const EventsId As String = "7143b3ac-f5f4-4656-a6d3-88246829ec66"

#End Region

#Region "Private Member Variables"

    Private mService As ATVService
    ''' <summary>
    ''' Set on open and after each successful save, and reset to 0 on close; FileRefresh compares it
    ''' with the file's current last-write ticks to decide whether to reload.
    ''' </summary>
    Private mFileDateTime As Long
    Private mRefCount As Integer
    Private mApplications As Collection
    ''' <summary>
    ''' Wired only when AttachForeignApp gets an IHNode, and set to Nothing otherwise and on unload,
    ''' which stops the event handlers below from firing.
    ''' </summary>
    Private WithEvents mHApp As HappLS

    ''' <summary>
    ''' Guards UnloadMe so its teardown runs at most once.
    ''' </summary>
    Private mUnloaded As Boolean

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns Nothing when the document is closed. Otherwise it returns a fresh collection of
    ''' every app except UTILITIES, so right after New, with only UTILITIES loaded, the result is an
    ''' empty collection rather than Nothing.
    ''' </summary>
    Public ReadOnly Property Applications() As Collection
        Get
            Dim app As Object
            Dim appList As Collection

            Applications = Nothing

            If IsNothing(mService) = True Then
                Exit Property
            End If

            If mService.Apps.Count >= 1 Then

                appList = New Collection

                ' Build own collection, not including UTILITIES (UTL33687)
                For Each app In mService.Apps.Values
                    If app.Name <> "UTILITIES" Then appList.Add(app)
                Next

                Applications = appList

                appList = Nothing
            End If

        End Get
    End Property

    Public ReadOnly Property Service() As Object
        Get
            Return mService
        End Get
    End Property

    ''' <summary>
    ''' These Friend setters forward straight to the service and require an open document, because
    ''' mService is Nothing after FileClose.
    ''' </summary>
    Friend WriteOnly Property Version() As String
        Set(ByVal Value As String)
            mService.Version = Value
        End Set
    End Property

    Friend WriteOnly Property Language() As Short
        Set(ByVal Value As Short)
            mService.Language = Value
        End Set
    End Property

    Friend WriteOnly Property UomSet() As Short
        Set(ByVal Value As Short)
            mService.DefaultUnits = Value
        End Set
    End Property

    Public ReadOnly Property IsSaved() As Boolean
        Get
            ' A closed document reports True.
            Return mService Is Nothing OrElse Not mService.IsDirty
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return mService.Filename
        End Get

        Set(ByVal Value As String)
            mService.Filename = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Sub AttachForeignApp(ByRef objApp As [Object])
        ' Attach the Foreign App object.

        Dim sObjName As String

        ' TypeName gives the runtime type name of the late-bound object. Only an IHNode sets
        ' startup mode 3, adds the console-mode argument list, hands the service the node's Input
        ' element and subscribes to its application's events.
        sObjName = TypeName(objApp)
        If sObjName = "IHNode" Then
            mService.StartUpMode = 3
            mService.CreateDynaList("dynalistHysysArgs").Add("3", 1, "ConsoleMode")
            mService.ForeignApp = objApp.Elements("Input")
            mHApp = objApp.Application
        Else
            ' Any other object detaches the host events, but the service's ForeignApp and startup
            ' mode stay as they were.
            mHApp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' With a name, only that app runs and its code is returned; an unknown name, or a closed
    ''' document (GetApp then returns Nothing), gives jaldevikErrNoSuchAppObject.
    ''' </summary>
    Public Function Run(Optional ByVal AppName As String = "") As Integer
        Dim app As ATVApp
        Dim lReturn As Integer
        If AppName <> "" Then
            app = GetApp(AppName)
            If app Is Nothing Then
                Return ErrorCodeEnum.jaldevikErrNoSuchAppObject
            End If

            Return app.Run()
        End If

        ' Without a name, runs every app except UTILITIES and returns the last non-zero code, or 0
        ' if all return 0. A closed document has nothing to run.
        Run = 0
        If IsNothing(mService) = True Then Exit Function

        For Each app In mService.Apps.Values

            ' Exclude Utilities, UTL33687

            If app.Name <> "UTILITIES" Then
                lReturn = app.Run()
                ' Each non-zero code overwrites the previous one, so app codes 5, 0, 2 in that
                ' order yield 2, while all zeros leave 0.
                If lReturn Then
                    Run = lReturn
                End If
            End If

        Next

    End Function

    ''' <summary>
    ''' An existing app is returned unchanged. Otherwise, if the service file exists, the file is
    ''' reloaded first so an app stored there is reused, and a new empty app is created with the
    ''' service's language and default units only if it is still missing. A closed document or a
    ''' blank name returns Nothing.
    ''' </summary>
    Public Function CreateApp(ByVal AppName As String) As Object
        ' Create an named app.

        Dim objApp As Object

        CreateApp = Nothing

        If IsNothing(mService) = True Then
            Exit Function
        End If

        If AppName = "" Then
            Exit Function
        End If

        objApp = GetApp(AppName)
        If objApp Is Nothing Then

            If Len(Dir(mService.Filename)) > 0 Then

                mService.LoadApp(mService.Filename, mService.Language)


                'check for existing app
                If mService.Apps.ContainsKey(AppName) Then
                    objApp = mService.Apps(AppName)
                End If

                If objApp Is Nothing Then
                    objApp = mService.LoadNewApp(AppName, mService.Language, mService.DefaultUnits)
                End If
            Else
                objApp = mService.LoadNewApp(AppName, mService.Language, mService.DefaultUnits)
            End If
        End If

        CreateApp = objApp

    End Function

    ''' <summary>
    ''' Looks up the service's dictionary by key, so unlike Applications and Run it also finds
    ''' UTILITIES.
    ''' </summary>
    Public Function GetApp(ByVal AppName As String) As Object
        ' Return the named application object or null.

        GetApp = Nothing
        If IsNothing(mService) = True Then
            Exit Function
        End If

        If mService.Apps.ContainsKey(AppName) = True Then
            GetApp = mService.Apps(AppName)
        Else
            GetApp = Nothing
        End If
    End Function

    ''' <summary>
    ''' The file name and time are recorded only after LoadApp reports success; on failure this
    ''' returns Nothing and keeps the previous file name.
    ''' </summary>
    Friend Function OpenDoc(ByVal FileName As String) As Document
        ' Return the Document object or null.

        OpenDoc = Nothing

        If IsNothing(mService) = True Then
            Exit Function
        End If

        If mService.LoadApp(FileName, mService.Language) = True Then

            OpenDoc = Me
            mService.Filename = FileName

            If System.IO.File.Exists(FileName) Then
                ' Capture date and time of flt file.
                With My.Computer.FileSystem.GetFileInfo(FileName)
                    ' Stored as ticks, so any rewrite that changes the last-write time makes the
                    ' next FileRefresh reload the file.
                    mFileDateTime = .LastWriteTime.Ticks
                End With
            End If

        End If

    End Function

    Public Function FileRefresh() As Boolean
        ' Refresh controls on the named applications.

        Dim app As ATVInterfacesVB.IATVApp
        ' Returns False without touching controls when the document is closed, has no file name,
        ' or the file no longer exists; FileName here reads the same mService.Filename.
        If (mService IsNot Nothing) AndAlso mService.Filename <> "" AndAlso System.IO.File.Exists(FileName) Then
            Dim atvfileInfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
            FileRefresh = True

            ' Reloads only when the on-disk time differs from the one recorded at open or at the
            ' last save. The result of LoadApp becomes the return value, and the new time is
            ' stored either way, so the file is not loaded again until it changes once more.
            If mFileDateTime <> atvfileInfo.LastWriteTime.Ticks Then

                ' Load the file.
                FileRefresh = mService.LoadApp(mService.Filename, -1)

                ' Assign new file time, UTL33687
                mFileDateTime = atvfileInfo.LastWriteTime.Ticks

            End If


            ' Call all Forms to pull data from FlowVision .
            Dim bfirstApp As Boolean
            bfirstApp = True
            ' Each app except UTILITIES fills its controls from its four array groups first, then
            ' from its three scalar groups.
            For Each app In mService.Apps.Values
                ' Skip the utilities app, UTL33687
                If app.Name <> "UTILITIES" Then


                    ' Update all controls based upon array settings.
                    app.UpdateControlsInArrays(app.Arrays)
                    app.UpdateControlsInArrays(app.TempArrays)
                    app.UpdateControlsInArrays(app.ResultArrays)
                    app.UpdateControlsInArrays(app.RecapArrays)

                    ' Update all controls based upon scalar settings.
                    app.UpdateControlsInScalars(app.Scalars)
                    app.UpdateControlsInScalars(app.TempScalars)
                    app.UpdateControlsInScalars(app.ResultScalars)

                    ' FireForeignAction(0) goes through the first non-UTILITIES app only, after
                    ' that app's controls are updated, so it fires once per refresh.
                    If bfirstApp Then
                        ' Update all controls based upon changes
                        ' the result of a calculation.
                        app.FireForeignAction(0)
                        bfirstApp = False
                    End If
                End If

            Next app
        End If
    End Function

    ''' <summary>
    ''' Always a forced save to the current file name, so the file is written even when the service
    ''' is not dirty.
    ''' </summary>
    Public Function FileSave() As Boolean
        ' Save result back to FlowVision file.

        Return SaveFile(mService.Filename)

    End Function

    ''' <summary>
    ''' Returns True without writing when the document is closed or has no more than one app, which
    ''' is the state right after New. A forced save first releases the service lock, then lets
    ''' ValidateFile confirm the file is writable. An unforced save writes only when the service is
    ''' dirty and otherwise returns False. After a successful write the new last-write time is
    ''' stored, so the next FileRefresh does not reload the file just written.
    ''' </summary>
    Private Function SaveFile(ByRef sFile As String, Optional ByRef bForced As Boolean = True) As Boolean
        SaveFile = True

        If IsNothing(mService) = True Then
            Exit Function
        End If

        If mService.Apps.Count <= 1 Then
            Exit Function
        End If

        If bForced = True Then
            mService.UnlockFile()
            ' ValidateFile returns 0 for a writable file; a code of 70 or 1 is true here and
            ' aborts the save.
            If JALNERO.ValidateFile(sFile) Then
                SaveFile = False
                Exit Function
            End If
        End If

        ' Try to save FlowVision data file.
        If bForced Or mService.IsDirty Then
            SaveFile = mService.SaveApp(sFile, 1)
            If SaveFile Then
                mFileDateTime = My.Computer.FileSystem.GetFileInfo(sFile).LastWriteTime.Ticks
            End If
        Else
            SaveFile = False
        End If

    End Function

    ''' <summary>
    ''' Returns False only for a closed document, and returns True without writing when at most one
    ''' app is loaded; a blank name saves to the current file.
    ''' </summary>
    Public Function FileSaveAs(Optional ByVal FileName As String = "") As Boolean
        Dim sFileName As String

        FileSaveAs = False

        If IsNothing(mService) = True Then Exit Function

        FileSaveAs = True
        If mService.Apps.Count <= 1 Then Exit Function

        If FileName = "" Then
            sFileName = mService.Filename
        Else
            sFileName = FileName
        End If

        ' save jaldevik file
        FileSaveAs = SaveFile(sFileName)

    End Function

    ''' <summary>
    ''' Apps are destroyed and the list cleared here, so UnloadMe finds it empty; after this call
    ''' mService is Nothing.
    ''' </summary>
    Public Sub FileClose()
        Dim app As ATVApp

        If IsNothing(mService) = True Then
            Exit Sub
        End If

        ' Remove all applications from services.
        For Each app In mService.Apps.Values
            app.Destroy()

        Next

        mService.Apps.Clear()

        mService.Filename = ""
        mFileDateTime = 0

        Call UnloadMe()
    End Sub

    ''' <summary>
    ''' Every document starts with the UTILITIES app. That is why Applications, Run and FileRefresh
    ''' skip that name, and why the save methods treat a single app as nothing to save.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mService = New ATVService
        mService.LoadNewApp("UTILITIES", 1, 1)
        mService.StartUpMode = 2
        mService.ExecutionControl = 0
        mUnloaded = False
    End Sub

    Public Sub PrintApp(ByVal AppName As String, Optional ByVal PrintAllPages As Boolean = False)
        MsgBox("PrintApp not implemented!")

    End Sub

    ''' <summary>
    ''' An unforced save writes pending changes before the host calculates, and the file lock is
    ''' released; Cancel is never set, so the calculation goes ahead.
    ''' </summary>
    Private Sub mHApp_OnBeforeCalculate(ByVal IsStep As Boolean, ByRef Cancel As Boolean) Handles mHApp.OnBeforeCalculate
        SaveFile(mService.Filename, False)
        mService.UnlockFile()
    End Sub

    ''' <summary>
    ''' Writes dirty data to the current file before the host saves; Cancel is left as received.
    ''' </summary>
    Private Sub mHApp_OnBeforeSave(ByVal FileName As String, ByRef Cancel As Boolean) Handles mHApp.OnBeforeSave
        SaveFile(mService.Filename, False)

    End Sub

    ''' <summary>
    ''' FileRefresh reloads the file if the host rewrote it, then updates every app's controls.
    ''' </summary>
    Private Sub mHApp_OnCalculationCompleted() Handles mHApp.OnCalculationCompleted
        FileRefresh()
    End Sub

    ''' <summary>
    ''' Under a lock on the service object, this destroys the apps, drops the host events and the
    ''' foreign link, then releases the service. Exceptions are swallowed, and because mUnloaded is
    ''' already True, a teardown that failed partway is not repeated.
    ''' </summary>
    Private Sub UnloadMe()
        Dim Application As ATVApp

        If mUnloaded Then
            Exit Sub
        End If

        mUnloaded = True

        If IsNothing(mService) = True Then
            Exit Sub
        End If

        Try

            SyncLock mService
                If Not mService.Apps Is Nothing Then

                    ' Remove all applications from services.
                    For Each Application In mService.Apps.Values
                        Application.Destroy()
                    Next

                    mService.Apps.Clear()
                End If

                mHApp = Nothing

                mService.ForeignApp = Nothing
                mService = Nothing
            End SyncLock
        Catch exc As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Locks the service file only when at least one app has a browser attached.
    ''' </summary>
    Private Sub LockFile()
        Dim Application As Object
        Dim anyBrowser As Boolean
        anyBrowser = False
        For Each Application In mService.Apps.Values
            If Not Application.ATVBrowser Is Nothing Then
                anyBrowser = True
                Exit For
            End If
        Next Application

        If anyBrowser Then
            mService.LockFile()
        End If

    End Sub

    ''' <summary>
    ''' Returns False when the document is closed, when any app has a browser attached, or when an
    ''' exception is raised. Otherwise it saves dirty data unforced and asks the service to unlock
    ''' the file.
    ''' </summary>
    Friend Function UnlockFile() As Boolean
        ' Unlock the file if no browser is up.
        Dim Application As Object

        Try
            UnlockFile = True

            If mService Is Nothing Then
                UnlockFile = False
                Exit Function
            End If

            ' Locks the same object that UnloadMe locks before it releases the service, so the two
            ' cannot run over each other.
            SyncLock mService
                For Each Application In mService.Apps.Values
                    If Not Application.ATVBrowser Is Nothing Then
                        UnlockFile = False
                        Exit For
                    End If
                Next Application

                If UnlockFile = True Then
                    ' first save application
                    Call SaveFile(mService.Filename, False)
                    ' try to unlock file it
                    ' will fail if file checkout mode
                    mService.UnlockFile()

                End If
            End SyncLock
        Catch ex As Exception
            UnlockFile = False
        End Try

    End Function

    Private Sub mHApp_OnCalculationStopped() Handles mHApp.OnCalculationStopped
        ' Force update of jaldevik spreadsheets
        FileRefresh()
    End Sub

#End Region

End Class
