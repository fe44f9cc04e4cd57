' Walks a list of shop codes from the last entry down to the first, opening each shop's
' brand-member page in an embedded Chromium browser and reading its gift texts through injected
' scripts. openURL starts a load and pumps messages until web_LoadingStateChanged sets ReadyState
' to 4. InvokeScript then runs a script on the loaded frame and blocks for its string result.
' ReadHtml keeps the gift entries with a positive bean count, and when any remain GetOn clicks the
' join controls and the page is logged to D.txt. The run and stop buttons share the run flag,
' which main checks after each shop.
Imports CefSharp
Imports CefSharp.WinForms

Public Class Form1
    Private WithEvents web As ChromiumWebBrowser
    ''' <summary>
    ''' Load progress for openURL: 0 once a load is requested, 1 while the browser reports loading,
    ''' 4 when it reports loading finished.
    ''' </summary>
    Private ReadyState As Integer
    ''' <summary>
    ''' Set by the run button and cleared by stop or close; main reads it after each shop to decide
    ''' whether to go on.
    ''' </summary>
    Private run As Boolean = False
    ' Without a list there is nothing to walk: the index stays below 0.
    Private shopIndx As Integer = -1
    ''' <summary>
    ''' Shop codes, one per line from the file read; every place that replaces it also resets
    ''' shopIndx to its last index.
    ''' </summary>
    Private shopList() As String = {}

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        web = New ChromiumWebBrowser("https://passport.jd.com/new/login.aspx?ReturnUrl=https%3A%2F%2Fwww.jd.com%2F")
        web.Dock = DockStyle.None
        web.Height = Me.Height
        ' Leaves room for Panel1 beside the browser; Form1_Resize repeats this sizing.
        web.Width = Me.Width - Panel1.Width
        Me.Controls.Add(web)
    End Sub
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Reads shopId.txt from the working directory; a missing or unreadable file leaves the
        ' empty list and index -1.
        readShopId()
    End Sub

    Private Sub Form1_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' Clearing run lets a main loop still pumping messages stop after its current shop.
            run = False
            Cef.Shutdown()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub web_LoadingStateChanged(sender As Object, e As LoadingStateChangedEventArgs) Handles web.LoadingStateChanged
        '加载结束
        Try
            If e.IsLoading Then
                ReadyState = 1
            Else
                ReadyState = 4
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function openURL(ByVal url As String) As Boolean
        Try
            ReadyState = 0
            web.Load(url)

            Dim StartTime = Now
            Dim EndTime As DateTime
            Dim overTime As Integer = 20 '等待20秒
            ' Pumps messages so LoadingStateChanged can fire on this thread and set ReadyState to
            ' 4; the seconds part of the elapsed time is compared with overTime, and a timeout or
            ' exception gives False.
            While ReadyState <> 4
                EndTime = Now
                If (EndTime - StartTime).Seconds > overTime Then
                    Return False
                End If
                Application.DoEvents()
            End While
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function InvokeScript(ByVal js As String) As String
        Try
            ' Wrapping the script in an immediately invoked function lets its top-level return
            ' statements supply the value.
            Dim scriptTask As Task(Of JavascriptResponse) = web.GetBrowser().MainFrame.EvaluateScriptAsync("(function() {" + js + "})()", "about:blank")
            ' Blocks until the script finishes; a fault, a failed evaluation, a null result or an
            ' exception all give an empty string.
            scriptTask.Wait()
            If scriptTask.IsFaulted = False Then
                If scriptTask.Result.Success Then
                    If scriptTask.Result.Result Is Nothing = False Then
                        Return scriptTask.Result.Result.ToString()
                    End If
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Private Sub JSToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim js As String = "var d = document.getElementById('top-user-sign');if(d){return d.innerText;}else{return 'NG';}"
        InvokeScript(js)
    End Sub
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Panel1.Height = Me.Height
        If web IsNot Nothing Then
            web.Location = New Point(0, 0)
            web.Width = Me.Width - Panel1.Width
            web.Height = Me.Height
        End If
    End Sub

    Private Sub readShopId()
        Try
            Dim lines = System.IO.File.ReadAllLines(".\shopId.txt")
            If lines.Length > 0 Then
                shopList = lines
                ' Starts at the last line because main walks downward: with three lines the index
                ' is 2 and shops 2, 1, 0 are visited.
                shopIndx = lines.Length - 1
                txtIndx.Text = shopIndx
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function ReadHtml(ByVal s As String) As String
        Try
            ' The gift text arrives with a trailing comma, so the last part is empty and fails the
            ' InStr test.
            Dim st() As String = s.Split(",")
            Dim ret As String = ""
            For Each part As String In st
                If InStr(part, "京豆") Then
                    Dim partNum As String = Replace(part, "京豆", "")
                    ' Example: '5京豆' leaves '5' and is kept as '5京豆,'; '0京豆' is logged with the
                    ' page address to None.txt; a non-numeric remainder is dropped.
                    If IsNumeric(partNum) Then
                        Dim partValue As Integer = CType(partNum, Integer)
                        If partValue > 0 Then
                            ret += part + ","
                        Else
                            System.IO.File.AppendAllText(".\None.txt", web.Address & "," & part & vbCrLf)
                        End If
                    End If
                End If
            Next
            Return ret
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub GetOn()
        Try
            Dim js As String
            ' Ticks the agreement first, then clicks the second-to-last div inside the join form;
            ' each script does nothing when its elements are missing.
            js = "var d = document.getElementsByClassName('d-icon-radio J_brandMemberProtocal');if(d.length>0){d[0].click();}"
            InvokeScript(js)
            js = "var d = document.getElementsByClassName('d-white-box d-brand-member-join-form J_brandMemberForm ');if(d.length>0){var t = d[0].getElementsByTagName('div');var l = t.length-2;t[l].click();}"
            InvokeScript(js)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ButtonRun_Click(sender As Object, e As EventArgs) Handles ButtonRun.Click
        ButtonRun.Enabled = False
        ButtonStop.Enabled = True

        ' A numeric index typed by the user that lies within the list sets the starting point.
        ' Other text keeps the current one.
        Dim indx As String = txtIndx.Text
        ' An empty list makes the upper bound -1, so no text passes and main's loop does not run.
        If IsNumeric(indx) AndAlso CDbl(indx) >= 0 AndAlso CDbl(indx) <= shopList.Length - 1 Then
            shopIndx = CType(indx, Integer)
        End If
        run = True
        ' main runs on the UI thread, so a stop click is handled only through the DoEvents calls
        ' inside it.
        main()
    End Sub
    Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
        run = False
        ButtonRun.Enabled = True
        ButtonStop.Enabled = False
    End Sub
    Private Sub main()
        ' Includes index 0; the loop ends once the decrement reaches -1 or run has been cleared.
        While shopIndx > 0 Or shopIndx = 0
            txtIndx.Text = shopIndx.ToString
            Dim shopCode As String = shopList(shopIndx)
            ' Blank lines are skipped but still use up an index.
            If shopCode.Length > 0 Then
                Dim url As String = "https://mall.jd.com/shopBrandMember-" + shopCode + ".html"
                If openURL(url) Then
                    '获取页面信息
                    Dim Htmlcode As String = ""
                    Dim js As String
                    js = "var d = document.getElementsByClassName('d-brand-member-gift-text');if(d.length>0){var s = ''; for(i=0;i<d.length;i++){s +=d[i].innerText + ',';}return s;}else{return ''}"
                    Htmlcode = InvokeScript(js)

                    If Htmlcode.Length > 0 Then
                        '循环页面信息，获取京豆，大于0，并没有入会的
                        Dim code = ReadHtml(Htmlcode)
                        ' Only pages with at least one positive bean gift are joined and recorded
                        ' as the url followed by the kept parts.
                        If code.Length > 0 Then
                            GetOn()
                            System.IO.File.AppendAllText(".\D.txt", url & "," & code & vbCrLf)
                        End If
                    End If
                End If
            End If
            shopIndx -= 1
            If run = False Then
                Exit While
            End If
            Application.DoEvents()
        End While
    End Sub
    Private Sub ButtonOpen_Click(sender As Object, e As EventArgs) Handles ButtonOpen.Click
        Dim filedialog = New OpenFileDialog
        filedialog.Filter = "|*.txt"
        filedialog.ShowDialog()
        Dim path As String = filedialog.FileName
        ' A cancelled dialog leaves FileName empty, keeping the current list and index.
        If path.Length > 0 Then
            Dim lines = System.IO.File.ReadAllLines(path)
            shopList = lines
            shopIndx = lines.Length - 1
            txtIndx.Text = shopIndx
        End If
    End Sub

    Private Sub Label2_Click(sender As Object, e As EventArgs)

    End Sub
End Class
