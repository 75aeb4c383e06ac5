' Resizes, crops and overlays images with System.Drawing, writing most results as JPEG or
' returning them as streams or in-memory images. Crop scales the source to cover a target box and
' offsets it by an anchor; CropImage and BuildImageCuts build on it, and BuildImageCuts then calls
' OverlayImage to stamp a mask over the saved cut. GetEncoderInfo supplies the JPEG codec to every
' save that sets quality. Each method creates and disposes its own bitmaps, so only the quality
' constant is shared between calls.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web

Public Class ImageUtil

  ''' <summary>
  ''' Declared Long because the EncoderParameter overload used for Encoder.Quality takes a Long; the
  ''' value is on the 0 to 100 JPEG quality scale.
  ''' </summary>
  Private Shared ReadOnly JPEG_QUALITY As Long = 90

#Region "RESIZE"
  '' ricevendo come parametro il nome del file (comprensivo del percorso)
  '' di un immagine, la dimensione massima e il percorso di output crea
  '' un immaigne ridimensionata
  '' REQUISITI:
  ''    cartella di origine contenente l'immagine originale da ridimensionare
  Public Shared Sub ResizeImage(ByVal filename As String, ByVal resizedFilename As String, ByVal maxWidth As Integer, ByVal maxHeight As Integer)
    Dim imgSource As Bitmap = New Bitmap(filename)
    Dim imgDestination As Bitmap
    Dim width As Double
    Dim height As Double
    Dim fillBrush As Brush
    Dim requiredRectangle As Rectangle

    Dim graph As Graphics
    Dim JGPImageCodeInfo As ImageCodecInfo
    Dim JPGEncoderParams As EncoderParameters

    width = maxWidth
    height = maxHeight

    ' The longer side is bound to its limit and the other follows from the aspect ratio: an
    ' 800x600 source with limits 400x400 gives aspect 1.333, so width stays 400 and height becomes
    ' 300; a 600x800 source gives 300x400.
    Dim aspectRatio As Double = imgSource.Width / imgSource.Height

    If imgSource.Width > imgSource.Height Then
      height = width / aspectRatio
    Else
      width = height * aspectRatio
    End If

    imgDestination = New Bitmap(CInt(width), CInt(height), PixelFormat.Format24bppRgb)
    fillBrush = New SolidBrush(Color.White)
    requiredRectangle = New Rectangle(0, 0, CInt(width), CInt(height))

    graph = Graphics.FromImage(imgDestination)
    graph.InterpolationMode = InterpolationMode.HighQualityBicubic
    ' The white fill sits under the drawn image, so areas it leaves uncovered, such as transparent
    ' source pixels, come out white in the 24-bit output, which has no alpha channel.
    graph.FillRectangle(fillBrush, requiredRectangle)

    graph.DrawImage(imgSource, requiredRectangle)
    JGPImageCodeInfo = GetEncoderInfo("image/jpeg")
    JPGEncoderParams = New EncoderParameters(1)

    JPGEncoderParams.Param(0) = New EncoderParameter(Encoder.Quality, JPEG_QUALITY)
    Try
      imgDestination.Save(resizedFilename, JGPImageCodeInfo, JPGEncoderParams)
    Finally
      fillBrush.Dispose()
      graph.Dispose()
      imgSource.Dispose()
      imgDestination.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' scala (reduce) un'immagine
  ''' </summary>
  Public Shared Function ResizeImage(ByVal stream As HttpPostedFile, ByRef height As Int32, ByRef width As Int32, ByVal format As ImageFormat) As System.IO.MemoryStream
    Dim bin As New Bitmap(stream.InputStream)
    Dim bout As Bitmap = bin
    Dim outstream As New System.IO.MemoryStream
    ' A height of 0 means no resizing: the image is re-encoded in the requested format and the
    ' caller's ByRef height and width receive its real size.
    If height = 0 Then
      height = bin.Height
      width = bin.Width
      bin.Save(outstream, format)
      bin.Dispose()
      Return outstream
    End If
    ' Images are only shrunk, never enlarged; portrait images scale by height and others by width,
    ' e.g. 1000x2000 with limits 500x500 gives scale 0.25 and a 250x500 result.
    If bin.Height > height Or bin.Width > width Then
      Dim scale As Double
      If bin.Width < bin.Height Then
        scale = height / bin.Height
      Else
        scale = width / bin.Width
      End If
      bout = New Bitmap(bin, CInt(scale * bin.Width), CInt(scale * bin.Height))
    End If
    ' After Save the stream is positioned at its end, so a reader must rewind it first.
    bout.Save(outstream, format)
    bout.Dispose()
    bin.Dispose()
    Return outstream
  End Function
#End Region

#Region "CROP"
  'target files are jpeg
  Public Shared Sub CropImage(ByVal filename As String, ByVal resizedFilename As String, ByVal width As Integer, ByVal height As Integer)
    ' Always anchors at the middle and saves with the default JPEG encoder settings rather than
    ' JPEG_QUALITY.
    Dim imgsource As System.Drawing.Image = Drawing.Image.FromFile(filename)
    Dim imgdestination As System.Drawing.Image = Crop(imgsource, width, height, AnchorPosition.Middle)

    imgdestination.Save(resizedFilename, Drawing.Imaging.ImageFormat.Jpeg)
    imgsource.Dispose()
    imgdestination.Dispose()
  End Sub

  Public Shared Function Crop(ByVal imgPhoto As Image, ByVal Width As Integer, ByVal Height As Integer, ByVal Anchor As AnchorPosition) As Image

    Dim sourceWidth As Double = imgPhoto.Width
    Dim sourceHeight As Double = imgPhoto.Height
    Dim sourceX As Double = 0
    Dim sourceY As Double = 0
    Dim destX As Double = 0
    Dim destY As Double = 0
    Dim nPercent As Double = 0
    Dim nPercentW As Double = 0
    Dim nPercentH As Double = 0

    ' Taking the larger ratio makes the scaled image cover the whole Width x Height box, and the
    ' overflowing side is trimmed by a negative offset; 800x600 into 200x200 gives ratios 0.25 and
    ' 0.333, so the image is drawn at 266.7x200 from x = -33.3, centred.
    nPercentW = (Width / sourceWidth)
    nPercentH = (Height / sourceHeight)

    If nPercentH < nPercentW Then
      nPercent = nPercentW
      ' Top and Bottom matter only here, where height overflows; Left and Right only in the other
      ' branch, and any other anchor centres.
      Select Case Anchor
        Case AnchorPosition.Top
          destY = 0
        Case AnchorPosition.Bottom
          destY = (Height - (sourceHeight * nPercent))
        Case Else
          destY = ((Height - (sourceHeight * nPercent)) / 2)
      End Select
    Else
      nPercent = nPercentH
      Select Case Anchor
        Case AnchorPosition.Left
          destX = 0
        Case AnchorPosition.Right
          destX = (Width - (sourceWidth * nPercent))
        Case Else
          destX = ((Width - (sourceWidth * nPercent)) / 2)
      End Select
    End If


    Dim destWidth As Double = (sourceWidth * nPercent)
    Dim destHeight As Double = (sourceHeight * nPercent)

    ' The caller owns and must dispose the returned bitmap; it keeps the source resolution.
    Dim bmPhoto As New Bitmap(Width, Height, PixelFormat.Format24bppRgb)
    bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)

    Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
    grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic
    grPhoto.DrawRectangle(New Pen(Color.White), 0, 0, Width, Height)
    grPhoto.DrawImage(imgPhoto, New RectangleF(CSng(destX), CSng(destY), CSng(destWidth), CSng(destHeight)), New RectangleF(CSng(sourceX), CSng(sourceY), CSng(sourceWidth), CSng(sourceHeight)), GraphicsUnit.Pixel)

    grPhoto.Dispose()
    Return bmPhoto
  End Function
#End Region

#Region "OVERLAY"
  ''' <summary>
  ''' Esta funcao faz override de uma jpeg com uma imagen mask em png com transparencia
  ''' </summary>
  Public Shared Sub OverlayImage(ByVal targetFile As String, ByVal maskPath As String)
    Dim maskImage As Bitmap
    Dim targetImage As Bitmap
    Try
      maskImage = New Bitmap(maskPath)
      targetImage = New Bitmap(targetFile)
    Catch ex As Exception
      If maskImage IsNot Nothing Then maskImage.Dispose()
      Exit Sub
    End Try

    ' The copy lets targetImage, which keeps the target file locked, be disposed before the result
    ' is saved over that same file.
    Dim resultBitmap As Bitmap = New Bitmap(targetImage, targetImage.Width, targetImage.Height)
    Dim graphic As Graphics = Graphics.FromImage(resultBitmap)
    graphic.SmoothingMode = SmoothingMode.AntiAlias
    ' The mask is drawn at its own pixel size from the top-left corner, and its alpha channel
    ' blends it over the photo.
    graphic.DrawImage(maskImage, 0, 0) 'desenhar na posi??o 0,0

    targetImage.Dispose()

    Dim codec As ImageCodecInfo = GetEncoderInfo("image/jpeg")
    Dim params As EncoderParameters = New EncoderParameters(1)
    params.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, JPEG_QUALITY)

    'new file path
    resultBitmap.Save(targetFile, codec, params)

    resultBitmap.Dispose()
    maskImage.Dispose()
    graphic.Dispose()
  End Sub

  Public Sub MergeImages(ByVal backgroundFile As String, ByVal layerFile As String, ByVal mergedFile As String)
    Dim backgroundImage As New Bitmap(backgroundFile)
    Dim layerImage As New Bitmap(layerFile)
    Dim resultBitmap As Bitmap = New Bitmap(backgroundImage, backgroundImage.Width, backgroundImage.Height)
    Dim graphic As Graphics = Graphics.FromImage(resultBitmap)
    graphic.SmoothingMode = SmoothingMode.AntiAlias
    ' Centres the layer: a 200x100 layer on an 800x600 background lands at 300,250; a larger layer
    ' gets negative offsets and is clipped.
    Dim x As Integer = CInt((backgroundImage.Width - layerImage.Width) / 2)
    Dim y As Integer = CInt((backgroundImage.Height - layerImage.Height) / 2)
    graphic.DrawImage(layerImage, x, y)

    Dim codec As ImageCodecInfo = GetEncoderInfo("image/jpeg")
    Dim params As EncoderParameters = New EncoderParameters(1)
    params.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, JPEG_QUALITY)
    'new file path
    resultBitmap.Save(mergedFile, codec, params)

    backgroundImage.Dispose()
    layerImage.Dispose()
    resultBitmap.Dispose()
    graphic.Dispose()
  End Sub
#End Region

  ''' <summary>
  ''' Crop and Overlay image
  ''' </summary>
  ''' <param name="postedFile">jpeg file</param>
  ''' <returns>immagine tagliata</returns>
  Public Shared Function BuildImageCuts(postedFile As HttpPostedFile, filename As String, type As ImageType, inUploadPath As String, inArchiveUploadPath As String, width As Integer, height As Integer, maskPath As String) As String
    Dim inUploadedImage As String = String.Empty
    ' The result stays empty when the upload has no content or any step throws, since the Catch
    ' swallows the error; otherwise it is the virtual upload path plus filename.jpg.
    If postedFile.ContentLength > 0 Then
      Try
        Dim uploadPath As String = inUploadPath
        Dim absMaskPath As String = System.Web.HttpContext.Current.Server.MapPath(maskPath)
        Dim inArchiveUploadAbsPath As String = System.Web.HttpContext.Current.Server.MapPath(inArchiveUploadPath)

        Dim absUploadPath As String = System.Web.HttpContext.Current.Server.MapPath(uploadPath)
        Dim newname As String = filename

        Dim uploadImg As String = newname & ".jpg"
        Using imgsource As System.Drawing.Image = Drawing.Image.FromStream(postedFile.InputStream)
          Using imgdestination As System.Drawing.Image = Crop(imgsource, width, height, AnchorPosition.Middle)
            ' The folder and file name are joined by plain concatenation, with no separator added
            ' here.
            imgdestination.Save(absUploadPath & uploadImg, Drawing.Imaging.ImageFormat.Jpeg)
          End Using
        End Using
        'salva background + mask
        If maskPath <> String.Empty Then
          ' The overlay rewrites the file just saved, which the Using blocks have already
          ' released.
          OverlayImage(absUploadPath & uploadImg, absMaskPath)
        End If
        inUploadedImage = uploadPath & uploadImg

      Catch ex As Exception
      End Try
    End If
    Return inUploadedImage
  End Function

  Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
    Dim j As Integer
    Dim encoders() As ImageCodecInfo
    Dim found As Boolean = False
    encoders = ImageCodecInfo.GetImageEncoders()
    GetEncoderInfo = Nothing
    ' Linear scan returning the first encoder whose MIME type matches exactly, or Nothing when
    ' none does.
    While j < encoders.Length And Not found
      If encoders(j).MimeType = mimeType Then
        GetEncoderInfo = encoders(j)
        found = True
      End If
      j += 1
    End While
  End Function

End Class
