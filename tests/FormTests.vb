Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CefSharp.WinForms
Imports MyCefSharp
Imports Xunit

' The forms share the working directory, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds a Form1 in a new temporary working directory, so files such as shopId.txt,
''' shops.txt, D.txt and None.txt are read and written there and one test never sees another's
''' files.
''' </summary>
Public Class FormTests
    Implements IDisposable

    Private form As Form1

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with a directory that
        ' holds no shopId.txt until the test writes one.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Form is Nothing when a test never opened the window or already closed it, as
        ' CloseEndsChromium does.
        form?.Close()
        ' The browser reads this variable when it is built, so clearing it keeps the next test's
        ' browser from rerouting unless that test starts its own server.
        Environment.SetEnvironmentVariable("STUB_WEB_SERVER", Nothing)
    End Sub

    ''' <summary>Starts the shop server stand-in on a free port with these shops, and points the browser at it.</summary>
    Private Function StartShopServer(ParamArray shops As String()) As String
        File.WriteAllLines("shops.txt", shops)
        ' Binding to port 0 makes the system pick a free port, which is read and then released so
        ' the server can bind it.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        ' Main loops forever, so it runs on a background thread that ends with the test process.
        Dim server As New Thread(Sub() ShopServer.Program.Main({port.ToString(), "shops.txt"})) With {.IsBackground = True}
        server.Start()
        ' This must be set before Open, because the browser that Form1 creates reads it in its
        ' constructor and then sends every request to this port.
        Environment.SetEnvironmentVariable("STUB_WEB_SERVER", "http://127.0.0.1:" & port)
        Return "http://127.0.0.1:" & port
    End Function

    ''' <summary>The shops whose page the server still offers with gifts, that is, has not joined.</summary>
    Private Function Offering(server As String, ParamArray shops As String()) As String()
        ' Each page is fetched directly, outside the browser; a page that still lists gift divs
        ' means the server has recorded no join for that shop.
        Return shops.Where(Function(shop) New Net.WebClient().DownloadString(server & "/shopBrandMember-" & shop & ".html").Contains("d-brand-member-gift-text")).ToArray()
    End Function

    ''' <summary>Opens the window as the program does and lets it be shown.</summary>
    Private Sub Open()
        form = New Form1
        form.Show()
        ' Pumping the message loop lets the form's Shown work run before the asserts; the 50
        ' passes are a fixed count, not a wait for an event.
        For i = 1 To 50
            Application.DoEvents()
        Next
    End Sub

    Private ReadOnly Property Browser As ChromiumWebBrowser
        Get
            ' Single fails the test if the form holds no browser or more than one.
            Return form.Controls.OfType(Of ChromiumWebBrowser).Single()
        End Get
    End Property

    <Fact>
    Public Sub StartShowsSignInPageLeftOfPanel()
        Open()
        Assert.Equal("自动入会领京豆", form.Text)
        Assert.StartsWith("https://passport.jd.com/new/login.aspx", Browser.Address)
        Assert.Equal(0, Browser.Left)
    End Sub

    <Fact>
    Public Sub ShownReadsShopListIndex()
        File.WriteAllLines("shopId.txt", {"1001", "1002", "1003"})
        Open()
        ' Three IDs give "2", the last index, because the walk starts at the end of the list and
        ' counts down to 0.
        Assert.Equal("2", form.txtIndx.Text)
    End Sub

    <Fact>
    Public Sub ShownWithoutShopListLeavesIndexEmptyAndRunWalksNothing()
        Open()
        Assert.Equal("", form.txtIndx.Text)
        form.ButtonRun.PerformClick()
        ' With no list there is nothing to walk, so no D.txt is written.
        Assert.False(File.Exists("D.txt"))
    End Sub

    <Fact>
    Public Sub ResizeKeepsBrowserLeftOfPanel()
        Open()
        form.Width = 1000
        ' At width 1000 the browser fills exactly the space the panel leaves.
        Assert.Equal(1000 - form.Panel1.Width, Browser.Width)
    End Sub

    <Fact>
    Public Sub CloseEndsChromium()
        Open()
        Assert.NotEmpty(Process.GetProcessesByName("chromium"))
        form.Close()
        form = Nothing
        ' Chromium's helper processes end shortly after it.
        Assert.True(SpinWait.SpinUntil(Function() Process.GetProcessesByName("chromium").Length = 0, 10000))
    End Sub

    <Fact>
    Public Sub RunJoinsShopsThatGiveBeans()
        Dim server = StartShopServer("11,10京豆,0京豆", "12,0京豆", "13,5积分,20京豆", "14,30京豆")
        ' Index 5 (shop 14) lies past the typed index, index 2 is blank and shop 99 is unknown to the server.
        File.WriteAllLines("shopId.txt", {"11", "12", "", "13", "99", "14"})
        Open()
        form.txtIndx.Text = "4"
        form.ButtonRun.PerformClick()
        ' The walk goes 4, 3, 2, 1, 0. Shop 13 is joined for its 20 and shop 11 for its 10, newest
        ' first. Shop 99 and the blank line give nothing.
        Assert.Equal({"https://mall.jd.com/shopBrandMember-13.html,20京豆,", "https://mall.jd.com/shopBrandMember-11.html,10京豆,"}, File.ReadAllLines("D.txt"))
        ' Zero gifts go to None.txt. Shop 11 appears in both files because it lists 10 and 0.
        Assert.Equal({"https://mall.jd.com/shopBrandMember-12.html,0京豆", "https://mall.jd.com/shopBrandMember-11.html,0京豆"}, File.ReadAllLines("None.txt"))
        ' Shop 12 offered only 0, and shop 14 lay past index 4, so both stay unjoined.
        Assert.Equal({"12", "14"}, Offering(server, "11", "12", "13", "14"))
        Assert.Equal("0", form.txtIndx.Text)
    End Sub

    <Fact>
    Public Sub RunKeepsCurrentIndexWhenTypedOneLiesOutsideList()
        StartShopServer("51,10京豆")
        File.WriteAllLines("shopId.txt", {"51"})
        Open()
        form.txtIndx.Text = "-1"
        form.ButtonRun.PerformClick()
        Assert.Equal({"https://mall.jd.com/shopBrandMember-51.html,10京豆,"}, File.ReadAllLines("D.txt"))
        form.ButtonStop.PerformClick()
        ' The walk has ended, so no index is left to walk.
        form.txtIndx.Text = "1"
        form.ButtonRun.PerformClick()
        ' "1" lies outside a one-shop list, so Run keeps the spent index and writes nothing.
        Assert.Single(File.ReadAllLines("D.txt"))
    End Sub

    <Fact>
    Public Sub StopEndsWalkAfterShopAtHandAndRunResumesFromIndexShown()
        StartShopServer("21,10京豆", "22,10京豆", "23,10京豆")
        File.WriteAllLines("shopId.txt", {"21", "22", "23"})
        Open()
        ' The index drops from 2 to 1 once shop 23 is done, so Stop is pressed while shop 22 is at
        ' hand. Shop 22 still finishes, which gives two lines.
        Dim clickStop = Sub() If form.txtIndx.Text = "1" Then form.ButtonStop.PerformClick()
        AddHandler form.txtIndx.TextChanged, clickStop
        form.ButtonRun.PerformClick()
        RemoveHandler form.txtIndx.TextChanged, clickStop
        Assert.Equal("1", form.txtIndx.Text)
        Assert.Equal(2, File.ReadAllLines("D.txt").Length)
        ' Shop 22, joined already, is opened again but gives nothing now.
        form.ButtonRun.PerformClick()
        Assert.Equal({"https://mall.jd.com/shopBrandMember-23.html,10京豆,", "https://mall.jd.com/shopBrandMember-22.html,10京豆,", "https://mall.jd.com/shopBrandMember-21.html,10京豆,"}, File.ReadAllLines("D.txt"))
    End Sub

    ''' <summary>Answers the file dialog, once it is shown, with this file, or cancels it when there is none.</summary>
    Private Sub AnswerDialog(file As String)
        ' ButtonOpen blocks in its modal dialog, so a timer answers from inside that dialog's
        ' message loop.
        Dim answer As New Windows.Forms.Timer With {.Interval = 500, .Enabled = True}
        AddHandler answer.Tick,
            Sub()
                ' Disposing the timer on its first tick means each call answers only one dialog.
                answer.Dispose()
                Dim controls = Descendants(Application.OpenForms.Cast(Of Form).Single(Function(f) f IsNot form))
                If file Is Nothing Then
                    controls.OfType(Of Button).Single(Function(b) b.Text = "Cancel").PerformClick()
                Else
                    ' The file name is typed into the dialog's only editable combo box.
                    controls.OfType(Of ComboBox).Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                    controls.OfType(Of Button).Single(Function(b) b.Text = "Open").PerformClick()
                End If
            End Sub
    End Sub

    Private Function Descendants(parent As Control) As IEnumerable(Of Control)
        ' This walks the tree depth-first and lists each child's descendants before the child.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) Descendants(c).Concat({c}))
    End Function

    <Fact>
    Public Sub OpenButtonMakesChosenFileTheList()
        StartShopServer("31,10京豆")
        File.WriteAllLines("shopId.txt", {"40", "41", "42"})
        File.WriteAllLines("list.txt", {"30", "31"})
        Open()
        AnswerDialog(Nothing)
        form.ButtonOpen.PerformClick()
        ' Cancelling leaves the list from shopId.txt, so the index stays 2.
        Assert.Equal("2", form.txtIndx.Text)
        AnswerDialog(Path.GetFullPath("list.txt"))
        form.ButtonOpen.PerformClick()
        ' list.txt has two IDs, so the index becomes 1.
        Assert.Equal("1", form.txtIndx.Text)
        form.ButtonRun.PerformClick()
        Assert.Equal({"https://mall.jd.com/shopBrandMember-31.html,10京豆,"}, File.ReadAllLines("D.txt"))
    End Sub
End Class
