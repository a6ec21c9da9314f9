Imports System.IO
Imports Xunit

' Starts the test output folder's OOHelper.exe under Mono, as the calling program does. All
' tests stand in one class, so that soffice runs, which share one profile, never overlap.
Public Class OOHelperTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random folder under
    ''' the temp path and no two tests share input or output files.
    ''' </summary>
    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(m_sDir)
    End Sub

    ''' <summary>
    ''' A file is written only when text is given; a name without text just yields a path in the
    ''' test folder for the helper to create.
    ''' </summary>
    Private Function TempFile(ByVal sName As String, Optional ByVal sText As String = Nothing) As String
        Dim sPath As String = Path.Combine(m_sDir, sName)
        If sText IsNot Nothing Then File.WriteAllText(sPath, sText)
        Return sPath
    End Function

    ' Runs in the test's folder and returns the exit code; the process's standard output and error
    ' come back through sOut and sErr.
    Private Function RunHelper(ByRef sOut As String, ByRef sErr As String, ByVal ParamArray args As String()) As Integer
        Dim sExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OOHelper.exe")
        ' Every argument, the executable's path included, is wrapped in quotes, so an empty range
        ' string or a printer name with a space such as Office Laser still arrives as one
        ' argument.
        Dim oInfo As New ProcessStartInfo("mono", String.Join(" ", {sExe}.Concat(args).Select(Function(a) """" & a & """")))
        ' Relative document and target names given to the helper resolve against the test folder.
        oInfo.WorkingDirectory = m_sDir
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.RedirectStandardError = True
        Using oProcess As Process = Process.Start(oInfo)
            ' Standard error is drained asynchronously while standard output is read to the end,
            ' so the child cannot stall on a full pipe; the exit code is read only after both
            ' streams and the process have ended.
            Dim oErr = oProcess.StandardError.ReadToEndAsync()
            sOut = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            sErr = oErr.Result
            Return oProcess.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub CommandLineErrorsExitWithOne()
        Dim sOut As String = "", sErr As String = ""
        Assert.Equal(1, RunHelper(sOut, sErr))
        Assert.Contains("Not enough quantity of arguments error!", sOut)
        Assert.Equal("", sErr)
        Assert.Equal(1, RunHelper(sOut, sErr, "print", "doc.txt"))
        Assert.Contains("Recieved only 3 of 8", sOut)
        ' An unknown command still exits with 1 even when the argument count is complete.
        Assert.Equal(1, RunHelper(sOut, sErr, "scan", "doc.txt", "pdf", "out.pdf", "1", "no"))
        Assert.Equal("", sErr)
    End Sub

    <Fact>
    Public Sub ConvertWritesPdfAndPageCount()
        Dim sOut As String = "", sErr As String = ""
        Dim sPdf As String = TempFile("doc.pdf"), sLog As String = TempFile("log.txt")
        Assert.Equal(0, RunHelper(sOut, sErr, "convert", TempFile("doc.txt", "Hello"), "pdf", sPdf, "1", sLog))
        Assert.StartsWith("%PDF", File.ReadAllText(sPdf))
        ' Line endings are made uniform so the check holds whether the log uses CRLF or LF.
        Assert.Contains("<!--data-->" & vbLf & "  PageCount=", File.ReadAllText(sLog).Replace(vbCrLf, vbLf))
        ' Relative paths, and a document name without an extension.
        TempFile("notes", "Hello")
        Assert.Equal(0, RunHelper(sOut, sErr, "convert", "notes", "pdf", "notes.pdf", "0", "no"))
        Assert.StartsWith("%PDF", File.ReadAllText(TempFile("notes.pdf")))
    End Sub

    <Fact>
    Public Sub ConvertWithoutOverwriteKeepsTheExistingFile()
        Dim sOut As String = "", sErr As String = ""
        Dim sDoc As String = TempFile("x.txt", "Hello"), sPdf As String = TempFile("x.pdf")
        Assert.Equal(0, RunHelper(sOut, sErr, "convert", sDoc, "pdf", sPdf, "0", "no"))
        Dim first As Byte() = File.ReadAllBytes(sPdf)
        Assert.Equal(0, RunHelper(sOut, sErr, "convert", sDoc, "pdf", sPdf, "0", "no"))
        ' With the overwrite flag at 0 the second run leaves the first PDF byte for byte and
        ' writes its result to a name with a numbered suffix instead.
        Assert.Equal(first, File.ReadAllBytes(sPdf))
        Assert.True(File.Exists(TempFile("x 1.pdf")))
    End Sub

    <Fact>
    Public Sub PrintSendsRangesCopiesAndCollate()
        Dim sOut As String = "", sErr As String = ""
        Assert.Equal(0, RunHelper(sOut, sErr, "print", TempFile("doc.txt", "Hello"), "Office Laser", "2", "1", "1-3;5,all", "no"))
        ' The semicolon becomes a comma, all becomes 0-99999, and the collate flag 1 comes through
        ' as True.
        Assert.Contains("on 'Office Laser': CopyCount=2, Collate=True, Pages=1-3,5,0-99999", sOut)
    End Sub

    <Fact>
    Public Sub PrintWithoutRangesFails()
        Dim sOut As String = "", sErr As String = ""
        Dim sLog As String = TempFile("log.txt")
        Assert.Equal(1, RunHelper(sOut, sErr, "print", TempFile("doc.txt", "Hello"), "Office Laser", "1", "0", "", sLog))
        Assert.Contains("No page ranges to print!", File.ReadAllText(sLog))
        Assert.DoesNotContain("Printed", sOut)
    End Sub
End Class
