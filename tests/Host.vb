Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Plays the host: sets CurrentProfile, writes a request file and starts the built program on it,
''' as its users do. Each test works in a folder of its own, whose name is also its request's
''' Section; the program's log is written there too.
''' </summary>
Friend Module Host
    Friend Const Profile As String = "PrintHelperExTests"

    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName & "/"
    End Function

    Function SectionOf(ByVal folder As String) As String
        Return Path.GetFileName(folder.TrimEnd("/"c))
    End Function

    Function Request(ByVal folder As String, ByVal printStyle As String, ByVal fileToPrint As String, Optional ByVal more As String = "") As String
        Return "<Request><Section>" & SectionOf(folder) & "</Section><FriendlyName>Test</FriendlyName><PrintStyle>" & printStyle &
            "</PrintStyle><FileToPrint>" & fileToPrint & "</FileToPrint>" & more & "</Request>"
    End Function

    ''' <summary>Runs the program on the request, written into folder; returns the request file's path.</summary>
    Function RunProgram(ByVal folder As String, ByVal requestXml As String, Optional ByVal requestName As String = "request.xml") As String
        SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", Profile)
        SaveSetting(Profile, "ElnetoSoftware", "AppDataFolder", folder)
        Dim requestPath As String = folder & requestName
        File.WriteAllText(requestPath, requestXml)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintHelperEx.exe") & """ """ & requestPath & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(info)
            Assert.True(program.WaitForExit(300000), "the program did not end")
        End Using
        Return requestPath
    End Function

    Function Setting(ByVal folder As String, ByVal key As String) As String
        Return GetSetting(Profile, SectionOf(folder), key)
    End Function

    Function LogOf(ByVal folder As String) As String
        Return File.ReadAllText(folder & "PrintHelperEx.log")
    End Function

    ''' <summary>Copies the test data's two-page PDF ("Page one invoice", "Page two total") into folder.</summary>
    Function CopyOfTwoPagePdf(ByVal folder As String, ByVal name As String) As String
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "two.pdf"), folder & name)
        Return folder & name
    End Function

    ''' <summary>Writes a PNG of black lines of text on white, 900 pixels wide.</summary>
    Function WriteScan(ByVal fileName As String, ByVal ParamArray lines() As String) As String
        Using picture As New Bitmap(900, 100 + 60 * lines.Length), drawing As Graphics = Graphics.FromImage(picture), myFont As New Font(FontFamily.GenericSansSerif, 28)
            drawing.Clear(Color.White)
            For index As Integer = 0 To lines.Length - 1
                drawing.DrawString(lines(index), myFont, Brushes.Black, 30, 40 + 60 * index)
            Next
            picture.Save(fileName, ImageFormat.Png)
        End Using
        Return fileName
    End Function

    ''' <summary>Runs a Debian program and returns its standard output.</summary>
    Function Output(ByVal program As String, ByVal ParamArray arguments() As String) As String
        Dim info As New ProcessStartInfo(program, String.Join(" ", arguments.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using running As Process = Process.Start(info)
            Output = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
        End Using
    End Function

    ''' <summary>Prints through the program and returns the PDF that the printer stand-in made of the job.</summary>
    Function PrintJob(ByVal folder As String, ByVal fileToPrint As String) As String
        Dim printed As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim before() As String = Directory.GetFiles(printed)
        RunProgram(folder, Request(folder, "Print", fileToPrint))
        For attempt As Integer = 1 To 120
            Dim made() As String = Directory.GetFiles(printed).Except(before).ToArray()
            If made.Length = 1 AndAlso Output("lpstat", "-o") = "" Then Return made(0)
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("nothing was printed")
    End Function

    ''' <summary>What the printed pages show, read by OCR, one entry a page.</summary>
    Function PrintedPages(ByVal pdf As String) As String()
        Dim pages As String = NewFolder()
        Output("pdftoppm", "-r", "150", "-gray", pdf, pages & "page")
        Return Directory.GetFiles(pages).OrderBy(Function(f) f).Select(Function(page) Output("tesseract", page, "stdout")).ToArray()
    End Function
End Module
