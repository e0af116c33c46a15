' Stand-in for the chart renderer that serves rdChart2.aspx: it draws no chart, and writes a
' blank JPEG to the file that the query's rdSaveAsFile names.
Public Class rdChart2
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Using oImage As New Bitmap(300, 200)
            Using oGraphics As Graphics = Graphics.FromImage(oImage)
                oGraphics.Clear(Color.White)
            End Using
            oImage.Save(context.Request.QueryString("rdSaveAsFile"), ImageFormat.Jpeg)
        End Using
    End Sub
End Class
