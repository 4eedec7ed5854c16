' Sets the desktop wallpaper, writes screen-sized copies of an image, and plays a looping video
' through MCI, all exposed to COM. ScaleImage fits the whole picture inside the screen with a
' desktop-coloured border. CropImage makes the picture cover the screen and lets the overflow fall
' off the edges. Both save as BMP or JPEG at quality 100, so their output can be passed to
' SetWallpaper. PlayVideo opens an MPEG device under the AliasName field, parents it to the
' "Program Manager" window and loops it; StopVideo closes that same alias, so the two work as a
' pair.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Activator
Imports System.Text

''' <summary>
''' COM clients reach the class through this interface instead of a generated class interface.
''' </summary>
Public Interface IComInterface
    Sub SetWallpaper(ByVal filename As String)
    Sub ScaleImage(ByVal srcFile As String, ByVal destFile As String, Optional ByVal screenX As Integer = 0, Optional ByVal screenY As Integer = 0)
    Sub CropImage(ByVal srcFile As String, ByVal destFile As String, Optional ByVal screenX As Integer = 0, Optional ByVal screenY As Integer = 0)
    Sub Terminate()
    Function PlayVideo(ByVal loadFilename As String) As Integer
    Sub StopVideo()
End Interface

''' <summary>
''' ClassInterfaceType.None stops a class interface being generated, so COM callers see only the
''' implemented interfaces.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class Wallpaper
    Implements IDisposable, IComInterface
    ''' <summary>
    ''' Set once by Dispose and never reset; it guards only Dispose itself.
    ''' </summary>
    Private disposed As Boolean

    Private Declare Auto Function SystemParametersInfo Lib "user32.dll" (ByVal uAction As Integer, ByVal uParam As Integer, ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer
    ''' <summary>
    ''' The class name is passed as vbNullString, so the window is matched by its title alone.
    ''' </summary>
    Private Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Private Declare Function FindWindowEx Lib "user32.dll" Alias "FindWindowExA" (ByVal hwndParent As IntPtr, ByVal hwndChild As IntPtr, ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Returns 0 on success, which is what OpenMediaFile tests for.
    ''' </summary>
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
    Private Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect" (ByVal hwnd As Integer, ByRef lpRect As Rect) As Integer
    ''' <summary>
    ''' Fills lpszShortPath with the short form of the path and returns the number of characters
    ''' written.
    ''' </summary>
    Private Declare Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer
    Private Declare Function GetDC Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr

    Const SPI_SETDESKWALLPAPER = 20
    Const SPIF_UPDATEINIFILE = 1
    Const SPIF_SENDWININICHANGE = 2
    ''' <summary>
    ''' MCI device name shared by OpenMediaFile, the seek and play commands, and StopVideo, so
    ''' StopVideo closes whatever PlayVideo opened.
    ''' </summary>
    Dim AliasName As String = "DesktopGadget"  ''' Used as internal index identifier
    Dim bDebug As Boolean = False

    ''' <summary>
    ''' Repeated calls do nothing. It does not close an open MCI device; StopVideo does that.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Not Me.disposed Then
            Me.disposed = True
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Lets COM clients dispose through IComInterface.
    ''' </summary>
    Public Sub Terminate() Implements IComInterface.Terminate
        Me.Dispose()
    End Sub

    Public Sub SetWallpaper(ByVal filename As String) Implements IComInterface.SetWallpaper
        ' The flags save the choice to the user profile and broadcast the settings change so the
        ' desktop redraws. The return value is ignored, so a failure passes silently.
        SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, filename, SPIF_UPDATEINIFILE Or SPIF_SENDWININICHANGE)
    End Sub

    ''' <summary>
    ''' Example, 800x600 on 1920x1080: the first guess gives 1920x1440 at top -180. That is too
    ''' tall, so it becomes 1440x1080 at left 240 and top 0.
    ''' </summary>
    Public Sub ScaleImage(ByVal srcFile As String, ByVal destFile As String, Optional ByVal screenX As Integer = 0, Optional ByVal screenY As Integer = 0) Implements IComInterface.ScaleImage
        'Scale image to fill screen while keeping "square" aspect ratio
        If screenX = 0 Then screenX = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        ' A zero argument means the primary screen's size, and each axis is replaced on its own.
        If screenY = 0 Then screenY = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
        Dim i As Integer

        ''' Obtain source image
        Dim ImgToResize As Image = Image.FromFile(srcFile)

        ''' compute available x and y maximum coordinates
        Dim percentW As Double = screenX / ImgToResize.Width
        ' These ratios are Doubles; assigning the products to the Integer sizes and offsets rounds
        ' them.
        Dim percentH As Double = screenY / ImgToResize.Height

        ''' Compute the size and the top left corner of the scaled image
        Dim newWidth, newHeight As Integer
        Dim destXleft, destYtop As Integer
        ' The first guess stretches the wider side to the matching screen side and centres along
        ' the other axis; the offset can come out negative.
        If ImgToResize.Width > ImgToResize.Height Then
            newWidth = screenX
            newHeight = ImgToResize.Height * percentW
            destXleft = 0
            destYtop = (screenY / 2) - (newHeight / 2)
        Else
            newWidth = ImgToResize.Width * percentH
            newHeight = screenY
            destXleft = (screenX / 2) - (newWidth / 2)
            destYtop = 0
        End If

        ''' Keep the scaled image within the screen
        If newHeight > screenY Then
            ' If the image is too tall, refit it to the screen height and centre it horizontally.
            newHeight = screenY
            newWidth = newHeight * (ImgToResize.Width / ImgToResize.Height)
            destXleft = (screenX / 2) - (newWidth / 2)
            destYtop = 0
        End If
        ' If it is still too wide, refit it to the width. Example, 1000x1000 on 1080x1920: the
        ' else branch gives 1920x1920 at left -420, which becomes 1080x1080 at left 0 and top 420.
        If newWidth > screenX Then
            newWidth = screenX
            newHeight = newWidth * (ImgToResize.Height / ImgToResize.Width)
            destXleft = 0
            destYtop = (screenY / 2) - (newHeight / 2)
        End If

        ''' Setup the bitmap image
        Dim bm As Bitmap = New Bitmap(screenX, screenY)
        ' The whole bitmap is filled with this colour first, so everything outside destR shows the
        ' desktop colour.
        Dim imgBgColor As Color = SystemColors.Desktop
        Dim srcR As Rectangle = New Rectangle(0, 0, screenX, screenY)
        Dim destR As Rectangle = New Rectangle(destXleft, destYtop, newWidth, newHeight)
        Dim gr As Graphics = Graphics.FromImage(bm)
        Dim brush As SolidBrush = New SolidBrush(imgBgColor)
        gr.FillRectangle(brush, srcR)
        brush.Dispose()
        gr.SmoothingMode = SmoothingMode.HighQuality
        gr.CompositingQuality = CompositingQuality.HighQuality
        gr.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' Draws the entire source image into destR using bicubic scaling.
        gr.DrawImage(ImgToResize, destR, 0, 0, ImgToResize.Width, ImgToResize.Height, GraphicsUnit.Pixel)
        gr.Dispose()

        ''' Save the bitmap image
        Dim imageEncoders As ImageCodecInfo()
        imageEncoders = ImageCodecInfo.GetImageEncoders()
        Dim imageEncoder As ImageCodecInfo = Nothing
        Dim nameImage As String
        ' Only a destination ending in "bmp" gets the BMP encoder; any other ending, such as
        ' ".png", is written as JPEG.
        If Right(destFile, 3) = "bmp" Then
            nameImage = "BMP"
        Else
            nameImage = "JPEG"
        End If
        ' Encoders are matched by their GDI+ format description.
        For i = 0 To imageEncoders.Length - 1
            If imageEncoders(i).FormatDescription.Equals(nameImage) Then
                imageEncoder = imageEncoders(i)
                Exit For
            End If
        Next i
        Try
            ' If no encoder matched, nothing is written and no error is raised.
            If imageEncoder IsNot Nothing Then
                Dim eQuality As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                Dim myEncoderParameters As New EncoderParameters(1)
                Dim myEncoderParameter As New EncoderParameter(eQuality, 100)
                myEncoderParameters.Param(0) = myEncoderParameter
                bm.Save(destFile, imageEncoder, myEncoderParameters)
            End If
        Finally
            ' Disposing ImgToResize also releases the lock that Image.FromFile holds on srcFile.
            bm.Dispose()
            ImgToResize.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Example, 800x600 on 1920x1080: the image becomes 1440x1080 at left 240, then 1920x1440 at
    ''' top -180. It covers the screen, and 180 rows are lost at the top and the bottom.
    ''' </summary>
    Public Sub CropImage(ByVal srcFile As String, ByVal destFile As String, Optional ByVal screenX As Integer = 0, Optional ByVal screenY As Integer = 0) Implements IComInterface.CropImage
        'Scale image to fill screen while keeping "square" aspect ratio
        If screenX = 0 Then screenX = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        If screenY = 0 Then screenY = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height

        ''' Obtain source image
        Dim ImgToResize As Image = Image.FromFile(srcFile)

        ''' compute available x and y maximum coordinates
        Dim percentW As Double = screenX / ImgToResize.Width
        ' Only the last two adjustments use these ratios.
        Dim percentH As Double = screenY / ImgToResize.Height

        ''' Compute the size of the image to be resized
        Dim destXleft, destYtop, newWidth, newHeight As Integer
        ' The Integer locals start at 0, so this first test always passes and the image is first
        ' fitted to the screen height.
        If newHeight < screenY Then
            newHeight = screenY
            newWidth = newHeight * (ImgToResize.Width / ImgToResize.Height)
            destXleft = (screenX / 2) - (newWidth / 2)
            destYtop = 0
        End If
        ' If that leaves side bars, widen to the screen width; the height then overshoots the
        ' screen and is centred with a negative top.
        If newWidth < screenX Then
            newWidth = screenX
            newHeight = newWidth * (ImgToResize.Height / ImgToResize.Width)
            destXleft = 0
            destYtop = (screenY / 2) - (newHeight / 2)
        End If

        ' Both conditions are false in the traces above, since 1440 is not below 1080 and 1920 is
        ' not below 1920.
        If newHeight < screenY Then
            newWidth = newWidth * percentH
            newHeight = screenY
            destXleft = (screenX / 2) - (newWidth / 2)
            destYtop = 0
        End If
        If newWidth < screenX Then
            newWidth = screenX
            newHeight = newHeight * percentW
            destXleft = 0
            destYtop = (screenY / 2) - (newHeight / 2)
        End If

        ''' Setup the bitmap
        Dim bm As Bitmap = New Bitmap(screenX, screenY)
        ' Negative offsets place the overflow outside the bitmap, where DrawImage clips it; that
        ' clipping produces the crop.
        Dim r As Rectangle = New Rectangle(destXleft, destYtop, newWidth, newHeight)
        Dim gr As Graphics = Graphics.FromImage(bm)
        gr.SmoothingMode = SmoothingMode.HighQuality
        gr.CompositingQuality = CompositingQuality.HighQuality
        gr.InterpolationMode = InterpolationMode.HighQualityBicubic
        gr.DrawImage(ImgToResize, r, 0, 0, ImgToResize.Width, ImgToResize.Height, GraphicsUnit.Pixel)
        gr.Dispose()

        ''' Save the bitmap
        Dim imageEncoders As ImageCodecInfo()
        imageEncoders = ImageCodecInfo.GetImageEncoders()
        Dim imageEncoder As ImageCodecInfo = Nothing
        Dim i As Integer

        Dim nameImage As String
        ' Uses the same BMP-or-JPEG choice as ScaleImage.
        If Right(destFile, 3) = "bmp" Then
            nameImage = "BMP"
        Else
            nameImage = "JPEG"
        End If
        For i = 0 To imageEncoders.Length - 1
            If imageEncoders(i).FormatDescription.Equals(nameImage) Then
                imageEncoder = imageEncoders(i)
                Exit For
            End If
        Next i

        Dim eQuality As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
        Dim myEncoderParameters As New EncoderParameters(1)
        Dim myEncoderParameter As New EncoderParameter(eQuality, 100)
        myEncoderParameters.Param(0) = myEncoderParameter
        ' Finally releases both images even if Save throws.
        Try
            bm.Save(destFile, imageEncoder, myEncoderParameters)
        Finally
            bm.Dispose()
            ImgToResize.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the open command succeeds and -1 when it fails. The result of the later put
    ''' command does not change the return value.
    ''' </summary>
    Private Function OpenMediaFile(ByVal AliasName As String, ByVal typeDevice As String, ByVal filename As String) As Integer
        Dim lngStatus As Integer
        Dim strCommand As String
        Dim strReturn As String
        Dim screenW, screenH As Integer
        Dim hndParent As String

        OpenMediaFile = 0
        ' The window handle is turned into text so it can be concatenated into the MCI command.
        hndParent = CInt(FindWindow(vbNullString, "Program Manager"))
        ' The filename goes into the command unquoted, which is why PlayVideo passes the short
        ' path.
        strCommand = "open " & filename & " type " & typeDevice & " Alias " & AliasName & " parent " & hndParent & " Style " & &H40000000
        strReturn = 0
        lngStatus = mciSendString(strCommand, strReturn, 0, 0)
        If lngStatus = 0 Then
            screenW = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
            screenH = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            ' Sizes the playback window to cover the primary screen from its top-left corner.
            strCommand = "put " & AliasName & " window at 0 0 " & screenW & " " & screenH
            strReturn = 0
            lngStatus = mciSendString(strCommand, strReturn, 0, 0)
        Else
            OpenMediaFile = -1
        End If
    End Function

    ''' <summary>
    ''' Returns OpenMediaFile's status: 0 if the device opened, -1 if it did not.
    ''' </summary>
    Public Function PlayVideo(ByVal loadFilename As String) As Integer Implements IComInterface.PlayVideo
        Dim lngStatus As Integer                ' Status of the call
        Dim strFile As String                   ' Long Filename to short filename
        Dim lngLength As Integer
        Dim strPath As String

        ' The buffer holds 256 spaces, and 255 is passed as its capacity.
        strPath = New String(" "c, 256)
        lngLength = GetShortPathName(loadFilename, strPath, 255)
        ' Keeps only the characters the API reported writing, which drops the padding spaces.
        strFile = Left(strPath, lngLength)
        lngStatus = OpenMediaFile(Me.AliasName, "MPEGVideo", strFile)
        ' Seek and play run only after a successful open. The "repeat" flag loops playback until
        ' StopVideo closes the alias, and the results of both calls are ignored.
        If lngStatus = 0 Then
            mciSendString("seek " & Me.AliasName & " to  0", 0, 0, 0)
            mciSendString("play " & Me.AliasName & " repeat", 0, 0, 0)
        End If
        Return lngStatus
    End Function

    Public Sub StopVideo() Implements IComInterface.StopVideo
        ' Errors are ignored, so calling StopVideo with no video open raises nothing.
        On Error Resume Next
        mciSendString("close " & Me.AliasName, 0, 0, 0)
    End Sub

End Class
