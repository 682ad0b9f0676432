Imports System
Imports System.Net
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Public Module Program
    <STAThread>
    Public Sub Main()
        ' Sets TLS 1.1 and 1.2 before any request, replacing the default protocol set for the
        ' whole process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Dim clientID = ClienteID.GetClientGUID()
        ' GetResult rethrows the original exception, so a failed licence check ends Main before
        ' any window opens.
        Dim isLicensed = LicenseManager.IsSupportLicensedAsync(clientID).GetAwaiter().GetResult()

        If isLicensed Then
            Application.Run(New frmSelector())
        Else
            Application.Run(New frmClient())
        End If
    End Sub
End Module
Module ScreenUtils
    Public Function CaptureScreenCompressed(scale As Single, quality As Long) As Byte()
        Dim bounds = Screen.PrimaryScreen.Bounds

        ' Captura original
        Using originalBmp As New Bitmap(bounds.Width, bounds.Height)
            Using g = Graphics.FromImage(originalBmp)
                ' Only the primary screen is copied; other monitors are never captured.
                g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
            End Using

            ' Calcula novo tamanho
            Dim newWidth As Integer = CInt(bounds.Width * scale)
            Dim newHeight As Integer = CInt(bounds.Height * scale)

            ' Cria bitmap redimensionado
            Using resized As New Bitmap(newWidth, newHeight)
                Using g = Graphics.FromImage(resized)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(originalBmp, 0, 0, newWidth, newHeight)
                End Using

                ' Salva como JPEG com qualidade
                Using ms As New MemoryStream()
                    Dim jpegEncoder = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
                    Dim encoderParams As New EncoderParameters(1)
                    ' JPEG quality runs 0 to 100.
                    encoderParams.Param(0) = New EncoderParameter(Encoder.Quality, quality)
                    resized.Save(ms, jpegEncoder, encoderParams)
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function

End Module
