Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web
Imports CalmeTec

''' <summary>
''' POST a picture (with its DPI set) as the form field "picture": the handler saves a 200x150 cut
''' through BuildImageCuts and a copy reduced to fit 320x240 through ResizeImage, both under
''' ~/upload/, and answers with their virtual paths.
''' </summary>
Public Class Upload
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim posted As HttpPostedFile = context.Request.Files("picture")
        context.Response.ContentType = "text/plain"
        If posted Is Nothing OrElse posted.ContentLength = 0 Then
            context.Response.StatusCode = 400
            context.Response.Write("Manca il file 'picture'." & vbLf)
            Return
        End If

        Dim name As String = "foto-" & Now.ToString("yyyyMMddHHmmssfff")
        Dim cut As String = ImageUtil.BuildImageCuts(posted, name, ImageType.Image, "~/upload/", "~/upload/", 200, 150, "")
        If cut = "" Then
            context.Response.StatusCode = 500
            context.Response.Write("Immagine non valida (serve un'immagine con DPI)." & vbLf)
            Return
        End If

        ' BuildImageCuts has read the stream to its end.
        posted.InputStream.Position = 0
        Dim height As Integer = 240, width As Integer = 320
        Using small As MemoryStream = ImageUtil.ResizeImage(posted, height, width, ImageFormat.Jpeg)
            File.WriteAllBytes(context.Server.MapPath("~/upload/" & name & "_small.jpg"), small.ToArray())
        End Using
        context.Response.Write(cut & vbLf & "~/upload/" & name & "_small.jpg" & vbLf)
    End Sub
End Class
