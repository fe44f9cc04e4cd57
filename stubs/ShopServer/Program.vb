' Stand-in for the shop's servers, which cannot be reached from here. Serves each shop's
' brand-member page from a data file of shops, a line each: the shop ID, then its gift texts,
' comma-separated (see shops.txt). The join button joins the shop when the agreement is ticked;
' a joined shop's page then shows neither gifts nor form. Any other path is a plain page: sign-in
' is not rebuilt. Usage: mono ShopServer.exe <port> <shops file>
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Module Program
    Public Sub Main(args As String())
        Dim shops As New Dictionary(Of String, String())
        For Each line In IO.File.ReadAllLines(args(1)).Where(Function(l) l <> "")
            Dim fields = line.Split(","c)
            shops(fields(0)) = fields.Skip(1).ToArray()
        Next
        Dim joined As New HashSet(Of String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        While True
            Dim context = listener.GetContext()
            Dim page = "<html><body></body></html>"
            Dim shop = Regex.Match(context.Request.Url.AbsolutePath, "^/shopBrandMember-(.+)\.html$").Groups(1).Value
            If shops.ContainsKey(shop) AndAlso Not joined.Contains(shop) Then
                If context.Request.HttpMethod = "POST" Then
                    If New IO.StreamReader(context.Request.InputStream).ReadToEnd() = "agreed=1" Then
                        joined.Add(shop)
                        Console.WriteLine("joined " & shop)
                    End If
                Else
                    page = "<html><body>" & String.Concat(shops(shop).Select(Function(gift) "<div class=""d-brand-member-gift-text"">" & gift & "</div>")) &
                        "<div class=""d-white-box d-brand-member-join-form J_brandMemberForm ""><span class=""d-icon-radio J_brandMemberProtocal"" onclick=""agreed=1""></span>" &
                        "<div onclick=""var x=new XMLHttpRequest();x.open('POST',location.pathname,false);x.send('agreed='+window.agreed);"">加入会员</div><div>会员协议</div></div></body></html>"
                End If
            End If
            Dim body = Encoding.UTF8.GetBytes(page)
            context.Response.ContentType = "text/html; charset=utf-8"
            Try
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Catch ex As IO.IOException
                ' The browser left the page before it came.
            End Try
        End While
    End Sub
End Module
