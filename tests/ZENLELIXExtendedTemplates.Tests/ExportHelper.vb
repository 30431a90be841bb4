Imports System.IO

''' <summary>Runs an export against the analysis-program stand-in and returns what it printed.</summary>
Friend Module ExportHelper
    ''' <summary>
    ''' Computed once, on first use of the module, and used as the install root whenever a capture
    ''' is given no folder.
    ''' </summary>
    Friend ReadOnly ProgramFiles As String = FindProgramFiles()

    ''' <summary>
    ''' Walks up from the test binaries' folder to the first ancestor that has a stubs directory.
    ''' </summary>
    Private Function FindProgramFiles() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "stubs", "ProgramFiles")
    End Function

    Friend Function CaptureExport(ByVal export As Action, Optional ByVal programFilesDir As String = Nothing) As String
        ' Points the export's install lookup at the chosen folder. The variable is not reset
        ' afterwards, so it stays set for the rest of the process.
        Environment.SetEnvironmentVariable("PROGRAMFILES", If(programFilesDir, ProgramFiles))
        Dim old = Console.Out, sw As New StringWriter
        Console.SetOut(sw)
        Try
            export()
        Finally
            ' Restored in Finally so that an export which throws does not leave Console writing
            ' into the capture buffer.
            Console.SetOut(old)
        End Try
        Return sw.ToString()
    End Function
End Module
