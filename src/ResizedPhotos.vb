' Converts image files passed on the command line into JPEG files saved beside the originals. On
' every start it also registers a per-user File Explorer context-menu entry for each supported
' extension. Main registers the menu first. It then shows usage help when no file arguments are
' given; otherwise it converts each argument in turn. WebP and AVIF files go through ImageMagick
' at quality 95, and every other extension goes through System.Drawing's JPEG encoder at quality
' 100.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.IO
Imports OrganicaLib
Imports ImageMagick
Imports Microsoft.Win32

Module ResizedPhotos

    ''' <summary>
    ''' Extensions that get the context-menu entry; conversion does not check this list, so any file
    ''' given on the command line is attempted.
    ''' </summary>
    Private ReadOnly SupportedExtensions As String() = {".png", ".bmp", ".gif", ".tiff", ".tif", ".webp", ".avif"}

    <STAThread>
    Sub Main()
        EnsureContextMenuRegistered()

        Dim args As String() = System.Environment.GetCommandLineArgs

        ' GetCommandLineArgs puts the executable path at index 0, so a count of 1 means no files
        ' were given.
        If args.Count <= 1 Then
            OrganicaMessages.MsgBox("Whatever2JPG converts image files to JPEG format." & vbCrLf & vbCrLf & "To use: drag and drop any supported image file onto this program, or right-click a supported image in File Explorer and choose ""Convert to .jpg""." & vbCrLf & vbCrLf & "Supported formats: PNG, BMP, GIF, TIFF, WebP, AVIF", "Whatever2JPG", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Starting at 1 skips the executable path; surrounding quotes are stripped before the
        ' FileInfo is built.
        For fno As Short = 1 To args.Count - 1
            Convert2JPG(New FileInfo(OrganicaStrings.Dequote(args(fno), """")))
        Next
    End Sub

    Private Sub EnsureContextMenuRegistered()
        Dim exePath = Application.ExecutablePath
        If String.IsNullOrEmpty(exePath) Then Return

        ' The command string for the registry: path to EXE, then the clicked file path (%1)
        Dim commandValue = $"""{exePath}"" ""%1"""

        For Each ext In SupportedExtensions
            ' Register under SystemFileAssociations so the item appears regardless of the
            ' default app assigned to this extension (IrfanView, Photoshop, etc.)
            Dim keyPath = $"Software\Classes\SystemFileAssociations\{ext}\shell\Convert to JPG"
            ' CreateSubKey opens the key if it already exists, so repeating this on every launch
            ' is harmless, and writing under CurrentUser needs no machine-wide rights.
            Using shellKey = Registry.CurrentUser.CreateSubKey(keyPath)
                ' The visible label in the context menu
                shellKey.SetValue("", "Convert to .jpg")
                ' Use the EXE's own icon so the item is visually identifiable
                shellKey.SetValue("Icon", exePath)

                Using commandKey = shellKey.CreateSubKey("command")
                    ' TryCast yields Nothing for a missing or non-string value, which compares
                    ' unequal and triggers a write, as does an EXE that has moved.
                    Dim currentCommand = TryCast(commandKey.GetValue(""), String)
                    If currentCommand <> commandValue Then
                        commandKey.SetValue("", commandValue)
                    End If
                End Using
            End Using
        Next
    End Sub

    Public Sub Convert2JPG(OriginalFile As FileInfo)
        Dim NewFileName As String
        NewFileName = Path.Combine(OriginalFile.DirectoryName, OrganicaFiles.BaseName(OriginalFile) & ".jpg")

        ' Check if the file has a .webp or .avif extension
        Dim extension As String = OriginalFile.Extension.ToLower()
        ' ToLower makes the match case-insensitive, so ".WEBP" also goes through ImageMagick.
        If extension = ".webp" OrElse extension = ".avif" Then
            ConvertWithMagick(OriginalFile.FullName, NewFileName)
        Else
            ' Using disposes the GDI+ image, which releases its hold on the source file.
            Using image As Image = Image.FromFile(OriginalFile.FullName)
                Dim jpgEncoder As Imaging.ImageCodecInfo = GetEncoder(Imaging.ImageFormat.Jpeg)
                Dim myEncoder As System.Drawing.Imaging.Encoder = Imaging.Encoder.Quality
                Dim myEncoderParameters As Imaging.EncoderParameters = New Imaging.EncoderParameters(1)
                ' The quality value is passed as a Long on the 0–100 scale; 100 is the highest.
                Dim myEncoderParameter As Imaging.EncoderParameter = New Imaging.EncoderParameter(myEncoder, 100L)
                myEncoderParameters.Param(0) = myEncoderParameter
                image.Save(NewFileName, jpgEncoder, myEncoderParameters)
            End Using
        End If
    End Sub

    Public Function GetEncoder(ByVal format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
        Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageEncoders()
        Dim codec As Imaging.ImageCodecInfo
        For Each codec In codecs
            ' Encoders are matched by format GUID, and Nothing is returned when none match.
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing
    End Function

    Public Sub ConvertWithMagick(inputFilePath As String, outputFilePath As String)
        Using image = New MagickImage(inputFilePath)
            ' Set the output format to JPEG
            image.Format = MagickFormat.Jpeg

            ' Set the quality
            image.Quality = 95

            ' Save the image
            image.Write(outputFilePath)
        End Using
    End Sub

End Module
