Option Strict Off
Option Explicit On

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    Private Declare Function GetCurVerVB Lib "regaid.dll" (ByVal sVer As String) As Integer

    <Fact>
    Public Sub BothProgIdsStartAndGiveTheVersion()
        For Each progId As String In {"JALNERO.JALDEVIKApp", "JALNERO.JALDEVIKApp.38.0"}
            Dim app As Object = CreateObject(progId)
            Assert.Equal("38.0.0.380", app.GetVersion())
            Assert.Equal(0, app.ErrorCode)
        Next
        Dim buffer As String = Space(32)
        Assert.Equal(10, GetCurVerVB(buffer))
        Assert.Equal("38.0.0.380", Left(buffer, 10))
    End Sub
End Class
