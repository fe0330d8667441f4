Imports System.IO

''' <summary>
''' Runs a program's Main in process and hands back its return value and what it printed.
''' </summary>
Module ConsoleRun

    Function Run(ByVal main As Func(Of String(), Integer), ByVal ParamArray args() As String) As (Code As Integer, Output As String)
        Dim saved As TextWriter = Console.Out
        Dim writer As New StringWriter()
        Console.SetOut(writer)
        Try
            Dim code As Integer = main(args)
            Return (code, writer.ToString())
        Finally
            Console.SetOut(saved)
        End Try
    End Function

    Function NewTempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

End Module
