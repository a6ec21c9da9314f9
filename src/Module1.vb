''' <summary>
''' Entry point: parses arguments, processes the document when parsing succeeds, and passes the
''' outcome to CloseHelperApp.
''' </summary>
Module Module1

    <STAThread()>
    Public Sub Main()
        Dim oProcessor As New COOProcessor

        If oProcessor.OOHelperLoadCMD() Then
            oProcessor.CloseHelperApp(oProcessor.ProcessOOFile())
        End If

        oProcessor.CloseHelperApp(False)
    End Sub

End Module
