Option Strict Off
Option Explicit On
Imports AspenTech.AspenPlus.Happ

''' <summary>
''' The tests pass the node to the API as the simulator's data tree. They drive the simulator's
''' events through the HappLS that the node holds.
''' </summary>
Public Class SimulatorTests
    Inherits ApiTest

    ' Characters 12 to 15 of the node's name name the block.
    Private ReadOnly mNode As New IHNode("FlowsheetB:HX01/Data", New HappLS)

    <Fact>
    Public Sub ImportLinksAnApplicationToTheSimulator()
        Dim fileName As String = TempFile("link.dat")
        Assert.True(Api.ImportPFS(fileName, "Block", "EHT", mNode, "Kettle"))
        Dim app As Object = Api.GetAppObject(fileName, "EHT")
        ' The context is the block type followed by characters 12 to 15 of the node's name in
        ' brackets: "Block" and "HX01" give "Block[HX01]".
        Assert.Equal("Block[HX01]", app.Scalars("Context"))
        Assert.Equal("Kettle", app.Scalars("VaporizerType"))

        ' The console variant finds the application that ImportPFS made rather than making another
        ' one.
        Assert.Same(app, Api.CreateAppObjectForConsole(fileName, "Block", "EHT", 1, mNode))
        Assert.True(Api.ResetDataExtract(fileName, "EHT"))
        ' The application held only Context and VaporizerType. After the reset it has no input
        ' values left, so IsComplete is False.
        Assert.False(app.IsComplete)
        Assert.False(Api.ResetDataExtract(fileName, "ACOL"))
        ' An empty application name gives Nothing and CreateAppObj (1006), as CreateAppObject
        ' does.
        Assert.Null(Api.CreateAppObjectForConsole(fileName, "Block", "", 1, mNode))
        Assert.Equal(ErrorCodeEnum.jaldevikErrCreateAppObj, Api.ErrorCode)
    End Sub

    <Fact>
    Public Sub ExportAndImportKeepTheDocumentsName()
        Dim fileName As String = TempFile("linked.dat")
        Api.ImportPFS(fileName, "Block", "EHT", mNode)
        Dim app As Object = Api.GetAppObject(fileName, "EHT")
        Dim exported As String = TempFile("exported.dat")
        Assert.True(Api.FileExport(fileName, exported))
        ' FileExport writes a second file, but the document keeps its own file name.
        Assert.Equal(fileName, Api.GetDocument(fileName, False).FileName)

        Dim other As String = DataFile("other.dat", "EHT", "Duty=150")
        Assert.True(Api.FileImport(fileName, "EHT", other))
        Assert.Equal("150", app.Scalars("Duty"))
        Assert.Equal("Block[HX01]", app.Scalars("Context"))
        ' FileImport replaces Duty from the other file but keeps the linked Context, and it writes
        ' the document's file to disk.
        Assert.Contains("Duty=150", File.ReadAllText(fileName))

        Assert.Equal("Block[HX01]", Api.GetAppObject(exported, "EHT").Scalars("Context"))
        Assert.False(Api.FileImport(exported, "EHT", other))
        Assert.False(Api.FileImport(TempFile("unknown.dat"), "EHT", other))
        Assert.Equal(ErrorCodeEnum.jaldevikErrFileNotOpened, Api.ErrorCode)

        Dim foreign As String = TempFile("foreign.txt")
        File.WriteAllText(foreign, "not a data file")
        Assert.False(Api.FileExport(foreign, exported))
        ' Exporting from a file in another format reports the data server's 2002.
        Assert.Equal(2002, Api.ErrorCode)
    End Sub

    <Fact>
    Public Sub SimulatorEventsSaveAndRefreshTheDocument()
        Dim fileName As String = TempFile("events.dat")
        Api.CreateAppObject(fileName, "EHT").Scalars("Duty") = "150"
        Api.AttachForeignApp(mNode)
        Dim host As HappLS = mNode.Application
        ' The simulator writes its results into the file while it calculates.
        AddHandler host.OnBeforeCalculate,
            Sub(isStep As Boolean, ByRef cancel As Boolean) ChangeOnDisk(fileName, File.ReadAllText(fileName).Replace("150", "175"))
        Assert.True(host.Calculate())
        Dim app As Object = Api.GetAppObject(fileName, "EHT")
        Assert.Equal("175", app.Scalars("Duty"))

        ChangeOnDisk(fileName, "ATVDATA 1", "[EHT]", "Duty=200")
        ' OnCalculationStopped is expected to reload the file too, which brings in "200".
        host.StopCalculation()
        Assert.Equal("200", app.Scalars("Duty"))

        app.Run()
        Assert.False(Api.IsSaved())
        ' Save raises OnBeforeSave, and the document is expected to save itself there. This leaves
        ' nothing unsaved and puts Duty=200 in the file.
        Assert.True(host.Save(fileName))
        Assert.True(Api.IsSaved())
        Assert.Contains("Duty=200", File.ReadAllText(fileName))
    End Sub
End Class
