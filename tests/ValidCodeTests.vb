''' <summary>
''' Drives the ValidCode handler with a hand-built request, an in-process session and a capturing
''' response filter, then checks which session key holds the code and that the captured bytes decode
''' as a 46 by 17 PNG.
''' </summary>
Public Class ValidCodeTests

    <Theory>
    <InlineData("reg", "regma", "FFFFFF")>
    <InlineData("com", "comma", "336699")>
    <InlineData("other", Nothing, "FF0000")>
    Public Sub KeepsTheCodeOnlyForItsFormAndAnswersAPng(ByVal sname As String, ByVal key As String, ByVal color As String)
        Dim context As New HttpContext(New HttpRequest("ValidCode.aspx", "http://localhost/ValidCode.aspx", "Sname=" & sname & "&color=" & color), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("id", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim body As New MemoryStream()
        context.Response.Filter = body

        CType(New ValidCode(), IHttpHandler).ProcessRequest(context)
        ' Flushing pushes buffered output through the filter, so body holds the image bytes before
        ' the Bitmap reads them.
        context.Response.Flush()

        For Each name In {"regma", "comma"}
            If name = key Then
                ' The code is four characters from 1-9 and a-z without o, so neither 0 nor o can
                ' appear.
                Assert.Matches("^[1-9a-np-z]{4}$", CStr(context.Session(name)))
            Else
                Assert.Null(context.Session(name))
            End If
        Next
        Assert.Equal("image/png", context.Response.ContentType)
        Using picture As New Bitmap(New MemoryStream(body.ToArray()))
            Assert.Equal(New Size(46, 17), picture.Size)
            ' The top-left pixel must match the color query value, for example 336699 read as
            ' #336699.
            Assert.Equal(ColorTranslator.FromHtml("#" & color).ToArgb(), picture.GetPixel(0, 0).ToArgb())
        End Using
    End Sub

End Class
