Public Class Tests
    Implements IClassFixture(Of Tests.PriceServer)

    ' Starts the price server stand-in at the port in query.sql, and gives this run its own
    ' SPR_LAN_PORT for the service and the devices.
    Public Class PriceServer
        Implements IDisposable
        ReadOnly Server As Process = Process.Start(New ProcessStartInfo("mono", "PriceServer.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True})

        Public Sub New()
            Environment.SetEnvironmentVariable("SPR_LAN_PORT", "4101")
            ' Blocks until the server prints its listening line, so no test queries it before the
            ' port is open.
            Server.StandardOutput.ReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Server.Kill()
        End Sub
    End Class

    ' The window as the program shows it: Form1's default instance, which the handlers write to.
    Private Shared Function Window() As Form1
        Dim form = Project1.My.MyProject.Forms.Form1
        form.Show()
        Return form
    End Function

    ' Handles the window's messages until its log holds text, for at most ten seconds.
    Private Shared Sub WaitFor(form As Form1, text As String)
        Dim until = Now.AddSeconds(10)
        ' Pumping messages lets the form's handlers write to rtState on this thread; after ten
        ' seconds the loop gives up and the assertion below fails, showing the log.
        Do While Not form.rtState.Text.Contains(text) AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.Contains(text, form.rtState.Text)
    End Sub

    ' Starts the device stand-in; it scans each line of input and ends when its input closes.
    Private Shared Function Device(arguments As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", "PriceChecker.exe " & arguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
    End Function

    ' Closes the device's input and handles the window's messages until the device has ended.
    Private Shared Function Shown(device As Process, Optional input As String = "") As String
        device.StandardInput.Write(input)
        device.StandardInput.Close()
        ' Messages are pumped while waiting so the service in the window can answer the device's
        ' scans.
        Do Until device.HasExited
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return device.StandardOutput.ReadToEnd()
    End Function

    <Fact>
    Sub StringConversionKeeps255CharactersAndStopsAtZero()
        Dim s As New DLLString With {.T = New Byte(255) {}}
        Dim text As String = Nothing
        ' 300 characters into the 256-byte buffer: indexes 0 to 254 hold 'a' and index 255 holds
        ' the terminating zero, so 255 characters survive.
        String2DLLString(New String("a"c, 300), s)
        Assert.Equal(AscW("a"), s.T(254))
        Assert.Equal(0, s.T(255))
        DLLString2String(s, text)
        Assert.Equal(New String("a"c, 255), text)
        String2DLLString("", s)
        Assert.Equal(0, s.T(0))
        String2DLLString("ab", s)
        ' Putting a zero at index 1 shows reading stops at the first zero and yields "a".
        s.T(1) = 0
        DLLString2String(s, text)
        Assert.Equal("a", text)
    End Sub

    <Fact>
    Sub ServiceStartsByItselfAndASecondStartGivesTheLibrarysError()
        Dim form = Window()
        Try
            WaitFor(form, "Price checker service started")
            form.Command1.PerformClick()
            ' The service is already running, so a second start fails and the socket library's
            ' message is logged.
            WaitFor(form, "Address already in use")
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Sub StopIsHarmlessBeforeStartAndEndsAnswers()
        Dim form = Window()
        Try
            ' Stopping before the service has started must not fail or log an error.
            form.Command2.PerformClick()
            WaitFor(form, "Price checker service started")
            form.Command2.PerformClick()
            Assert.EndsWith("Price checker service stopped" & vbCrLf, form.rtState.Text)
            ' With the service stopped, the scan gets no reply within the device's three seconds,
            ' so it prints "[no answer]".
            Assert.Equal("[no answer]" & vbLf, Shown(Device(""), "12'34" & vbLf))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Sub StatusIsReadFromTheDevice()
        Dim form = Window()
        Dim lan = Device("--ip 127.0.0.2 --version 1.7")
        Dim wifi = Device("--ip 127.0.0.3 --printer --wifi --version 2.0")
        Try
            form.TextBox1.Text = "127.0.0.2"
            ' Clicking before the service has started gives the "not started" message; the service
            ' then starts by itself.
            form.Command3.PerformClick()
            WaitFor(form, "Reading status from Price Checker 127.0.0.2 ..." & vbCrLf & "Service was not started")
            WaitFor(form, "Price checker service started")
            form.Command3.PerformClick()
            WaitFor(form, "Price Checker's number 127.0.0.2 state:" & vbCrLf & "Firmware version: 1.7" & vbCrLf & "Interface: LAN")
            form.TextBox1.Text = "127.0.0.3"
            form.Command3.PerformClick()
            ' The second device was started with --printer and --wifi, so its STATUS reply carries
            ' 1 and 1 instead of 0 and 0.
            WaitFor(form, "Firmware version: 2.0" & vbCrLf & "Price Checker with printer" & vbCrLf & "Interface: WiFi")
        Finally
            Shown(lan)
            Shown(wifi)
            form.Close()
        End Try
    End Sub

    <Fact>
    Sub StatusOfAnAddressNotOnThisMachineLogsTheLibrarysError()
        Dim form = Window()
        Try
            WaitFor(form, "Price checker service started")
            ' TextBox1 keeps its default address, which the log shows as 192.168.1.250.
            form.Command3.PerformClick()
            WaitFor(form, "Reading status from Price Checker 192.168.1.250 ..." & vbCrLf & "No price checker at 192.168.1.250")
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Sub ScannedBarcodeShowsNameAndPriceOnTheDevice()
        Dim form = Window()
        Try
            WaitFor(form, "Price checker service started")
            ' The device prints the text lines as sent, then the beep number and time from the
            ' ANSWER header.
            Assert.Equal("Milk 2% 1L         " & vbLf & "3.49" & vbLf & "[beep 0, 5 s]" & vbLf, Shown(Device("--ip 127.0.0.2"), "5901234123457" & vbLf))
            Assert.Contains("Price Checker sent to application 5901234123457 barcode" & vbCrLf & "Application sent to Price Checker:  3.49", form.rtState.Text)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Sub BarcodeEventFillsTheDisplayOrTheNotFoundText()
        Dim handler As New PriceCheckerHandler
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        Dim here = Environment.CurrentDirectory
        Dim sql = IO.File.ReadAllText("query.sql")
        Dim display = Function(query As String, code As String)
                          Dim ip, barcode As New DLLString With {.T = New Byte(255) {}}
                          Dim text, printer As New DLLString With {.T = New Byte(255) {}}
                          Dim beep = -1, time = -1, shown As String = Nothing
                          IO.File.WriteAllText(IO.Path.Combine(folder, "query.sql"), query)
                          String2DLLString(code, barcode)
                          ' The handler reads query.sql from the current directory, which this
                          ' test points at the temporary folder.
                          handler.BarcodeEvent(ip, barcode, text, beep, time, printer)
                          DLLString2String(text, shown)
                          Return shown & "|" & beep & "|" & time
                      End Function
        Environment.CurrentDirectory = folder
        Try
            Assert.Equal("Organic whole wheat" & vbLf & "7.99" & vbLf & "|0|5", display(sql, "5900000000017"))
            ' Four cases all give the not-found text with beep 0 and 5 s: an unknown barcode, a
            ' query with no price column, and a server port (1) where nothing listens.
            Assert.Equal("Product not found" & vbLf & vbLf & "|0|5", display(sql, "0"))
            Assert.Equal("Product not found" & vbLf & vbLf & "|0|5", display(sql.Replace("name, price", "name"), "5900000000017"))
            Assert.Equal("Product not found" & vbLf & vbLf & "|0|5", display(sql.Replace(":8081/", ":1/"), "5900000000017"))
        Finally
            Environment.CurrentDirectory = here
            IO.Directory.Delete(folder, True)
        End Try
    End Sub
End Class
