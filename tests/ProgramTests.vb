Imports ImageMagick
Imports Xunit

' Each test starts the built program as the README does, from this folder, where the build copies it.
' This process reads and writes images through Magick.NET alone, so it never loads libgdiplus beside it.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random temp folder for
    ''' samples, outputs and the registry home.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ' Mono keeps HKCU in files under HOME, so each test has a home of its own.
    Private ReadOnly Home As String = Directory.CreateDirectory(Path.Combine(Work, "home")).FullName
    ''' <summary>
    ''' Both ".tiff" and ".tif" are listed, so the menu must be registered under each spelling
    ''' separately.
    ''' </summary>
    Private ReadOnly Extensions As String() = {".png", ".bmp", ".gif", ".tiff", ".tif", ".webp", ".avif"}

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the per-test registry under Home, so no registration
        ' carries over to another test.
        Directory.Delete(Work, True)
    End Sub

    Private Function Start(folder As String, ParamArray args As String()) As Process
        ' Each argument is wrapped in quotes, so paths with spaces arrive as one argument.
        ' UseShellExecute must be False for the environment change below to take effect.
        Dim info = New ProcessStartInfo(Path.Combine(folder, "whatever2jpg"), String.Join(" ", args.Select(Function(a) $"""{a}"""))) With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = Home
        Return Process.Start(info)
    End Function

    Private Sub Run(folder As String, ParamArray args As String())
        Using program = Start(folder, args)
            ' A hung conversion fails the test after 60 seconds instead of blocking the run.
            Assert.True(program.WaitForExit(60000))
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    ''' <summary>Writes a 40x30 image under that name in the given format, and gives its path.</summary>
    Private Function Sample(name As String, format As MagickFormat) As String
        Dim file = Path.Combine(Work, name)
        Using image = New MagickImage(MagickColors.Orange, 40, 30)
            image.Write(file, format)
        End Using
        Return file
    End Function

    Private Sub AssertJpeg(name As String, quality As Integer)
        Using image = New MagickImage(Path.Combine(Work, name))
            Assert.Equal(MagickFormat.Jpeg, image.Format)
            Assert.Equal(40UI, image.Width)
            Assert.Equal(30UI, image.Height)
            ' Quality is read back from the written JPEG, so it checks the encoder setting the
            ' program chose.
            Assert.Equal(CUInt(quality), image.Quality)
        End Using
    End Sub

    Private Function Registered(ext As String, name As String, Optional subKey As String = "") As String
        ' This path follows Mono's file-backed registry layout under HOME. An empty subKey leaves
        ' the path at the menu key itself.
        Dim key = Path.Combine(Home, ".mono/registry/CurrentUser/software/classes/systemfileassociations", ext, "shell/convert to jpg", subKey)
        ' An empty name selects the key's default value. Single throws if the value is missing or
        ' repeated, which fails the test.
        Return XDocument.Load(Path.Combine(key, "values.xml")).Root.Elements("value").Single(Function(v) v.@name = name).Value
    End Function

    <Fact>
    Sub StartWithoutFilesRegistersTheMenuAndShowsTheMessage()
        Using program = Start(AppContext.BaseDirectory)
            Try
                ' With no files, the program waits on a message box, so it must still be running
                ' after five seconds. Kill in Finally stops it even when an assertion fails.
                Assert.False(program.WaitForExit(5000), "the message box should keep the program open")
                ' The registry should hold the path of the .exe, not the launcher name used in
                ' Start.
                Dim exe = Path.Combine(AppContext.BaseDirectory, "Whatever2JPG.exe")
                For Each ext In Extensions
                    Assert.Equal("Convert to .jpg", Registered(ext, ""))
                    Assert.Equal(exe, Registered(ext, "Icon"))
                    Assert.Equal($"""{exe}"" ""%1""", Registered(ext, "", "command"))
                Next
            Finally
                program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub GdiFormatsBecomeJpegsBesideTheOriginalsAtQuality100()
        Run(AppContext.BaseDirectory, Sample("a.png", MagickFormat.Png), Sample("b.bmp", MagickFormat.Bmp), Sample("c.gif", MagickFormat.Gif), Sample("d.tiff", MagickFormat.Tiff))
        For Each name In {"a", "b", "c", "d"}
            AssertJpeg(name & ".jpg", 100)
        Next
    End Sub

    <Fact>
    Sub WebpAndAvifWithUpperCaseExtensionsBecomeJpegsAtQuality95()
        ' The upper-case extensions must still be recognised, and the outputs get a lower-case
        ' ".jpg".
        Run(AppContext.BaseDirectory, Sample("e.WEBP", MagickFormat.WebP), Sample("f.AVIF", MagickFormat.Avif))
        AssertJpeg("e.jpg", 95)
        AssertJpeg("f.jpg", 95)
    End Sub

    <Fact>
    Sub PngThenQuotedWebpConvertInOneStart()
        ' The escaped quotes reach the program as literal quotes around the path, which it must
        ' strip. The space in "g h" also checks spaced names.
        Run(AppContext.BaseDirectory, Sample("a.png", MagickFormat.Png), $"\""{Sample("g h.webp", MagickFormat.WebP)}\""")
        AssertJpeg("a.jpg", 100)
        AssertJpeg("g h.jpg", 95)
    End Sub

    <Fact>
    Sub StartFromAMovedCopyRewritesTheCommand()
        Dim picture = Sample("a.png", MagickFormat.Png)
        Run(AppContext.BaseDirectory, picture)
        Dim moved = Directory.CreateDirectory(Path.Combine(Work, "moved")).FullName
        ' The whole build output is copied so the moved program runs on its own. The second run
        ' must overwrite the command registered by the first.
        For Each file In Directory.GetFiles(AppContext.BaseDirectory)
            IO.File.Copy(file, Path.Combine(moved, Path.GetFileName(file)))
        Next
        Run(moved, picture)
        Assert.Equal($"""{Path.Combine(moved, "Whatever2JPG.exe")}"" ""%1""", Registered(".png", "", "command"))
    End Sub
End Class
