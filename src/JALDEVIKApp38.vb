' Adds nothing except a second COM GUID and a version-specific ProgId for the same application.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
<Guid("BB286152-4AC7-44E5-8454-8D2112C85F24"), ProgId("JALNERO.JALDEVIKApp.38.0")> Public Class JALDEVIKApp38
    Inherits JALDEVIKApp
    Public Sub New()
        MyBase.New()

    End Sub

End Class
