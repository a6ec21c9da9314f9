' Shared helpers for a process that drives a COM automation server: it gets the server object,
' records how it was obtained, releases it at the end, and then ends the process with an exit
' code. GetCOMServerObject must run before ReleaseCOMServerObject, because the release step
' depends on the creation status and quit delegate stored by the first call. The file helpers
' check that a file can be read, build output names that do not clash with existing files, and
' guess a text file's encoding from its byte-order mark. All messages go through the inherited
' CLogging methods.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Friend Class CCommon
    Inherits CLogging

    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    ''' <summary>
    ''' When True, GetCOMServerObject always starts a new server instance and never tries to attach
    ''' to one that is already running.
    ''' </summary>
    Public m_bAlwaysCreateNewCOMServerInstance = True
    Public Const msoFalse As Integer = 0
    Public Const msoTrue As Integer = -1
    Public Const msoFeatureInstallNone As Integer = 0
    Public Const msoAutomationSecurityLow As Integer = 1
    Public Enum iCOMServerCreationStatus
        nGetObject = 0
        nCreateObject = 1
        nError = -1
    End Enum
    Public Enum iRetcode
        irc_Ok = 0
        irc_Error = 1
    End Enum
    ''' <summary>
    ''' Win32 call that returns the identifier of the system's active ANSI code page.
    ''' </summary>
    Declare Function GetACP Lib "kernel32" () As Integer
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)
    Private m_COMServerQuitFuncRef As CCommon.COMServerQuit
    Private m_SrvObject = Nothing
    ''' <summary>
    ''' GetCOMServerObject resets this to nError on every call, so it holds nGetObject or
    ''' nCreateObject only after an acquisition succeeds.
    ''' </summary>
    Private m_iCOMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nError
    Public m_sHelperAction As String
    ''' <summary>
    ''' Written out as PageCount in the data block that CloseHelperApp logs on success.
    ''' </summary>
    Public m_ProcessedPagesCounter As Integer = 0
    Public Function Minimum(n1 As Integer, n2 As Integer)
        Minimum = IIf((n1 > n2), n2, n1)
    End Function
    Public Function Maximum(n1 As Integer, n2 As Integer)
        Maximum = IIf((n1 > n2), n1, n2)
    End Function
    Public Function GetFileExt(ByRef sSrcPath As String) As String
        GetFileExt = System.IO.Path.GetExtension(sSrcPath)
    End Function
    ''' <summary>
    ''' Adds " 1", " 2" and so on before the extension until no file has the name. For example, if
    ''' "report.pdf" exists the result is "report 1.pdf".
    ''' </summary>
    Public Function CreateUniqueFileName(ByRef sSrcPath As String) As String
        Dim nIndex As Integer
        Dim sFileExt As String = GetFileExt(sSrcPath)
        ' The base path is computed once, so each new suffix replaces the previous one instead of
        ' piling up. For example, if "report.pdf" and "report 1.pdf" both exist, the loop returns
        ' "report 2.pdf". A path with no extension gets the number added at its end.
        Dim sFilePathWithoutExt As String = sSrcPath.Substring(0, sSrcPath.Length - sFileExt.Length)
        CreateUniqueFileName = sSrcPath
        nIndex = 1
        While System.IO.File.Exists(CreateUniqueFileName)
            CreateUniqueFileName = sFilePathWithoutExt & " " & CStr(nIndex) & sFileExt
            nIndex += 1
        End While
    End Function
    Public Function CanReadTheFile(ByRef sSrcPath As String) As Boolean
        If Not System.IO.File.Exists(sSrcPath) Then
            SpannedMsgToLog("CanReadTheFile() failed! '" & sSrcPath & "' not exist.")
            Return False
        End If
        Try
            ' Opening the file for reading and closing it at once proves it can be read. A
            ' missing, locked or access-denied file ends in the catch and returns False. The
            ' Return inside Using still disposes the stream.
            Using fs As System.IO.FileStream = System.IO.File.OpenRead(sSrcPath)
                SpannedMsgToLog("CanReadTheFile() succeed.")
                Return True
            End Using
        Catch ex As Exception
            SpannedMsgToLog("CanReadTheFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        Return False
    End Function
    Public Function DetectEncodingFromBom(ByVal BOMBytes As Byte()) As System.Text.Encoding
        'UTF7:        &h2b, &h2f, &h76
        'UTF8:        &hef, &hbb, &hbf
        'BigEndianUnicode:  &hfe, &hff
        'Unicode:      &hff, &hfe
        'UTF32:      &hff, &hfe ,&h00 ,&h00
        If BOMBytes(0) = &H2B And BOMBytes(1) = &H2F And BOMBytes(2) = &H76 Then Return Encoding.UTF7
        If BOMBytes(0) = &HEF And BOMBytes(1) = &HBB And BOMBytes(2) = &HBF Then Return Encoding.UTF8
        If BOMBytes(0) = &HFE And BOMBytes(1) = &HFF Then Return Encoding.BigEndianUnicode
        ' This four-byte test has to come before the two-byte test below it, because both start
        ' with the same two bytes. The caller must pass at least four bytes, since indexes up to 3
        ' are read.
        If BOMBytes(0) = &HFF And BOMBytes(1) = &HFE And BOMBytes(2) = &H0 And BOMBytes(3) = &H0 Then Return System.Text.Encoding.UTF32
        If BOMBytes(0) = &HFF And BOMBytes(1) = &HFE Then Return Encoding.Unicode
        If BOMBytes(0) = &H0 And BOMBytes(1) = &H0 And BOMBytes(2) = &HFE And BOMBytes(3) = &HFF Then Return System.Text.Encoding.GetEncoding(12001)
        ' If no known mark matches, the result falls back to Encoding.Default.
        Return System.Text.Encoding.Default
    End Function
    Public Function GetTXTFileEncoding(ByRef sPath As String) As System.Text.Encoding
        Dim BOMBytes(4) As Byte
        ' ASCII stays the result when the file is shorter than four bytes, when fewer than four
        ' bytes are read, or when opening the file throws.
        Dim TXTFileEncoding As System.Text.Encoding = Encoding.ASCII
        Try
            Using fsIn As New System.IO.FileStream(sPath, IO.FileMode.Open, IO.FileAccess.Read)
                If (fsIn.Length < 4) Then
                    Return TXTFileEncoding
                End If
                ' read first 4 bytes to check the BOM
                If fsIn.Read(BOMBytes, 0, 4) <> 4 Then
                    Return TXTFileEncoding
                End If
                TXTFileEncoding = DetectEncodingFromBom(BOMBytes)
                SpannedMsgToLog("GetTXTFileEncoding(): '" & TXTFileEncoding.ToString & "' encoding detected.")
            End Using
        Catch ex As Exception
            SpannedMsgToLog("GetTXTFileEncoding(): failed! Exception text: '" & ex.Message & "'")
        End Try
        Return TXTFileEncoding
    End Function
    ''' <summary>
    ''' Writes the PageCount data block only on success. ExitProcess then ends the process at once
    ''' with exit code 0 (irc_Ok) or 1 (irc_Error). Nothing after the call runs, so any cleanup such
    ''' as ReleaseCOMServerObject must happen before it.
    ''' </summary>
    Public Sub CloseHelperApp(Optional ByVal rc As Boolean = False)
        If (rc = True) Then
            ' The data block lines are written without span wrapping, unlike the status messages
            ' around them.
            TextMsgToLog("<!--data-->")
            TextMsgToLog("PageCount=" + CStr(m_ProcessedPagesCounter))
            TextMsgToLog("<!--/data-->")
            SpannedMsgToLog("CloseHelperApp( 'success' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(iRetcode.irc_Ok)
        Else
            SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(iRetcode.irc_Error)
        End If
    End Sub

    Public Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return m_iCOMServerCreationStatus
    End Function
    Public Function GetCOMServerObject(ByRef sCOMServerName As String, QFunc As COMServerQuit) As Object
        ' Resetting first means that if CreateObject throws, the exception reaches the caller and
        ' the status stays nError.
        m_iCOMServerCreationStatus = iCOMServerCreationStatus.nError
        ' ReleaseCOMServerObject later calls this stored delegate to shut down an instance that
        ' this method created.
        m_COMServerQuitFuncRef = QFunc
        If m_bAlwaysCreateNewCOMServerInstance Then
            m_SrvObject = CreateObject(sCOMServerName)
            m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
            SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")
        Else
            Try
                ' GetObject with an empty path attaches to an already running instance registered
                ' under this name. If none is running it throws, and the catch creates a new
                ' instance instead.
                m_SrvObject = GetObject(, sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                SpannedMsgToLog("GetComServerObject(): Existing instance is opened: '" & sCOMServerName & "'.")
            Catch ex As System.Exception
                m_SrvObject = CreateObject(sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
                SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")
            End Try
        End If
        Return m_SrvObject
    End Function
    Public Sub ReleaseCOMServerObject()
        Try
            ' A non-COM object is only logged, not treated as fatal. Any failure in the steps that
            ' follow falls into the catch below.
            If IsComObject(m_SrvObject) = False Then
                SpannedMsgToLog("ReleaseCOMServerObject() failed: IsComObject(m_SrvObject) = False")
            End If
            ' Only instances created by GetCOMServerObject are quit and released; an instance it
            ' attached to is left running. Before any acquisition the status is nError, so this
            ' branch is skipped then as well.
            If Me.GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                ' The Boolean returned by the delegate is not checked.
                m_COMServerQuitFuncRef.Invoke(m_SrvObject)
                FinalReleaseComObject(m_SrvObject)
                ' Collecting and then waiting for finalizers lets objects awaiting finalization
                ' drop their remaining COM references.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Else
                SpannedMsgToLog("ReleaseCOMServerObject(): COM server instance is not closed.")
            End If
        Catch ex As System.Exception
            SpannedMsgToLog("ReleaseCOMServerObject(): failed! Exception message: '" & ex.Message & "'.")
        End Try
    End Sub
    ''' <summary>
    ''' Callers supply this delegate to run server-specific shutdown on the object passed in.
    ''' </summary>
    Delegate Function COMServerQuit(ByVal x As Object) As Boolean
End Class
