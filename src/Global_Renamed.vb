' Runs one job described by an XML request file whose path is the first command-line argument.
' Main reads the Section, FriendlyName, PrintStyle and FileToPrint elements into module fields,
' then either converts the file to TIFF, searches it for keywords by PDF text extraction or OCR,
' or hands it to an HTML, PDF or image print form chosen by extension. Those module fields are
' shared state that the later methods read for registry locations, error titles and the target
' file, so Main has to fill them first. Results go back through registry settings (OCRProgress,
' SavedTIFFilename) and keyword files in the temp folder, while log lines and error messages go
' through CLog via WriteToLog and YSUtil_MsgBox. Print settings come from a serialized
' PageSettings file in the app data folder, with registry values as fallback.
Imports System.IO
Imports System.Xml
Imports System.Drawing.Printing
Imports Gnostice.PDFOne
Imports Atalasoft.Ocr
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Pdf
Imports Atalasoft.Pdf.TextExtract

Module Global_Renamed
    'This Module contains PrintHelper.Main(), which gets called by Windows automatically upon startup
    Public Const m_licensePDFOne As String = "YOUR-PDFONE-LICENSE-KEY"
    Public Const m_licenseDocumentStudio As String = "YOUR-DOCUMENTSTUDIO-LICENSE-KEY"

    ''' <summary>
    ''' Set from the request's PrintStyle element; Main compares it with "Convert" and "PerformOCR",
    ''' and any other value, including an empty one, means print by file extension.
    ''' </summary>
    Public m_printStyle As String
    ''' <summary>
    ''' Registry application key read in Main; the OCR progress writes, the copy and collate lookups
    ''' and YSUtil_GetAppDataFolder all use it as the GetSetting/SaveSetting application name.
    ''' </summary>
    Public m_appTitle As String
    ''' <summary>
    ''' Filled from the request XML in Main: m_section is the registry section for per-job settings
    ''' and appears in error titles, and m_fileName is the file to convert, scan or print.
    ''' </summary>
    Public m_section, m_friendlyName, m_fileName As String

    ''' <summary>
    ''' Declared WithEvents so that assigning an engine in ConvertToText connects
    ''' ocrEngine_DocumentProgress through its Handles clause; ConvertToText sets it back to Nothing
    ''' after each OCR run.
    ''' </summary>
    Private WithEvents m_ocrEngine As OcrEngine

    Private Const SW_HIDE As Short = 0
    Private Const WM_CLOSE As Integer = 16

    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' Initialize, StartPrinting and FinishPrinting wrap the three phases of the PDF form; Main
    ''' calls them in that order on one form instance and ignores their Boolean results.
    ''' </summary>
    Public Function Initialize(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.InitializePDFs()
    End Function

    Public Function StartPrinting(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.StartPrintingPDFs()
    End Function

    Public Function FinishPrinting(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.FinishPrintingPDFs()
    End Function

    ''' <summary>
    ''' Entry point; the single-threaded apartment is what Windows Forms needs for the print forms
    ''' created below.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        ' Any runtime error jumps to Err_Main, which reports the last stage marker z and exits, so
        ' the steps after the failure, including deleting the request file, do not run.
        On Error GoTo Err_Main
        Dim myKeywordList, myItemEntryId As String
        Dim tmpRequestFullPath As String
        Dim xdDoc As XmlDocument
        Dim xlPrintQueue As XmlNodeList
        Dim myFileExt As String

        Dim frmPHTML As PrintHelperEx.frmPrintHTML
        Dim myfrm As PrintHelperEx.frmPrintPDF
        Dim myfrmIMAGE As PrintHelperEx.frmPrintIMAGE

        Dim z As Integer
        Dim msg As String
        Dim functionName As String

        ' z records the stage reached so that Err_Main can name it in its message; for example, a
        ' malformed request file fails during Load and is reported as 6.
        z = 2
        m_appTitle = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile")
        m_section = ""
        m_friendlyName = ""
        m_fileName = ""

        z = 4
        ' With no command-line argument the indexer raises an error, which ends in Err_Main
        ' reporting stage 4.
        tmpRequestFullPath = My.Application.CommandLineArgs(0)

        functionName = "Main"
        msg = "Loading request at " & tmpRequestFullPath
        WriteToLog(functionName, msg)

        z = 6
        xdDoc = New XmlDocument
        ' With no resolver set, Load does not fetch external DTDs or entities named in the request
        ' file.
        xdDoc.XmlResolver = Nothing
        xdDoc.Load(tmpRequestFullPath)

        z = 8
        ' Only the first Section element is read; each element below is handled the same way, by
        ' taking Item(0).
        xlPrintQueue = xdDoc.GetElementsByTagName("Section")
        If Not xlPrintQueue Is Nothing Then
            m_section = xlPrintQueue.Item(0).InnerText
        End If
        xlPrintQueue = Nothing

        z = 10
        xlPrintQueue = xdDoc.GetElementsByTagName("FriendlyName")
        If Not xlPrintQueue Is Nothing Then
            m_friendlyName = xlPrintQueue.Item(0).InnerText
        End If
        xlPrintQueue = Nothing

        z = 12
        xlPrintQueue = xdDoc.GetElementsByTagName("PrintStyle")
        If Not xlPrintQueue Is Nothing Then
            m_printStyle = xlPrintQueue.Item(0).InnerText
        End If
        xlPrintQueue = Nothing

        z = 14
        xlPrintQueue = xdDoc.GetElementsByTagName("FileToPrint")
        If Not xlPrintQueue Is Nothing Then
            m_fileName = xlPrintQueue.Item(0).InnerText
            ' Text starting with exactly "CDATA" (case-sensitive, as Like has no wildcards here)
            ' loses its first six and its last character, e.g. "CDATA[C:\a.pdf]" (15 characters)
            ' gives Mid(s, 7, 8) = "C:\a.pdf".
            If Left(m_fileName, 5) Like "CDATA" Then
                m_fileName = Mid(m_fileName, 7, Len(m_fileName) - 7)
            End If
        End If
        xlPrintQueue = Nothing

        z = 16
        ' The job type is chosen by exact, case-sensitive string comparison.
        If m_printStyle = "Convert" Then
            z = 18

            functionName = "Main"
            msg = "Starting conversion job"
            WriteToLog(functionName, msg)

            ConvertToTiffEx(m_fileName)

            functionName = "Main"
            msg = "Ending conversion job"
            WriteToLog(functionName, msg)

        ElseIf m_printStyle = "PerformOCR" Then
            z = 20
            ' Progress starts at 0 here; the OCR progress handler stores values up to 99 and
            ' ConvertToText stores 100 when it ends.
            SaveSetting(m_appTitle, m_section, "OCRProgress", 0)

            functionName = "Main"
            msg = "Starting OCR job on " & m_fileName
            WriteToLog(functionName, msg)

            myItemEntryId = ""
            myKeywordList = ""

            z = 22
            xlPrintQueue = xdDoc.GetElementsByTagName("ItemEntryId")
            If Not xlPrintQueue Is Nothing Then
                myItemEntryId = xlPrintQueue.Item(0).InnerText & ""
            End If
            xlPrintQueue = Nothing

            z = 24
            xlPrintQueue = xdDoc.GetElementsByTagName("KeywordList")
            If Not xlPrintQueue Is Nothing Then
                myKeywordList = xlPrintQueue.Item(0).InnerText & ""
                ' The keyword list gets the same CDATA trimming as the file name, so a wrapped
                ' "CDATA[a::b]" becomes "a::b".
                If Left(myKeywordList, 5) Like "CDATA" Then
                    myKeywordList = Mid(myKeywordList, 7, Len(myKeywordList) - 7)
                End If
            End If
            xlPrintQueue = Nothing

            z = 26
            ' The returned keyword file name is not used here; the outcome is left in the temp
            ' keyword file and in the OCRProgress setting.
            ConvertToText(m_fileName, myItemEntryId, myKeywordList)

            functionName = "Main"
            msg = "Ending OCR job"
            WriteToLog(functionName, msg)
        Else
            z = 30
            myFileExt = Path.GetExtension(m_fileName)
            ' The extension test ignores letter case through ToUpper, and XML and MHT/MHTML files
            ' go through the HTML form as well as HTM/HTML.
            If myFileExt.ToUpper = ".HTM" Or myFileExt.ToUpper = ".HTML" Or myFileExt.ToUpper = ".XML" _
            Or myFileExt.ToUpper = ".MHT" Or myFileExt.ToUpper = ".MHTML" Then
                functionName = "Main"
                msg = "Initializing HTML print job"
                WriteToLog(functionName, msg)

                frmPHTML = New frmPrintHTML
                frmPHTML.PrintIt()
                frmPHTML = Nothing

                functionName = "Main"
                msg = "Finishing HTML print job"
                WriteToLog(functionName, msg)

            ElseIf myFileExt.ToUpper = ".PDF" Then
                myfrm = New frmPrintPDF

                functionName = "Main"
                msg = "Initializing print job"
                WriteToLog(functionName, msg)
                ' The three PDF phases run in order on the same form, and the form is disposed
                ' only after FinishPrinting.
                Initialize(myfrm)

                functionName = "Main"
                msg = "Starting print job"
                WriteToLog(functionName, msg)
                StartPrinting(myfrm)

                functionName = "Main"
                msg = "Finishing print job"
                WriteToLog(functionName, msg)
                FinishPrinting(myfrm)
                myfrm.Dispose()
                myfrm = Nothing
            Else 'image file
                myfrmIMAGE = New frmPrintIMAGE
                myfrmIMAGE.StartPrintingImages(m_fileName)
                myfrmIMAGE = Nothing
            End If
        End If

        xdDoc = Nothing

        ' The request file is deleted after a completed job unless its name is printerrequest.xml
        ' in any letter case, in which case it is kept.
        If Path.GetFileName(tmpRequestFullPath).ToLower <> "printerrequest.xml" Then
            If File.Exists(tmpRequestFullPath) Then
                File.Delete(tmpRequestFullPath)
                functionName = "PrintHelper.Main"
                msg = "Deleted file " & tmpRequestFullPath
                WriteToLog(functionName, msg)
            End If
        End If

        Exit Sub
Err_Main:
        ' Err.Description gives the message of the error that triggered the jump, and z tells
        ' which stage it came from.
        msg = "Error occurred at line " & z & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, "PrintHelper.Main (" & m_section & ")")
        Exit Sub
    End Sub


    ''' <summary>
    ''' Each call creates a new CLog and saves one entry under "PrintHelperEx" with False as the
    ''' last argument; the ByRef parameters are not changed.
    ''' </summary>
    Public Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage("PrintHelperEx", functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' No dialog is shown: the message is saved through CLog with the title in the function-name
    ''' position and True as the last argument, and buttons is ignored.
    ''' </summary>
    Public Sub YSUtil_MsgBox(ByRef msg As String, ByRef buttons As MsgBoxStyle, ByRef title As String)
        Dim myLog As New CLog
        myLog.SaveMessage("PrintHelperEx", title, msg, True)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Deletes the file when it is there; a missing file is no error.
    ''' </summary>
    Public Sub MyDeleteFile(ByVal fileName As String)
        Dim functionName As String
        Dim msg As String

        If File.Exists(fileName) Then
            File.Delete(fileName)
            functionName = "MyDeleteFile"
            msg = "Deleted file " & fileName
            WriteToLog(functionName, msg)
        End If
    End Sub

    Public Function YSUtil_GetAppDataFolder() As String
        Dim retVal As String

        ' The folder is read under m_appTitle, so it depends on Main having set that field; an
        ' empty result selects the Documents-based default below.
        retVal = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder")
        ' The folder is used as a prefix for file names, so it must end with a separator. The
        ' default does, e.g. "...\Documents\Elneto Software\".
        If retVal = "" Then
            retVal = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Elneto Software\"
        End If
        YSUtil_GetAppDataFolder = retVal

    End Function

    ''' <summary>
    ''' Deserializes PageSettings.xml from the app data folder with XmlSerializer. Without that file
    ''' it returns a new default PageSettings; if the file holds another type, TryCast yields
    ''' Nothing; on any error it reports the stage and returns Nothing, because retVal is only
    ''' assigned after the read succeeds.
    ''' </summary>
    Public Function FetchPageSettings() As PageSettings
        Dim retVal As PageSettings
        Dim errNum As Integer

        On Error GoTo Err_FetchPageSettings

        errNum = 2
        retVal = Nothing
        errNum = 4

        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim reader As System.IO.StreamReader
        Dim filename As String
        Dim myPageSettings As PageSettings

        myPageSettings = New PageSettings
        serializer = New System.Xml.Serialization.XmlSerializer(myPageSettings.GetType)
        filename = YSUtil_GetAppDataFolder() & "PageSettings.xml"
        If My.Computer.FileSystem.FileExists(filename) Then
            reader = New System.IO.StreamReader(filename)
            myPageSettings = TryCast(serializer.Deserialize(reader), PageSettings)
            reader.Close()
        End If

        retVal = myPageSettings
        Return retVal
Err_FetchPageSettings:
        Dim myMessage As String = "Error occurred at line " & errNum & ".  Reason: " & Err.Description 'Get the last error message
        YSUtil_MsgBox(myMessage, MsgBoxStyle.OkCancel, m_section & ".FetchPageSettings")
        Return retVal
    End Function

    ''' <summary>
    ''' Prefers the PrinterSettings stored inside the saved PageSettings. When that is not available
    ''' it builds new settings from the registry values Collate (default False) and NumberOfCopies
    ''' (default 1) under m_section. On any error it returns Nothing.
    ''' </summary>
    Public Function FetchPrinterSettings() As PrinterSettings
        Dim retVal As PrinterSettings
        Dim errNum As Integer

        On Error GoTo Err_FetchPrinterSettings

        errNum = 2
        retVal = Nothing
        Dim myPageSettings As PageSettings
        Dim myPrinterSettings As PrinterSettings = Nothing
        errNum = 4

        myPageSettings = FetchPageSettings()
        errNum = 6
        If Not myPageSettings Is Nothing Then
            myPrinterSettings = myPageSettings.PrinterSettings
        End If
        If myPrinterSettings Is Nothing Then
            myPrinterSettings = New PrinterSettings
            myPrinterSettings.Collate = CBool(GetSetting(m_appTitle, m_section, "Collate", CStr(False)))
            ' The registry string is converted through Integer to Short, e.g. "3" gives three
            ' copies; a non-numeric value raises an error, and the function then returns Nothing.
            myPrinterSettings.Copies = CShort(CInt(GetSetting(m_appTitle, m_section, "NumberOfCopies", CStr(1))))
        End If

        retVal = myPrinterSettings
        Return retVal
Err_FetchPrinterSettings:
        Dim myMessage As String = "Error occurred at line " & errNum & ".  Reason: " & Err.Description 'Get the last error message
        YSUtil_MsgBox(myMessage, MsgBoxStyle.OkCancel, m_section & ".FetchPrinterSettings")
        Return retVal
    End Function

    ''' <summary>
    ''' A PrintDocument for the print forms, with the settings of FetchPrinterSettings and
    ''' FetchPageSettings where they give any.
    ''' </summary>
    Public Function NewPrintDocument(ByVal documentName As String) As PrintDocument
        ' FetchPrinterSettings already reads the page settings once, and they are read again here.
        ' A Nothing from either call leaves the PrintDocument's own default in place.
        Dim retVal As New PrintDocument
        Dim myPrinterSettings As PrinterSettings = FetchPrinterSettings()
        Dim myPageSettings As PageSettings = FetchPageSettings()

        retVal.DocumentName = documentName
        If Not myPrinterSettings Is Nothing Then
            retVal.PrinterSettings = myPrinterSettings
        End If
        If Not myPageSettings Is Nothing Then
            retVal.DefaultPageSettings = myPageSettings
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Rasterizes the input through an Atalasoft Workspace. Each page is saved as a separate
    ''' numbered TIFF, and then all pages are saved together as one TIFF beside the input. The
    ''' combined path is stored in the SavedTIFFilename setting and returned. On error, the setting
    ''' holds "Error" and the return value is empty.
    ''' </summary>
    Private Function ConvertToTiffEx(ByVal myTempFullPath As String) As String
        On Error GoTo Err_ConvertToTiffEx

        Dim retVal As String = ""
        ' m_appTitle is read from the same key in Main without a default. This read falls back to
        ' "ElnetoSoftware - Outlook", so the two values can differ when the key is missing.
        Dim appNameSpace As String = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware - Outlook")
        Dim z As Integer
        Dim tiffFileName As String
        Dim pageImage As AtalaImage
        Dim decPDF As PdfDecoder

        Dim saveToTIFF As TiffEncoder
        Dim pageName As String

        Dim inputDocument As Workspace
        Dim numPages As Integer
        Dim myMessage As String
        Dim functionName As String
        Dim msg As String

        z = 2
        decPDF = New PdfDecoder
        ' Registering a PDF decoder at 300 DPI lets Workspace.Open rasterize PDF pages into
        ' images.
        decPDF.Resolution = 300
        Atalasoft.Imaging.Codec.RegisteredDecoders.Decoders.Add(decPDF)

        z = 4
        functionName = "ConvertToTiffEx"
        msg = "Working on: " & myTempFullPath
        WriteToLog(functionName, msg)

        inputDocument = New Workspace
        inputDocument.Open(myTempFullPath)

        numPages = inputDocument.Images.Count
        functionName = "ConvertToTiffEx"
        msg = "Number of images: " & numPages
        WriteToLog(functionName, msg)

        z = 8
        ' The combined TIFF sits beside the input, e.g. "C:\t\doc.pdf" gives "C:\t\doc.tif".
        tiffFileName = Path.ChangeExtension(myTempFullPath, ".tif")
        saveToTIFF = New Atalasoft.Imaging.Codec.TiffEncoder
        saveToTIFF.Compression = TiffCompression.Lzw
        saveToTIFF.JpegQuality = 100

        z = 6
        ' save each page as its own tiff file
        For pageNum As Integer = 0 To inputDocument.Images.Count - 1
            pageImage = inputDocument.Images.Item(pageNum)

            ' GIF input is recognized only by a path ending in "GIF" or "gif" exactly. Such pages
            ' are tagged 100 DPI and all others 300 DPI; only the resolution tag is set, the pixel
            ' size is unchanged.
            If myTempFullPath.EndsWith("GIF") Or _
               myTempFullPath.EndsWith("gif") Then
                pageImage.Resolution = New Dpi(100, 100, ResolutionUnit.DotsPerInch)
            Else
                pageImage.Resolution = New Dpi(300, 300, ResolutionUnit.DotsPerInch)
            End If

            ' Page numbers in file names are 1-based, e.g. page index 0 of "C:\t\doc.tif" is saved
            ' as "C:\t\doc-1.tif"; Replace changes every ".tif" found in the path.
            pageName = tiffFileName.Replace(".tif", "-" & pageNum + 1 & ".tif")
            pageImage.Save(pageName, saveToTIFF, Nothing)

            functionName = "ConvertToTiffEx"
            msg = "Saving image " & pageName
            WriteToLog(functionName, msg)
            pageImage = Nothing
        Next

        z = 10
        ' After the per-page files are written, the whole workspace is saved again into the single
        ' combined file with the same LZW encoder.
        inputDocument.Save(tiffFileName, saveToTIFF)
        inputDocument.Dispose()
        inputDocument = Nothing
        z = 12

        decPDF.Dispose()
        decPDF = Nothing

        retVal = tiffFileName
        ' The result is written under the profile name read above, which may differ from
        ' m_appTitle, and under m_section.
        SaveSetting(appNameSpace, m_section, "SavedTIFFilename", tiffFileName)
        Return retVal
Err_ConvertToTiffEx:
        myMessage = "Error occurred at line " & z & ".  Reason: " & Err.Description 'Get the last error message
        YSUtil_MsgBox(myMessage, MsgBoxStyle.OkCancel, m_section & ".PrintHelperEx.ConvertToTiffEx")
        Err.Clear() 'Clear the error
        ' On failure this setting holds "Error" instead of a path, and the function returns the
        ' empty string that retVal started with.
        SaveSetting(appNameSpace, m_section, "SavedTIFFilename", "Error")
        Return retVal
    End Function

    ''' <summary>
    ''' Looks for any keyword from the "::"-separated list in the input. PDFs are first searched
    ''' through their embedded text, and OCR is used when that gives no keyword file. On a match, a
    ''' temp file named after itemEntryId is written and its path returned. The input file is
    ''' deleted, and OCRProgress is set to 100 at the end, even after an exception, which is only
    ''' logged.
    ''' </summary>
    Private Function ConvertToText(ByVal myTempFullPath As String, ByVal itemEntryId As String, ByVal keywordList As String) As String
        Dim retVal As String
        Dim doProcess As Boolean
        Dim mySearchLine As String
        Dim myKeyword As String
        Dim analyzeFileName As String
        Dim found As Integer
        Dim keywordArr() As String
        Dim iLoop As Integer
        Dim errNum As Integer
        Dim inputFileName As String
        Dim inputDocument As Atalasoft.Imaging.Workspace
        Dim analyzeRecord As System.IO.StreamWriter
        Dim keywordFileName As String
        Dim pageImage As AtalaImage
        Dim pageImageCount As Integer
        Dim blur As Atalasoft.Imaging.ImageProcessing.Filters.BlurGaussianCommand
        Dim unsharp As Atalasoft.Imaging.ImageProcessing.Filters.UnsharpMaskCommand
        Dim ResampleCmd As Atalasoft.Imaging.ImageProcessing.ResampleColormappedToRgbCommand
        Dim tmpErrMessage As String
        Dim textFileName As String
        Dim decPDF As PdfDecoder
        Dim functionName As String
        Dim msg As String

        Try
            retVal = ""
            decPDF = Nothing

            functionName = "ConvertToText"
            msg = "Working on " & myTempFullPath
            WriteToLog(functionName, msg)

            decPDF = New PdfDecoder
            decPDF.Resolution = 200
            Atalasoft.Imaging.Codec.RegisteredDecoders.Decoders.Add(decPDF)

            functionName = "ConvertToText"
            msg = "Added PDF Decoder"
            WriteToLog(functionName, msg)

            errNum = 4
            analyzeFileName = myTempFullPath
            inputDocument = Nothing
            keywordFileName = ""

            ' Text extraction is tried only for paths ending in ".PDF" or ".pdf"; a PDF whose text
            ' matches a keyword skips OCR entirely.
            If (myTempFullPath.EndsWith(".PDF") Or myTempFullPath.EndsWith(".pdf")) Then
                ' extract text first
                errNum = 6
                keywordFileName = ExtractPDFText(myTempFullPath, itemEntryId, keywordList)

                If keywordFileName = "" Then
                    ' did not have text, do OCR procedure
                End If
            End If

            functionName = "ConvertToText"
            msg = "ExtractedTextFile: " & keywordFileName
            WriteToLog(functionName, msg)

            ' OCR runs when no keyword file name came back: for non-PDF input, for a PDF without a
            ' match, and also when the keyword file already existed, because ExtractPDFText then
            ' returns an empty name.
            If keywordFileName = "" Then
                ' need to load it into an atalasoft workspace to get the page
                errNum = 1610
                inputDocument = New Workspace
                errNum = 1620
                inputDocument.Open(analyzeFileName)

                errNum = 1630
                pageImageCount = inputDocument.Images.Count

                errNum = 1640
                functionName = "ConvertToText"
                msg = "Number of images found: " & pageImageCount
                WriteToLog(functionName, msg)

                If (pageImageCount > 0) Then
                    errNum = 18
                    functionName = "ConvertToText"
                    msg = "OCRResources: " & My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar & "OCRResources"
                    WriteToLog(functionName, msg)

                    ' The Tesseract engine loads its data from the OCRResources folder next to the
                    ' executable and must be initialized before Translate.
                    m_ocrEngine = New Tesseract.Tesseract3Engine(My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar & "OCRResources")
                    errNum = 20
                    m_ocrEngine.Initialize()

                    Dim ocrFormat As String = "text/plain"
                    ' used because OCR is not working when doing original image based analysis
                    errNum = 22
                    For iLoop = 0 To inputDocument.Images.Count - 1
                        pageImage = inputDocument.Images.Item(iLoop)
                        ' Making this page the workspace's current image makes the ApplyCommand
                        ' calls below act on it.
                        inputDocument.Image = pageImage
                        errNum = 24

                        doProcess = False
                        pageImage.Resolution = New Dpi(300, 300, ResolutionUnit.DotsPerInch)

                        ' Pages narrower than 1000 pixels are enlarged to three times their width
                        ' and then filtered, e.g. 800 becomes 2400. Pages wider than 2000 are
                        ' halved without filters, e.g. 2400 becomes 1200. Widths from 1000 to 2000
                        ' stay as they are.
                        If pageImage.Width < 1000 Then
                            ResampleCmd = New Atalasoft.Imaging.ImageProcessing.ResampleColormappedToRgbCommand(inputDocument.Image.Size.Width * 3, Atalasoft.Imaging.ImageProcessing.ResampleMethod.BiCubic)
                            ResampleCmd.ApplyToAnyPixelFormat = True
                            inputDocument.ApplyCommand(ResampleCmd)
                            doProcess = True
                        ElseIf pageImage.Width > 2000 Then
                            ResampleCmd = New Atalasoft.Imaging.ImageProcessing.ResampleColormappedToRgbCommand(inputDocument.Image.Size.Width / 2, Atalasoft.Imaging.ImageProcessing.ResampleMethod.BiCubic)
                            ResampleCmd.ApplyToAnyPixelFormat = True
                            inputDocument.ApplyCommand(ResampleCmd)
                        End If

                        ' The Gaussian blur and the unsharp mask run only on pages that were
                        ' enlarged, the blur first.
                        If doProcess Then
                            errNum = 66
                            blur = New Atalasoft.Imaging.ImageProcessing.Filters.BlurGaussianCommand(1.9)
                            inputDocument.ApplyCommand(blur)

                            If Err.Number = 0 Then
                                errNum = 68
                                unsharp = New Atalasoft.Imaging.ImageProcessing.Filters.UnsharpMaskCommand(0, 6, 2.5)
                                inputDocument.ApplyCommand(unsharp)
                            End If
                        End If
                        pageImage = Nothing
                    Next

                    errNum = 70
                    ' The processed pages are saved as a multi-page TIFF named after the input,
                    ' e.g. "C:\t\scan.png" gives "C:\t\scan.png-AfterImageProcessing.tif"; this
                    ' file is deleted after OCR.
                    analyzeFileName = analyzeFileName & "-AfterImageProcessing.tif"
                    Dim TiffEnc As New TiffEncoder

                    TiffEnc.Compression = TiffCompression.Lzw
                    errNum = 72
                    inputDocument.Save(analyzeFileName, TiffEnc)

                    functionName = "ConvertToText"
                    msg = "Raw image: " & analyzeFileName
                    WriteToLog(functionName, msg)

                    inputDocument.Dispose()
                    inputDocument = Nothing

                    errNum = 74
                    ' The OCR output goes beside the input with a .txt extension, e.g.
                    ' "C:\t\scan.png" gives "C:\t\scan.txt"; that text file is not deleted
                    ' afterwards.
                    textFileName = myTempFullPath.Replace(Path.GetExtension(myTempFullPath), ".txt")
                    ' The input's file name with its extension is written as the first line of the
                    ' keyword file.
                    inputFileName = Path.GetFileName(myTempFullPath)

                    errNum = 76
                    Dim sourceImageSource As New Atalasoft.Imaging.FileSystemImageSource(analyzeFileName, True)
                    errNum = 78
                    ' OCR runs on the saved processed TIFF, not on the pages in memory, and writes
                    ' plain text to the path held in textFileName.
                    m_ocrEngine.Translate(sourceImageSource, ocrFormat, textFileName)

                    Dim analyzeFile As System.IO.StreamReader
                    errNum = 80
                    analyzeFile = New System.IO.StreamReader(textFileName)
                    mySearchLine = analyzeFile.ReadToEnd()

                    functionName = "ConvertToText"
                    msg = "OCR Engine returned text: " & mySearchLine
                    WriteToLog(functionName, msg)

                    analyzeFile.Close()
                    analyzeFile.Dispose()
                    analyzeFile = Nothing

                    Dim spl(0) As String
                    spl(0) = "::"
                    errNum = 82
                    ' Keywords are separated by "::" and empty pieces are dropped, e.g. "invoice::
                    ' total ::::paid" yields "invoice", " total " and "paid", and Trim then turns
                    ' " total " into "total".
                    keywordArr = keywordList.Split(spl, StringSplitOptions.RemoveEmptyEntries)

                    For iLoop = keywordArr.GetLowerBound(0) To keywordArr.GetUpperBound(0)
                        errNum = 84
                        myKeyword = Trim(keywordArr(iLoop))
                        errNum = 86
                        ' CompareMethod.Text makes the match case-insensitive, and any position
                        ' above zero counts as found; a piece of only spaces trims to an empty
                        ' keyword, which InStr reports at position 1.
                        found = InStr(mySearchLine, myKeyword, CompareMethod.Text)
                        If found Then
                            errNum = 88
                            ' If this itemEntryId file already exists, the match is only logged
                            ' and the loop moves on, so the function then returns an empty string.
                            keywordFileName = System.IO.Path.GetTempPath() & Path.DirectorySeparatorChar & itemEntryId & ".txt"
                            If My.Computer.FileSystem.FileExists(keywordFileName) Then
                                functionName = "ConvertToText"
                                msg = "Keyword file already exists: " & keywordFileName
                                WriteToLog(functionName, msg)
                            Else
                                errNum = 90
                                analyzeRecord = New System.IO.StreamWriter(keywordFileName, True)
                                ' The keyword file holds two lines: the input's file name, then
                                ' the first keyword that matched.
                                analyzeRecord.WriteLine(inputFileName)
                                analyzeRecord.WriteLine(myKeyword)
                                analyzeRecord.Flush()
                                analyzeRecord.Close()
                                analyzeRecord.Dispose()
                                analyzeRecord = Nothing

                                functionName = "ConvertToText"
                                msg = "Writing keyword file: " & keywordFileName
                                WriteToLog(functionName, msg)
                                retVal = keywordFileName
                                Exit For
                            End If
                        End If
                    Next

                    functionName = "ConvertToText"
                    msg = "OCR Engine cleaning up"
                    WriteToLog(functionName, msg)
                    errNum = 92
                    m_ocrEngine.Dispose()
                    m_ocrEngine = Nothing

                    sourceImageSource.Dispose()
                    sourceImageSource = Nothing

                    If Not decPDF Is Nothing Then
                        decPDF.Dispose()
                    End If

                    decPDF = Nothing
                    ' The intermediate processed TIFF is removed once OCR and the keyword search
                    ' are done.
                    MyDeleteFile(analyzeFileName)
                End If
            End If

            ' The input file is deleted whether or not a keyword matched, but an exception jumps
            ' past this call and leaves it in place.
            MyDeleteFile(myTempFullPath)
        Catch ex As Exception
            tmpErrMessage = "Error occurred: " & ex.Message & vbCrLf
            If Not ex.InnerException Is Nothing Then
                tmpErrMessage = tmpErrMessage & "Inner Exception: " & ex.InnerException.Message & vbCrLf
            End If
            tmpErrMessage = tmpErrMessage & "Source: " & ex.Source & vbCrLf
            functionName = "ConvertToText"
            WriteToLog(functionName, tmpErrMessage)

            Dim dataObj As Object
            ' Enumerating ex.Data yields DictionaryEntry items, so each line logs the entry type
            ' name, not the stored keys or values.
            For Each dataObj In ex.Data
                functionName = "ConvertToText"
                msg = "Typename(dataObj): " & TypeName(dataObj)
                WriteToLog(functionName, msg)
            Next

            functionName = "ConvertToText"
            msg = "StackTrace: " & ex.StackTrace
            WriteToLog(functionName, msg)
        End Try

        ' This line runs after both success and a caught exception, so anyone reading OCRProgress
        ' sees 100 once the job is over.
        SaveSetting(m_appTitle, m_section, "OCRProgress", 100)
        Return retVal
    End Function

    ''' <summary>
    ''' Reads all embedded text of the PDF with the Atalasoft text reader and checks it against the
    ''' keyword list with the same rules as ConvertToText. It writes the same two-line keyword file,
    ''' but without the extra separator before itemEntryId. It returns the keyword file path, or an
    ''' empty string when nothing matched, when the file already existed, or when an error came
    ''' before the write.
    ''' </summary>
    Private Function ExtractPDFText(ByVal myTempFullPath As String, ByVal itemEntryId As String, ByVal keywordList As String) As String
        Dim retVal As String
        Dim myList() As String

        Dim myKeyword As String
        Dim found As Integer
        Dim errNum As Integer
        Dim analyzeRecord As System.IO.StreamWriter
        Dim keywordFileName As String
        Dim strPDF As String
        Dim FileStream As System.IO.FileStream
        Dim outReader As PdfTextReader
        Dim doc As PdfTextDocument
        Dim inputFileName As String
        Dim functionName As String
        Dim msg As String

        On Error GoTo Err_ExtractPDFText
        retVal = ""

        errNum = 2
        functionName = "ExtractPDFText"
        msg = "Analyzing text in " & myTempFullPath
        WriteToLog(functionName, msg)

        FileStream = New System.IO.FileStream(myTempFullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        doc = New PdfTextDocument(FileStream)
        outReader = doc.GetPdfTextReader

        ' The whole document text is read into one string before any keyword is searched.
        strPDF = outReader.ReadToEnd()

        functionName = "ExtractPDFText"
        msg = "Text to analyze: " & strPDF
        WriteToLog(functionName, msg)

        Dim spl(0) As String
        spl(0) = "::"

        errNum = 16
        inputFileName = Path.GetFileName(myTempFullPath)
        ' Splitting on "::" and the case-insensitive InStr test match the OCR path.
        myList = keywordList.Split(spl, StringSplitOptions.RemoveEmptyEntries)
        For ndxKeyword As Integer = myList.GetLowerBound(0) To myList.GetUpperBound(0)
            errNum = 18
            myKeyword = Trim(myList(ndxKeyword))

            errNum = 20
            found = InStr(strPDF, myKeyword, CompareMethod.Text)
            If found Then
                errNum = 22
                ' An existing keyword file is left untouched and the loop continues, keeping the
                ' return value empty.
                keywordFileName = Path.GetTempPath() & itemEntryId & ".txt"
                If My.Computer.FileSystem.FileExists(keywordFileName) Then
                    functionName = "ExtractPDFText"
                    msg = "Keyword file already exists: " & keywordFileName
                    WriteToLog(functionName, msg)
                Else
                    errNum = 24
                    analyzeRecord = New System.IO.StreamWriter(keywordFileName, True)
                    analyzeRecord.WriteLine(inputFileName)
                    analyzeRecord.WriteLine(myKeyword)
                    analyzeRecord.Flush()
                    analyzeRecord.Close()
                    analyzeRecord.Dispose()
                    analyzeRecord = Nothing

                    functionName = "ExtractPDFText"
                    msg = "Writing keyword file: " & keywordFileName
                    WriteToLog(functionName, msg)
                    retVal = keywordFileName

                    Exit For
                End If
            End If
        Next

        functionName = "ExtractPDFText"
        msg = "Cleaning up"
        WriteToLog(functionName, msg)
        errNum = 26
        outReader.Close()
        outReader.Dispose()
        doc.Dispose()
        FileStream.Close()
        FileStream.Dispose()

        outReader = Nothing
        doc = Nothing
        FileStream = Nothing

        Return retVal
' The handler reports the stage marker, closes the stream if it was opened, and returns retVal,
' which is empty unless the keyword file had already been written.
Err_ExtractPDFText:
        Dim myMessage As String = "Error occurred at line " & errNum & ".  Reason: " & Err.Description 'Get the last error message
        YSUtil_MsgBox(myMessage, MsgBoxStyle.OkCancel, m_section & ".PrintHelperEx.ExtractPDFText")
        Err.Clear() 'Clear the error
        If Not FileStream Is Nothing Then
            FileStream.Close()
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Opens the PDF with PDFOne, logs the name and value of every text form field that
    ''' GetAllFormFields returns, and returns an empty string in every case. A load failure is
    ''' reported and then field reading goes on; any other error is reported by the outer handler.
    ''' </summary>
    Private Function ExtractPDFFormText(ByVal myTempFullPath As String, ByVal itemEntryId As String, ByVal keywordList As String) As String
        Dim retVal As String = ""

        Dim myPDFDoc As PDFDocument
        Dim objPDFFrmField As PDFFormTextField
        Dim objFrmRsp As System.IO.FileStream
        Dim objList As System.Collections.ArrayList
        Dim iLoop As Integer
        Dim strError As String
        Dim functionName As String
        Dim msg As String
        Dim eX As Exception

        Try
            myPDFDoc = New PDFDocument(m_licensePDFOne)
            objFrmRsp = New System.IO.FileStream(myTempFullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            Try
                ' A load failure is caught here and reported twice through YSUtil_MsgBox, and
                ' execution continues to the field listing.
                myPDFDoc.Load(objFrmRsp)

                functionName = "ExtractPDFFormText"
                msg = "Document loaded: " & myTempFullPath
                WriteToLog(functionName, msg)

            Catch eX
                msg = "Error occurred.  Reason: " & eX.Message
                YSUtil_MsgBox(msg, MsgBoxStyle.OkCancel, m_section & ".PrintHelperEx.ExtractPDFFormText")

                msg = "Error handled, continuing..."
                YSUtil_MsgBox(msg, MsgBoxStyle.OkCancel, m_section & ".PrintHelperEx.ExtractPDFFormText")
            End Try

            ' GetAllFormFields is called with 1 and the Text field type, and each result is cast
            ' to PDFFormTextField before its name and value are logged.
            objList = myPDFDoc.GetAllFormFields(1, PDFFormFieldType.Text)
            For iLoop = 0 To objList.Count - 1
                objPDFFrmField = CType(objList.Item(iLoop), Gnostice.PDFOne.PDFFormTextField)

                msg = "Form Data " & objPDFFrmField.FieldName & ": " & objPDFFrmField.FieldValue
                functionName = "ExtractPDFFormText"
                WriteToLog(functionName, msg)
            Next
            myPDFDoc.Close()
            myPDFDoc.Dispose()
            myPDFDoc = Nothing


        Catch eX
            strError = "Error occurred.  Reason: " & eX.Message
            YSUtil_MsgBox(strError, MsgBoxStyle.OkCancel, m_section & ".PrintHelperEx.ExtractPDFFormText")
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Raised by the Tesseract engine during Translate; each event is logged with its progress,
    ''' validity flag and stage.
    ''' </summary>
    Private Sub ocrEngine_DocumentProgress(ByVal sender As Object, ByVal e As OcrDocumentProgressEventArgs) Handles m_ocrEngine.DocumentProgress
        Dim functionName As String
        Dim msg As String

        functionName = "DocumentProgress"
        msg = "OCRProgress: " & e.Progress & "; ProgressIsValid: " & e.ProgressIsValid & "; Stage: " & e.Stage.ToString
        WriteToLog(functionName, msg)

        If e.ProgressIsValid Then
            ' A reported 100 is stored as 99, so only the final write in ConvertToText marks the
            ' job done; progress that is not valid is only logged.
            If e.Progress = 100 Then
                SaveSetting(m_appTitle, m_section, "OCRProgress", 99)
            Else
                SaveSetting(m_appTitle, m_section, "OCRProgress", e.Progress)
            End If
        End If
    End Sub

End Module
