' Serves a four-character verification code as a PNG image. Page_Load gets the code from RndNum,
' saves its lowercase form in session under a key picked by the Sname query value, then has
' GetExtraCode paint it and write the image as the whole response. RndNum builds its code from
' characters chosen with RandomIndex, and getColor picks each character's colour.
Imports System.Drawing
Imports System.Security.Cryptography

Public Class ValidCode
    Inherits System.Web.UI.Page

    Public Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim Ma As String = RndNum()

        Dim Sname As String = Request.Item("Sname").ToString
        ' Any other Sname value stores nothing, but the image is still sent.
        If Sname = "reg" Then
            Session("regma") = LCase(Ma)
        ElseIf Sname = "com" Then
            Session("comma") = LCase(Ma)
        End If

        GetExtraCode(Ma, Request.Item("color"))
    End Sub

    ''' <summary>
    ''' 生成验证码
    ''' </summary>
    ''' <param name="ExtraCode">验证码</param>
    ''' <param name="StrColor">验证码颜色</param>
    Public Sub GetExtraCode(ByVal ExtraCode As String, ByVal StrColor As String)

        Dim ValiImgStream As New System.IO.MemoryStream
        Dim Bitmaps As Bitmap
        Dim grs As Graphics
        Dim sw As Int32

        ' At 11.5 pixels per character, a four-character code gives Int(46), so 46 pixels wide.
        sw = Int(Len(ExtraCode) * 11.5)

        Bitmaps = New Bitmap(sw, 17)
        grs = Graphics.FromImage(Bitmaps)

        Try
            ' StrColor is hex digits without "#", which is prefixed here.
            Using BackBrush As New SolidBrush(ColorTranslator.FromHtml("#" & StrColor)), CodeFont As New Font("BatangChe", 10), _
                  Brush1 As New SolidBrush(ColorTranslator.FromHtml(getColor())), Brush2 As New SolidBrush(ColorTranslator.FromHtml(getColor())), _
                  Brush3 As New SolidBrush(ColorTranslator.FromHtml(getColor())), Brush4 As New SolidBrush(ColorTranslator.FromHtml(getColor()))
                grs.FillRectangle(BackBrush, New Rectangle(0, 0, sw, 17))
                ' X offsets step by 9 pixels; only the first four characters are drawn.
                grs.DrawString(Mid(ExtraCode, 1, 1), CodeFont, Brush1, 3, 1.5)
                grs.DrawString(Mid(ExtraCode, 2, 1), CodeFont, Brush2, 12, 1.5)
                grs.DrawString(Mid(ExtraCode, 3, 1), CodeFont, Brush3, 21, 1.5)
                grs.DrawString(Mid(ExtraCode, 4, 1), CodeFont, Brush4, 30, 1.5)
            End Using


            ' The image is encoded into memory first, then copied whole to the response after any
            ' buffered content is cleared.
            Bitmaps.Save(ValiImgStream, System.Drawing.Imaging.ImageFormat.Png)
            Response.ClearContent()
            Response.ContentType = "image/png"
            Response.BinaryWrite(ValiImgStream.ToArray())
        Finally
            ' Runs even if a colour string fails to parse.
            grs.Dispose()
            Bitmaps.Dispose()
            ValiImgStream.Close()
        End Try

    End Sub

    Private Function RndNum() As String

        Dim RndNumString As String = "1,2,3,4,5,6,7,8,9,A,B,C,D,E,F,G,H,i,J,K,L,M,N,P,Q,R,S,T,U,W,V,X,Y,Z"
        Dim RndChars As String = Nothing
        Dim Code As String
        Dim Num As Int16

        For Num = 1 To 10
            ' Every entry is one character, so RndChars ends up ten characters long.
            RndChars = RndChars & (RndNumString.Split(","c)(RandomIndex(34)))
        Next

        ' Keeps indexes 5 to 8, the sixth to ninth picks.
        Code = RndChars.Substring(5, 4)
        Return Code
    End Function

    Private Shared Function RandomIndex(ByVal count As Integer) As Integer
        Dim buffer(3) As Byte
        ' Rejection sampling so every index is equally likely. For count 34, MaxValue Mod 34 is 17,
        ' so limit is 4294967278, an exact multiple of 34, and the 18 values from it up are
        ' redrawn.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(count))
        Dim value As UInteger
        Using rng As New RNGCryptoServiceProvider()
            Do
                rng.GetBytes(buffer)
                value = BitConverter.ToUInt32(buffer, 0)
            Loop While value >= limit
        End Using
        Return CInt(value Mod CUInt(count))
    End Function

    Private Function getColor() As String
        Dim ArrStr(6) As String
        ArrStr(0) = "#FF0000"
        ArrStr(1) = "#0000FF"
        ArrStr(2) = "#FF6600"
        ArrStr(3) = "#000000"
        ArrStr(4) = "#339900"
        ArrStr(5) = "#FF00FF"
        Dim C As String
        ' Rnd() is below 1, so the index is 0 to 5 and the unset seventh slot is never chosen.
        C = ArrStr(Int(6 * Rnd()))
        Return C
    End Function

End Class
