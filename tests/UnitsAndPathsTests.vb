Option Strict Off
Option Explicit On

Public Class UnitsAndPathsTests
    Inherits ApiTest

    <Fact>
    Public Sub DocumentsTakeTheUnitSetAndLanguageOfTheirMaking()
        Api.UomSet = 4
        Api.UomSet = 7
        Api.Language = 2
        Dim fileName As String = TempFile("units.dat")
        Api.FileOpen(fileName)
        Api.UomSet = 0
        ' 7 and 0 are expected to leave UomSet at 4. The document opened while it was 4 keeps
        ' DefaultUnits 4 and Language 2.
        Assert.Equal(4, Api.UomSet)
        Dim service As Object = Api.GetDocument(fileName, False).Service
        Assert.Equal(4, service.DefaultUnits)
        Assert.Equal(2, service.Language)
    End Sub

    <Fact>
    Public Sub UnitsAndListsComeFromTheDataServer()
        Assert.Equal("psi", Api.GetUomString("Pressure", 2))
        ' Position 9 lies past the three pressure units, and "Colour" has no entry, so both give
        ' "".
        Assert.Equal("", Api.GetUomString("Pressure", 9))
        Assert.Equal("", Api.GetUomString("Colour", 1))

        Dim items As String = Nothing, indices As String = Nothing
        ' GetList joins the items and their 1-based indices with the given separator and returns
        ' the item count. An unknown list gives 0.
        Assert.Equal(4, Api.GetList("TubeLayout", ";", items, indices))
        Assert.Equal("30;60;90;45", items)
        Assert.Equal("1;2;3;4", indices)
        Assert.Equal(0, Api.GetList("Colours", ";", items, indices))

        Dim itemList As Object = Nothing, indexList As Object = Nothing
        Assert.Equal(4, Api.GetListCollection("TubeLayout", itemList, indexList))
        Assert.Equal({"30", "60", "90", "45"}, itemList)
        ' The collection is indexed from 0, so item 3 holds the fourth index, "4".
        Assert.Equal("4", indexList(3))
        Assert.Equal(0, Api.GetListCollection("Colours", itemList, indexList))
    End Sub

    <Fact>
    Public Sub InstallationPathsLieUnderTheApplicationPath()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        ' The folder is expected without a trailing separator, though the data server's
        ' FindAppPath ends its path with one.
        Assert.Equal(folder, Api.GetFilePath(FileID.XeqPath))
        Assert.Equal(folder & Path.DirectorySeparatorChar & "XEQ", Api.GetFilePath(FileID.XeqFile))
        Assert.Equal(folder & Path.DirectorySeparatorChar & "HELP", Api.GetFilePath(FileID.HelpFile))
        Assert.Equal("", Api.GetFilePath(5))

        Dim uomFile As String = Path.Combine(folder, "DAT", "MDB", "UOM.MDB")
        Directory.CreateDirectory(Path.GetDirectoryName(uomFile))
        File.WriteAllText(uomFile, "")
        Try
            Assert.EndsWith("UOM.MDB", Api.GetFilePath(FileID.UOMFile))
            Assert.Equal("", Api.GetFilePath(FileID.StaticListFile))
        Finally
            Directory.Delete(Path.Combine(folder, "DAT"), True)
        End Try
        ' UOMFile gives its path only while UOM.MDB exists. It gives "" again once the DAT folder
        ' is deleted, and StaticListFile gives "" because its file was never made.
        Assert.Equal("", Api.GetFilePath(FileID.UOMFile))
    End Sub
End Class
