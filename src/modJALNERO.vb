' Holds module-wide state and a check, used before forced saves, that a file can be written.
' ValidateFile probes a path: it creates and deletes the file when it is absent, or opens it for
' append when it exists. It then maps the outcome to a status code and shows an error box at most
' once per file name for the life of the process.
Option Strict Off
Option Explicit On

Module modJALNERO

#Region "Public Member Variables"

    Public gDocuments As Collection
    Public gJALDEVIKAppCount As Integer

#End Region

#Region "Private Member Variables"

    Private Const sTitle As String = "Aspen EDR"

    ''' <summary>
    ''' Names already reported. The list is never cleared, so a later failure for the same name only
    ''' returns its code, with no message.
    ''' </summary>
    Private ReadOnly reportedAlready As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

#End Region

#Region "API Declarations"

    Public Declare Sub SetVerVB Lib "regaid.dll" (ByVal sVer As String)
    Public Declare Function GetCurVerVB Lib "regaid.dll" (ByVal sVer As String) As Integer

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns 0 when writable, 70 when the file is locked (an I/O error on an existing file, or a
    ''' FileLoadException), and 1 on any other error. A blank name returns 0 without any check.
    ''' </summary>
    Public Function ValidateFile(ByRef sFileName As String) As Short
        Dim iFile As Short
        Dim clsError As System.Exception
        Dim sError As String

        sError = String.Empty
        ValidateFile = 0

        ' A blank or whitespace-only name falls through with code 0 and no message.
        If Trim(sFileName) = "" Then

        ElseIf Dir(sFileName) = "" Then
            ' For a missing file, a file is created for output, closed and deleted, so a
            ' successful probe leaves nothing behind; only a FileLoadException counts as locked.
            iFile = FreeFile()
            Try

                FileOpen(iFile, sFileName, OpenMode.Output)
                FileClose(iFile)
                Kill(sFileName)
            Catch clsError

                If TypeOf clsError Is System.IO.FileLoadException Then
                    ValidateFile = 70
                    sError = clsError.Message
                Else
                    ValidateFile = 1
                    sError = clsError.Message
                End If

            End Try

        Else

            ' For an existing file, opening for append leaves its content intact; any IOException
            ' maps to 70 and other errors map to 1.
            iFile = FreeFile()
            Try

                FileOpen(iFile, sFileName, OpenMode.Append)
            Catch clsError

                If TypeOf clsError Is System.IO.IOException Then
                    ValidateFile = 70
                    sError = clsError.Message

                Else
                    ValidateFile = 1
                    sError = clsError.Message
                End If

            End Try

            ' The handle is closed only if the open succeeded.
            If ValidateFile = 0 Then FileClose(iFile)

        End If

        If ValidateFile <> 0 Then
            If ValidateFile = 70 Then
                sError = "The file " & sFileName & " is locked by another application!" & vbCrLf & vbCrLf & "Description: " & sError
            Else
                sError = "The program can't write to the file " & sFileName & "!" & vbCrLf & vbCrLf & "Description: " & sError
            End If

        End If

        ' Names are compared exactly as given, so two spellings of one path can each produce a
        ' message.
        If (ValidateFile <> 0) AndAlso Not reportedAlready.Contains(sFileName) Then
            MsgBox(sError, MsgBoxStyle.Critical, sTitle)
            reportedAlready.Add(sFileName)
        End If

    End Function

#End Region

End Module
