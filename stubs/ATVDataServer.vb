' Stand-in for the host program's data server (ATVDataServer and ATVInterfacesVB), which can't be
' had here. It keeps each application's input values and reads and writes them in a plain text
' format of its own: a first line that marks the format, then "[name]" and name=value lines for
' every application. The calculation engine is not rebuilt: Run only checks the input.
Option Strict Off
Option Explicit On
Imports System.IO

Namespace ATVInterfacesVB

    ''' <summary>What a document calls on an application when it refreshes it.</summary>
    Public Interface IATVApp
        ReadOnly Property Name As String
        ReadOnly Property Arrays As Dictionary(Of String, Object)
        ReadOnly Property TempArrays As Dictionary(Of String, Object)
        ReadOnly Property ResultArrays As Dictionary(Of String, Object)
        ReadOnly Property RecapArrays As Dictionary(Of String, Object)
        ReadOnly Property Scalars As Dictionary(Of String, String)
        ReadOnly Property TempScalars As Dictionary(Of String, String)
        ReadOnly Property ResultScalars As Dictionary(Of String, String)
        Sub UpdateControlsInArrays(ByVal arrays As Dictionary(Of String, Object))
        Sub UpdateControlsInScalars(ByVal scalars As Dictionary(Of String, String))
        Sub FireForeignAction(ByVal action As Integer)
    End Interface

End Namespace

Namespace ATVDataServer

    Public Class ATVService
        Private Const FormatMark As String = "ATVDATA 1"
        Private Const ErrFileMissing As Integer = 2001
        Private Const ErrOtherFormat As Integer = 2002
        Private Const ErrCantWrite As Integer = 2003

        ' Quantity types and their units; a unit's key is its 1-based position.
        Private Shared ReadOnly UomTable As New Dictionary(Of String, String()) From {
            {"Temperature", {"C", "F", "K"}},
            {"Pressure", {"bar", "psi", "kPa"}},
            {"Length", {"mm", "in", "m"}}}

        ' Named lists; an item's index is its 1-based position.
        Private Shared ReadOnly ListTable As New Dictionary(Of String, String()) From {
            {"ShellType", {"E", "F", "G", "H", "J", "K", "X"}},
            {"TubeLayout", {"30", "60", "90", "45"}}}

        Private ReadOnly mLists As New Dictionary(Of String, ATVList)
        Private mExecErrorNum As Integer
        Private mLock As FileStream

        Public Property Apps As New Dictionary(Of String, ATVApp)
        Public Property Filename As String = ""
        Public Property Version As String
        Public Property Language As Integer
        Public Property DefaultUnits As Integer
        Public Property StartUpMode As Integer
        Public Property ExecutionControl As Integer
        Public Property ForeignApp As Object
        Public Property IsDirty As Boolean
        Public Property psfFileGen As PsfFileGen

        Public Function LoadNewApp(ByVal name As String, ByVal language As Integer, ByVal units As Integer) As ATVApp
            Dim app As New ATVApp(name, Me)
            Apps(name) = app
            IsDirty = True
            Return app
        End Function

        ''' <summary>
        ''' Reads every application in the file; one that is already here takes the file's input
        ''' values in place of its own.
        ''' </summary>
        Public Function LoadApp(ByVal fileName As String, ByVal language As Integer) As Boolean
            If Not File.Exists(fileName) Then
                mExecErrorNum = ErrFileMissing
                Return False
            End If
            Dim lines As String() = File.ReadAllLines(fileName)
            If lines.Length = 0 OrElse lines(0) <> FormatMark Then
                mExecErrorNum = ErrOtherFormat
                Return False
            End If
            Dim app As ATVApp = Nothing
            For Each line As String In lines
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim name As String = line.Substring(1, line.Length - 2)
                    If Not Apps.TryGetValue(name, app) Then
                        app = New ATVApp(name, Me)
                        Apps.Add(name, app)
                    End If
                    app.Scalars.Clear()
                ElseIf app IsNot Nothing AndAlso line.Contains("=") Then
                    Dim split As Integer = line.IndexOf("="c)
                    app.Scalars(line.Substring(0, split)) = line.Substring(split + 1)
                End If
            Next
            IsDirty = False
            Return True
        End Function

        Public Function SaveApp(ByVal fileName As String, Optional ByVal mode As Integer = 0) As Boolean
            Dim text As New System.Text.StringBuilder(FormatMark & vbLf)
            For Each app As ATVApp In Apps.Values
                text.Append("[" & app.Name & "]" & vbLf)
                For Each value As KeyValuePair(Of String, String) In app.Scalars
                    text.Append(value.Key & "=" & value.Value & vbLf)
                Next
            Next
            Try
                File.WriteAllText(fileName, text.ToString())
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                mExecErrorNum = ErrCantWrite
                Return False
            End Try
            Me.Filename = fileName
            IsDirty = False
            Return True
        End Function

        Public Function GetExecErrorNum() As Integer
            Return mExecErrorNum
        End Function

        Public Function GetExecError(ByVal code As Integer, ByVal fileName As String) As String
            Select Case code
                Case ErrFileMissing
                    Return "The file " & fileName & " doesn't exist."
                Case ErrOtherFormat
                    Return "The file " & fileName & " is not a data file of this format."
                Case ErrCantWrite
                    Return "The file " & fileName & " can't be written."
                Case Else
                    Return ""
            End Select
        End Function

        Public Sub LockFile()
            UnlockFile()
            mLock = New FileStream(Filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Sub

        Public Sub UnlockFile()
            If mLock IsNot Nothing Then
                mLock.Dispose()
                mLock = Nothing
            End If
        End Sub

        Public Function CreateDynaList(ByVal name As String) As ATVList
            Dim list As ATVList = Nothing
            If Not mLists.TryGetValue(name, list) Then
                list = New ATVList
                mLists.Add(name, list)
            End If
            Return list
        End Function

        Public Function GetUomString(ByVal PQType As String, ByVal key As Object) As String
            Dim units As String() = Nothing
            Dim position As Integer
            If UomTable.TryGetValue(PQType, units) AndAlso Integer.TryParse(CStr(key), position) AndAlso
                position >= 1 AndAlso position <= units.Length Then
                Return units(position - 1)
            End If
            Return ""
        End Function

        Public Function GetListCollection(ByVal ListName As String, ByRef Items As List(Of String), ByRef Indeces As List(Of String)) As Boolean
            Dim list As String() = Nothing
            If Not ListTable.TryGetValue(ListName, list) Then Return False
            If Items Is Nothing Then Items = New List(Of String)
            If Indeces Is Nothing Then Indeces = New List(Of String)
            For position As Integer = 1 To list.Length
                Items.Add(list(position - 1))
                Indeces.Add(CStr(position))
            Next
            Return True
        End Function

        Public Function FindAppPath() As String
            Return Path.GetDirectoryName(GetType(ATVService).Assembly.Location) & Path.DirectorySeparatorChar
        End Function
    End Class

    ''' <summary>What an application imported from a simulator.</summary>
    Public Class PsfFileGen
        Public Property temppsffile As String
    End Class

    Public Class ATVList
        Private ReadOnly mItems As New Dictionary(Of String, Object)

        Public Sub Add(ByVal item As Object, ByVal type As Integer, ByVal key As String)
            mItems(key) = item
        End Sub
    End Class

    ''' <summary>The stand-in has no calculation engine; this records whether one is running.</summary>
    Public Class ATVEngine
        Public Property IsRunning As Boolean

        Public Sub Shutdown()
            IsRunning = False
        End Sub
    End Class

    Public Class ATVApp
        Implements ATVInterfacesVB.IATVApp

        Private Const ContextKey As String = "Context"
        Private Const VaporizerKey As String = "VaporizerType"
        Private Const ErrIncomplete As Integer = 3001

        Private mHost As Object
        Private mContextName As String
        Private mVaporizerType As String

        Public Sub New(ByVal name As String, ByVal service As ATVService)
            Me.Name = name
            ATVService = service
        End Sub

        Public ReadOnly Property Name As String Implements ATVInterfacesVB.IATVApp.Name
        Public ReadOnly Property ATVService As ATVService
        Public Property Engine As ATVEngine
        Public ReadOnly Property Arrays As New Dictionary(Of String, Object) Implements ATVInterfacesVB.IATVApp.Arrays
        Public ReadOnly Property TempArrays As New Dictionary(Of String, Object) Implements ATVInterfacesVB.IATVApp.TempArrays
        Public ReadOnly Property ResultArrays As New Dictionary(Of String, Object) Implements ATVInterfacesVB.IATVApp.ResultArrays
        Public ReadOnly Property RecapArrays As New Dictionary(Of String, Object) Implements ATVInterfacesVB.IATVApp.RecapArrays
        Public ReadOnly Property Scalars As New Dictionary(Of String, String) Implements ATVInterfacesVB.IATVApp.Scalars
        Public ReadOnly Property TempScalars As New Dictionary(Of String, String) Implements ATVInterfacesVB.IATVApp.TempScalars
        Public ReadOnly Property ResultScalars As New Dictionary(Of String, String) Implements ATVInterfacesVB.IATVApp.ResultScalars

        ''' <summary>The stand-in has no user interface, so there is never a browser.</summary>
        Public ReadOnly Property ATVBrowser As Object
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property IsComplete As Boolean
            Get
                Return Scalars.Count > 0
            End Get
        End Property

        ' With no browser there is no control to update.
        Public Sub UpdateControlsInArrays(ByVal arrays As Dictionary(Of String, Object)) Implements ATVInterfacesVB.IATVApp.UpdateControlsInArrays
        End Sub

        Public Sub UpdateControlsInScalars(ByVal scalars As Dictionary(Of String, String)) Implements ATVInterfacesVB.IATVApp.UpdateControlsInScalars
        End Sub

        Public Sub FireForeignAction(ByVal action As Integer) Implements ATVInterfacesVB.IATVApp.FireForeignAction
        End Sub

        Public Sub SetAspenAppContext(ByVal host As Object, ByVal contextName As String, Optional ByVal vaporizerType As String = "")
            mHost = host
            mContextName = contextName
            mVaporizerType = vaporizerType
        End Sub

        ''' <summary>Mode 99 drops what was imported; any other mode imports the recorded context.</summary>
        Public Sub ImportPSF(ByVal mode As Integer)
            If mode = 99 Then
                Scalars.Remove(ContextKey)
                Scalars.Remove(VaporizerKey)
            Else
                Scalars(ContextKey) = mContextName
                If mVaporizerType <> "" Then Scalars(VaporizerKey) = mVaporizerType
                If ATVService.psfFileGen Is Nothing Then ATVService.psfFileGen = New PsfFileGen
                ATVService.psfFileGen.temppsffile = mContextName
            End If
            ATVService.IsDirty = True
        End Sub

        Public Function Run() As Integer
            If Engine Is Nothing Then Engine = New ATVEngine
            Engine.IsRunning = True
            If Not IsComplete Then Return ErrIncomplete
            ResultScalars("InputCount") = CStr(Scalars.Count)
            ATVService.IsDirty = True
            Return 0
        End Function

        Public Sub Destroy()
            If Engine IsNot Nothing Then Engine.Shutdown()
            For Each values As Object In New Object() {Arrays, TempArrays, ResultArrays, RecapArrays, Scalars, TempScalars, ResultScalars}
                values.Clear()
            Next
        End Sub
    End Class

End Namespace
