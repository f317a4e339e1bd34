Option Strict Off
Option Explicit On

''' <summary>
''' Uses JalneRo as a COM client's script does: late-bound, through CreateObject. It makes an
''' application object in the data file, gives it one input value, runs it and saves the file.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Usage: Example.exe <data file> <application name>")
            Return 2
        End If
        Dim fileName As String = args(0)
        Dim appName As String = args(1)

        Dim api As Object = CreateObject("JALNERO.JALDEVIKApp.38.0")
        Console.WriteLine("Version: " & api.GetVersion())
        Dim app As Object = api.CreateAppObject(fileName, appName)
        If app Is Nothing Then PrintError(api) : Return 1
        app.Scalars("InletTemperature") = "80"
        If api.Run(appName, fileName) <> 0 Then PrintError(api) : Return 1
        api.FileSave()
        PrintError(api)
        Console.WriteLine("IsSaved: " & api.IsSaved())
        Return 0
    End Function

    Private Sub PrintError(ByVal api As Object)
        Console.WriteLine("ErrorCode: " & api.ErrorCode)
        Console.WriteLine("ErrorDescription: " & api.ErrorDescription)
    End Sub

End Module
