' Stand-in for the office suite's automation server (com.sun.star.ServiceManager), which is a host
' program and not to be had here. It holds only the members that COOProcessor calls. A conversion
' is handed on to LibreOffice's soffice; printing goes to a plain printer stand-in that writes the
' job to standard output.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("com.sun.star.ServiceManager")>
Public Class ServiceManager
    Public Function Bridge_GetStruct(ByVal sTypeName As String) As Object
        Return New PropertyValue
    End Function
    Public Function createInstance(ByVal sServiceName As String) As Object
        Return New Desktop
    End Function
End Class

Public Class PropertyValue
    Public Name As String
    Public Value As Object
End Class

Public Class Desktop
    Public Function loadComponentFromURL(ByVal sURL As String, ByVal sTarget As String, ByVal nFlags As Integer, ByVal args As Object()) As Object
        Return New Document(New Uri(sURL).LocalPath)
    End Function
End Class

Public Class Document
    Private m_sPath As String
    Private m_sPrinterName As String

    Public Sub New(ByVal sPath As String)
        m_sPath = sPath
    End Sub

    ' Like the bridge, refuses an empty element, which is no PropertyValue.
    Private Shared Function GetArgument(ByVal args As Object(), ByVal sName As String) As Object
        Dim oValue As Object = Nothing
        For Each oArg As PropertyValue In args
            If oArg Is Nothing Then Throw New ArgumentException("An empty element is no PropertyValue.")
            If oArg.Name = sName Then oValue = oArg.Value
        Next
        Return oValue
    End Function

    ' Converts with soffice into a fresh folder, then copies the PDF to the URL's path.
    Public Sub storeToURL(ByVal sURL As String, ByVal args As Object())
        Dim sOutDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sOutDir)
        Try
            Dim oInfo As New ProcessStartInfo("soffice", String.Format("--headless --convert-to ""pdf:{0}"" --outdir ""{1}"" ""{2}""", GetArgument(args, "FilterName"), sOutDir, m_sPath))
            oInfo.UseShellExecute = False
            Using oProcess As Process = Process.Start(oInfo)
                oProcess.WaitForExit()
            End Using
            Dim sPdf As String = Path.Combine(sOutDir, Path.GetFileNameWithoutExtension(m_sPath) & ".pdf")
            If Not File.Exists(sPdf) Then Throw New IOException("soffice did not convert '" & m_sPath & "'.")
            Dim sTarget As String = New Uri(sURL).LocalPath
            File.Copy(sPdf, sTarget, True)
        Finally
            Directory.Delete(sOutDir, True)
        End Try
    End Sub

    Public Sub setPrinter(ByVal args As Object())
        m_sPrinterName = GetArgument(args, "Name")
    End Sub

    Public Sub Print(ByVal args As Object())
        Console.WriteLine("Printed '{0}' on '{1}': CopyCount={2}, Collate={3}, Pages={4}", m_sPath, m_sPrinterName, GetArgument(args, "CopyCount"), GetArgument(args, "Collate"), GetArgument(args, "Pages"))
    End Sub
End Class
