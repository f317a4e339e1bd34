Option Strict Off
Option Explicit On

''' <summary>
''' The codes that JALDEVIKApp.ErrorCode reports; ErrorDescription gives their text.
''' </summary>
Public Enum ErrorCodeEnum
    jaldevikErrNoError = 0
    jaldevikErrNoSuchAppObject = 1001
    jaldevikErrFileNotOpened = 1002
    jaldevikErrNoSuchDocument = 1003
    jaldevikErrFileSaveError = 1004
    jaldevikErrFileReloadingError = 1005
    jaldevikErrCreateAppObj = 1006
    jaldevikErrCalculationAbort = 1007
End Enum

''' <summary>
''' The installation paths that JALDEVIKApp.GetFilePath gives: folders below 10, data files from 10.
''' </summary>
Public Enum FileID
    XeqPath = 1
    XeqFile = 2
    HelpFile = 3
    StaticListFile = 10
    UOMFile = 11
End Enum
