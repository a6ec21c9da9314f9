' Drives an office suite over COM to either print a document or export it to PDF, as the command
' line chooses. OOHelperLoadCMD must run first: it reads the arguments into the public fields and
' m_sHelperAction, which the later methods read. ProcessOOFile then checks the source file,
' creates the office ServiceManager and Desktop, loads the document hidden and read-only, and
' passes the service manager and document to PrintOOFile or SaveAsPDF. Both build their UNO
' options through MakePropertyValue, and ReleaseCOMServer closes and frees the COM objects after
' the action and after a failed load.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
#End Region 'Imports

Friend Class COOProcessor
    Inherits OOHelper.CCommon


#Region "Member declaration"

    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    ''' <summary>
    ''' Each argument added here becomes an item that PrintOOFile reads back through nFirst and
    ''' nLast.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public m_bOverwriteExistingFile As Boolean = False
    Public m_sDocumentFile As String

#End Region 'Member declaration

#Region "Start-up"

#Region "OOHelper main object routine"
    Public Function OOHelperLoadCMD() As Boolean
        Dim sCmdLine() As String
        Dim bResult As Boolean = False

        ' Index 0 holds the executable path, so the action name is at index 1 and its operands
        ' start at index 2.
        sCmdLine = Environment.GetCommandLineArgs()

        ' Logging is set from "no" until the action's own viewcontrol argument is read, so the
        ' early error messages use that setting.
        SetLogFilePath("no")

        If sCmdLine.Length < 2 Then
            MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        ' Lower-cased so the action matches m_sPRINT or m_sCONVERT whatever its case; any other
        ' action leaves bResult False.
        m_sHelperAction = sCmdLine.GetValue(1).ToString.ToLower


        If m_sHelperAction = m_sPRINT Then
            ' Eight entries including the executable path, with viewcontrol at index 7; extra
            ' arguments are ignored.
            Dim nCMDLineLen As Integer = 8

            If sCmdLine.Length < nCMDLineLen Then
                MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & CStr(sCmdLine.Length) & " of " & CStr(nCMDLineLen) & ".")
                Return False
            End If

            'Application name | action name | Document to print | Printer name | Quantity of copies |
            'Collate | Pages range | viewcontrol
            m_sDocumentFile = sCmdLine.GetValue(2)
            m_sPrinterName = sCmdLine.GetValue(3)
            ' Convert.ToInt32 throws on non-numeric text, and nothing in this method catches it.
            m_nCopiesToPrint = Convert.ToInt32(sCmdLine.GetValue(4))
            ' The flag arrives as a number: "0" gives False and any other integer gives True,
            ' while text such as "true" throws.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(sCmdLine.GetValue(5)))

            ' The single range argument goes to the collection unchanged; its parsing is left to
            ' CRangesCollection.
            m_PagesRange.Add(sCmdLine.GetValue(6))
            SetLogFilePath(sCmdLine.GetValue(7).ToString.ToLower)

            bResult = True

        ElseIf m_sHelperAction = m_sCONVERT Then
            'Application name | action name | Document to convert | Output file format| Output file path | OverwriteExistingFile | viewcontrol
            Dim nCMDLineLen As Integer = 7

            If sCmdLine.Length < nCMDLineLen Then
                MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & CStr(sCmdLine.Length) & " of " & CStr(nCMDLineLen) & ".")
                Return False
            End If

            m_sDocumentFile = sCmdLine.GetValue(2)
            ' Lower-cased because ProcessOOFile compares it with the literal "pdf".
            m_sOutputFMT = sCmdLine.GetValue(3).ToLower
            m_sOutputFilePath = sCmdLine.GetValue(4)
            ' Same numeric flag convention as collate; SaveAsPDF reads it to choose between
            ' overwriting and a unique name.
            m_bOverwriteExistingFile = Convert.ToBoolean(Convert.ToInt32(sCmdLine.GetValue(5)))

            SetLogFilePath(sCmdLine.GetValue(6).ToString.ToLower)

            bResult = True
        End If

        SpannedMsgToLog("OOHelperLoadCMD() succeed.")

        Return bResult


    End Function
#End Region 'OOHelper main object routine


#End Region 'Start-up

#Region ".NET"

#Region "Open office routines"

    ''' <summary>
    ''' Wraps a name/value pair in a UNO PropertyValue struct taken from the service manager's
    ''' bridge, the form in which the office's load, printer, print and store calls take their
    ''' options. The parameters are untyped, so the value keeps whatever type the caller passes
    ''' (Boolean, Integer or String here).
    ''' </summary>
    Public Function MakePropertyValue(ByVal cName, ByVal uValue, ByRef oSM) 'As com.sun.star.beans.PropertyValue
        Dim oPropertyValue 'As com.sun.star.beans.PropertyValue

        oPropertyValue = oSM.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oPropertyValue.Name = cName
        oPropertyValue.Value = uValue

        Return oPropertyValue
    End Function

    Public Function SaveAsPDF(ByRef oSM, ByRef oDoc) As Boolean
        Dim bResult As Boolean = False

        Const cDrawFilterName As String = "draw_pdf_Export"
        Const cImpressFilterName As String = "impress_pdf_Export"
        Const cCalcFilterName As String = "calc_pdf_Export"
        Const cMathFilterName As String = "math_pdf_Export"
        Const cWriterFilterName As String = "writer_pdf_Export"

        Dim cFilterName As String = cWriterFilterName
        ' The filter follows the source document's extension, not the output path: "report.xlsx"
        ' gives calc_pdf_Export, while an unlisted ".docx" or ".odt" keeps the writer default.
        Dim sOutDocFileExt As String = GetFileExt(m_sDocumentFile).ToLower

        Select Case sOutDocFileExt
            Case ".ods", ".ots",
                ".xls", ".xlsx"
                cFilterName = cCalcFilterName

            Case ".odg",
                ".png", ".tif", ".tiff",
                ".jpg", ".wmf", ".emf", ".pcx", ".tga", ".bmp", ".gif", ".svg"
                cFilterName = cDrawFilterName

            Case ".odp",
                ".ppt", ".pptx",
                ".pps"
                cFilterName = cImpressFilterName

            Case ".odf"
                cFilterName = cMathFilterName

            Case Else

        End Select


        ' Without the overwrite flag an existing output file stays, and the PDF takes a unique name.
        If Not m_bOverwriteExistingFile Then m_sOutputFilePath = CreateUniqueFileName(m_sOutputFilePath)

        Try
            ' A relative output path is taken from the current folder.
            Dim oOCfileToSaveAs As New Uri(System.IO.Path.GetFullPath(m_sOutputFilePath))

            'Create the storeToURL filter to set for PDF output 
            Dim oTheFilterArguments(1)
            ' Dim (1) gives two slots. Overwrite is True because the output name was already
            ' settled above, so storeToURL replaces any file at that path.
            oTheFilterArguments(0) = MakePropertyValue("FilterName", cFilterName, oSM)
            oTheFilterArguments(1) = MakePropertyValue("Overwrite", True, oSM)

            'Save output PDF file with storeToURL
            SpannedMsgToLog("SaveAsPDF(): attempt to save file as '" & oOCfileToSaveAs.AbsoluteUri & "'")
            ' storeToURL writes a copy and leaves the loaded document as it was; any exception,
            ' such as one from a bad path, is logged and the method returns False.
            oDoc.storeToURL(oOCfileToSaveAs.AbsoluteUri, oTheFilterArguments)
            SpannedMsgToLog("SaveAsPDF(): storeToURL(...) succeed")

            bResult = True
        Catch ex As Exception
            SpannedMsgToLog("SaveAsPDF() failed! Exception message: '" & ex.Message & "'")

        End Try


        Return bResult
    End Function

    Public Function PrintOOFile(ByRef oSM, ByRef oDoc) As Boolean
        Dim bResult As Boolean = False
        Dim nPageFrom As Integer
        Dim nPageTo As Integer

        'Будем печатать все разом - Validate pages ranges
        Dim nRanges As Integer = m_PagesRange.GetItemsQuantity
        ' An empty collection fails before the printer is touched.
        If nRanges <= 0 Then
            SpannedMsgToLog(" PrintOOFile(): Document printing failed! No page ranges to print!")
            Return False
        End If

        ' Fixed upper bound on page numbers; open-ended ranges are written up to it.
        Dim nTotalPages As Integer = 99999
        Dim sPagesToPrint As String = ""

        ' Builds the page string. For example, ranges (2,5), (7,7) and (4,-1) give
        ' "2-5,7,4-99999". A start above the bound ends the loop and keeps the ranges already
        ' added.
        For i As Integer = 0 To nRanges - 1
            nPageFrom = Maximum(0, m_PagesRange.GetItem(i).nFirst)
            nPageTo = m_PagesRange.GetItem(i).nLast

            If nPageFrom > nTotalPages Then
                SpannedMsgToLog(" PrintOOFile(): Pages range '" & CStr(nPageFrom) & "-" & CStr(nPageTo) & "' is out of the document!")
                Exit For
            End If

            'Kostyl pri peredache cherez TH mojet byt' sgenerim eshche neskolko pravil
            If nPageTo < 0 _
            Or nPageTo > nTotalPages Then
                ' A negative or too-large end means printing up to the bound.
                nPageTo = nTotalPages
            End If

            If sPagesToPrint.Length <> 0 Then
                sPagesToPrint = sPagesToPrint & ","
            End If

            If nPageFrom = nPageTo Then
                sPagesToPrint = sPagesToPrint & CStr(nPageFrom)
            Else
                sPagesToPrint = sPagesToPrint & CStr(nPageFrom) & "-" & CStr(nPageTo)
            End If
        Next

        Try
            'Set printer
            Dim oPrinterDescriptor()
            ReDim oPrinterDescriptor(0)
            oPrinterDescriptor(0) = MakePropertyValue("Name", m_sPrinterName, oSM)
            ' The printer is set before printing so that Print sends the job to it.
            oDoc.setPrinter(oPrinterDescriptor)

            'Print
            Dim oPrintArguments()
            ReDim oPrintArguments(3)
            ' Wait makes Print run synchronously, so ReleaseCOMServer afterwards does not close
            ' the document during printing.
            oPrintArguments(0) = MakePropertyValue("Wait", True, oSM)
            oPrintArguments(1) = MakePropertyValue("CopyCount", m_nCopiesToPrint, oSM)
            oPrintArguments(2) = MakePropertyValue("Collate", m_bCollatePrintedCopies, oSM)
            oPrintArguments(3) = MakePropertyValue("Pages", sPagesToPrint, oSM)

            SpannedMsgToLog("PrintOOFile(): attempt to print document on '" & m_sPrinterName & "'")
            oDoc.Print(oPrintArguments)

            bResult = True
            SpannedMsgToLog("PrintOOFile(): Print(...) method succeed.")

        Catch ex As Exception
            SpannedMsgToLog("PrintOOFile() failed! Exception message: '" & ex.Message & "'")
        End Try


        Return bResult
    End Function

#End Region 'Open office routines

#Region "Closing conversion session"

    ''' <summary>
    ''' Tears down in order: document, then desktop, then service manager. Each step has its own
    ''' Try, so a failure on one object, such as one still unset after a failed load, is logged and
    ''' the others are still released. Terminating the desktop shuts down the office instance. The
    ''' forced collection lets remaining COM wrappers be finalized before the process exits.
    ''' </summary>
    Public Sub ReleaseCOMServer(ByRef oDoc, ByRef oDesk, ByRef oSM)

        'Close the OOo connection
        Try
            If Marshal.IsComObject(oDoc) Then
                oDoc.Close(False)
                FinalReleaseComObject(oDoc)
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oDoc. Exception message: '" & ex.Message & "'")
        End Try


        Try
            If Marshal.IsComObject(oDesk) Then
                oDesk.terminate()
                FinalReleaseComObject(oDesk)
            End If

        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oDesk. Exception message: '" & ex.Message & "'")
        End Try


        Try
            If Marshal.IsComObject(oSM) Then
                FinalReleaseComObject(oSM)
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oSM. Exception message: '" & ex.Message & "'")


        End Try

    End Sub
#End Region 'Closing conversion session

#Region "Main OOHelper routine"

    Public Function ProcessOOFile() As Boolean
        Dim bResult As Boolean = False

        ' Checked before starting the office, so an unreadable path fails without opening a COM
        ' session.
        If Not CanReadTheFile(m_sDocumentFile) Then
            SpannedMsgToLog("ProcessOOFile(): Unable to read from file '" & m_sDocumentFile & "'.")
            Return False
        End If


        ' The full path is turned into a file URI because loadComponentFromURL expects a URL.
        Dim oOCdocFileToOpen As New Uri(System.IO.Path.GetFullPath(m_sDocumentFile))

        Dim oDesk 'As unoidl.com.sun.star.lang.XMultiComponentFactory
        Dim oDoc, oSM
        Try

            ' Late-bound COM creation; if the ProgID cannot be created, control goes to the Catch.
            oSM = CreateObject("com.sun.star.ServiceManager")
            oDesk = oSM.createInstance("com.sun.star.frame.Desktop")

            'Opening the source document to print in hidden mode
            Dim oFileLoadArguments()
            ReDim oFileLoadArguments(1)

            oFileLoadArguments(0) = MakePropertyValue("ReadOnly", True, oSM)
            oFileLoadArguments(1) = MakePropertyValue("Hidden", True, oSM)


            SpannedMsgToLog("ProcessOOFile(): attempt to load file '" & m_sDocumentFile & "'")
            ' "_blank" opens a new frame; ReadOnly and Hidden leave the source unchanged and show
            ' no window.
            oDoc = oDesk.loadComponentFromURL(oOCdocFileToOpen.AbsoluteUri, "_blank", 0, oFileLoadArguments)
            SpannedMsgToLog("ProcessOOFile(): loadComponentFromURL(...) succeed.")
        Catch ex As Exception
            SpannedMsgToLog("ProcessOOFile() is unable to create COM server connection. Exception message: '" & ex.Message & "'")
            ' Whatever was created before the failure is released before returning.
            ReleaseCOMServer(oDoc, oDesk, oSM)

            Return False
        End Try

        If m_sHelperAction = m_sPRINT Then
            bResult = PrintOOFile(oSM, oDoc)

        ElseIf m_sHelperAction = m_sCONVERT Then
            ' Only "pdf" is handled; any other format is logged, returns False and still releases
            ' the session.
            Select Case m_sOutputFMT
                Case "pdf"
                    bResult = SaveAsPDF(oSM, oDoc)
                Case Else
                    SpannedMsgToLog("SaveAsPDF() failed! Unknow output file format: '" & m_sOutputFMT & "'")
            End Select

        Else
            SpannedMsgToLog("ProcessOOFile() error: Invalid action name: '" & m_sHelperAction & "'!")
        End If

        ' Runs after every action once the document has loaded, whether the action succeeded or
        ' not.
        ReleaseCOMServer(oDoc, oDesk, oSM)

        Return bResult
    End Function

#End Region 'Main OOHelper routine


#End Region '.NET

End Class
